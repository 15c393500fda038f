// Stand-in for the platform's script library registry: a named library (jQuery, jQueryUI, DorvatorPlugins) is requested for the page.
using System;

namespace DotNetNuke.Framework.JavaScriptLibraries
{
    public partial class JavaScript
    {
        public static void RequestRegistration(string jsname)
        {
            if (string.Equals(jsname, "jQuery", StringComparison.OrdinalIgnoreCase))
            {
                jQuery.RequestRegistration();
            }
            else if (string.Equals(jsname, "jQuery-UI", StringComparison.OrdinalIgnoreCase) || string.Equals(jsname, "jQueryUI", StringComparison.OrdinalIgnoreCase))
            {
                jQuery.RequestUIRegistration();
            }
            else if (string.Equals(jsname, "DorvatorPlugins", StringComparison.OrdinalIgnoreCase))
            {
                jQuery.RequestDorvatorPluginsRegistration();
            }
        }
    }
}
