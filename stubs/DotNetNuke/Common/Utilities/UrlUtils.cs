// Stand-in for the platform's URL helpers.
using System.Web.UI;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Common.Utilities
{
    public static partial class UrlUtils
    {
        /// <summary>The plain host opens no pop-up windows: the page's own URL is used.</summary>
        public static string PopUpUrl(string url, Control control, PortalSettings portalSettings, bool onClickEvent, bool responseRedirect)
        {
            return url;
        }
    }
}
