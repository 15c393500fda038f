// Stand-in for the platform's content helpers.
namespace DotNetNuke.Entities.Content.Common
{
    public static partial class Util
    {
        public static ContentController GetContentController()
        {
            return new ContentController();
        }
    }
}
