// Stand-in for the platform's PageBase: the base of the site's pages.
using System.Globalization;
using System.Web.UI;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Framework
{
    public partial class PageBase : Page
    {
        public CultureInfo PageCulture
        {
            get { return CultureInfo.CurrentCulture; }
        }

        public PortalSettings PortalSettings
        {
            get { return PortalController.GetCurrentPortalSettings(); }
        }
    }
}
