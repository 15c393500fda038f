// Stand-in for the platform's FriendlyUrlController (friendly URL handling); part 012 imports its namespace and calls none of its members.
namespace DotNetNuke.Entities.Urls
{
    public static partial class FriendlyUrlController
    {
    }
}
