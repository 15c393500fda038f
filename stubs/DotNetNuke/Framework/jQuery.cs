// Stand-in for the platform's jQuery helper: asks the host page to include the jQuery scripts.
using System.Web;

namespace DotNetNuke.Framework
{
    public partial class jQuery
    {
        public const string JQueryFile = "~/Resources/Shared/scripts/jquery/jquery.min.js";

        public static void RequestRegistration()
        {
            if (HttpContext.Current != null) HttpContext.Current.Items["jquery_registered"] = true;
        }

        // jQuery UI and the plugins are not served apart: a request for them includes jQuery.
        public static void RequestUIRegistration()
        {
            RequestRegistration();
        }

        public static void RequestDorvatorPluginsRegistration()
        {
            RequestRegistration();
        }
    }
}
