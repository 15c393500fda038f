// Stand-in for the platform's PortalSettings, part 002: the module whose settings new modules copy (portal setting defaultmoduleid).
namespace DotNetNuke.Entities.Portals
{
    public partial class PortalSettings
    {
        public int DefaultModuleId
        {
            get
            {
                int id;
                return int.TryParse(PortalController.GetPortalSetting("defaultmoduleid", PortalId, "-1"), out id) ? id : -1;
            }
        }
    }
}
