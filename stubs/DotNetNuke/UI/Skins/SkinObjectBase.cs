// Stand-in for the platform's SkinObjectBase: the base of controls placed in a skin.
using System.Web.UI;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security.Permissions;

namespace DotNetNuke.UI.Skins
{
    public partial class SkinObjectBase : UserControl
    {
        public PortalSettings PortalSettings
        {
            get { return PortalController.GetCurrentPortalSettings(); }
        }
    }
}
