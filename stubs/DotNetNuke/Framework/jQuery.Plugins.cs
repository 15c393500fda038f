// Stand-in for the platform's jQuery helper (part 021): the plugin and hover-intent requests.
using System.Web.UI;

namespace DotNetNuke.Framework
{
    public partial class jQuery
    {
        public static void RegisterDorvatorJQueryPlugins(Page page)
        {
            RequestDorvatorPluginsRegistration();
        }

        public static void RequestHoverIntentRegistration()
        {
            RequestRegistration();
        }
    }
}
