// Stand-in for the platform's jQuery helper: asks the host page to include the jQuery scripts.
using System.Web;

namespace DotNetNuke.Framework
{
    public partial class jQuery
    {
        public const string JQueryFile = "~/Resources/Shared/scripts/jquery/jquery.min.js";

        public static void RequestRegistration()
        {
            Request("jquery_registered");
        }

        public static void RequestUIRegistration()
        {
            Request("jquery_registered");
            Request("jqueryui_registered");
        }

        public static void RequestDorvatorPluginsRegistration()
        {
            Request("jquery_registered");
            Request("jquerydorvatorplugins_registered");
        }

        private static void Request(string key)
        {
            if (HttpContext.Current != null) HttpContext.Current.Items[key] = true;
        }
    }
}
