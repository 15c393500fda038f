// Stand-in for the platform's IconController: the address of a standard icon by key and size.
namespace DotNetNuke.Entities.Icons
{
    public partial class IconController
    {
        public const string DefaultIconSize = "16X16";

        public static string IconURL(string key)
        {
            return IconURL(key, DefaultIconSize);
        }

        public static string IconURL(string key, string size)
        {
            return System.Web.VirtualPathUtility.ToAbsolute("~/images/") + key + "_" + size + "_Standard.png";
        }
    }
}
