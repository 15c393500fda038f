// Stand-in for the platform's PortalSettings: the portal, alias and active tab of the current request.
using System.Collections;
using System.Linq;
using System.Web;
using DotNetNuke.Common;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Tabs;

namespace DotNetNuke.Entities.Portals
{
    public partial class PortalSettings
    {
        public enum Mode
        {
            View,
            Edit,
            Layout
        }

        public PortalSettings()
        {
            ActiveTab = new TabInfo();
            DesktopTabs = new ArrayList();
        }

        public PortalSettings(int portalId) : this(-1, portalId)
        {
        }

        public PortalSettings(int tabId, PortalAliasInfo portalAlias) : this(tabId, portalAlias.PortalID)
        {
            PortalAlias = portalAlias;
        }

        private PortalSettings(int tabId, int portalId) : this()
        {
            var portal = new PortalController().GetPortal(portalId);
            PortalId = portalId;
            if (portal != null)
            {
                PortalName = portal.PortalName;
                HomeDirectory = Globals.ApplicationPath + "/" + portal.HomeDirectory + "/";
                Email = portal.Email;
                AdministratorRoleId = portal.AdministratorRoleId;
                AdministratorRoleName = portal.AdministratorRoleName;
                HomeTabId = portal.HomeTabId;
                UserRegistration = portal.UserRegistration;
                DefaultLanguage = string.IsNullOrEmpty(portal.DefaultLanguage) ? "en-US" : portal.DefaultLanguage;
            }
            var tabs = TabController.GetTabs(portalId).Where(t => !t.IsDeleted).ToList();
            DesktopTabs = new ArrayList(tabs);
            ActiveTab = tabs.FirstOrDefault(t => t.TabID == tabId) ?? tabs.FirstOrDefault(t => t.TabID == HomeTabId) ?? tabs.FirstOrDefault() ?? new TabInfo();
            if (ActiveTab.TabID != -1) ActiveTab.Modules = new ArrayList(new ModuleController().GetTabModules(ActiveTab.TabID).Values.Where(m => !m.IsDeleted).ToList());
        }

        public int PortalId { get; set; }
        public string PortalName { get; set; }
        public string HomeDirectory { get; set; }
        public string Email { get; set; }
        public int AdministratorRoleId { get; set; }
        public string AdministratorRoleName { get; set; }
        public int HomeTabId { get; set; }
        public int UserRegistration { get; set; }
        public string DefaultLanguage { get; set; }
        public PortalAliasInfo PortalAlias { get; set; }
        public TabInfo ActiveTab { get; set; }
        public ArrayList DesktopTabs { get; set; }
        /// <summary>
        /// In this stub this is a plain property that stays false unless it is set; the platform
        /// reads it from the portal setting ContentLocalizationEnabled.
        /// </summary>
        public bool ContentLocalizationEnabled { get; set; }

        public string HomeDirectoryMapPath
        {
            get { return HttpContext.Current != null ? HttpContext.Current.Server.MapPath(HomeDirectory) : System.IO.Path.Combine(Globals.ApplicationMapPath, HomeDirectory.TrimStart('/')); }
        }

        public string DefaultPortalAlias
        {
            get { return PortalAlias != null ? PortalAlias.HTTPAlias : new PortalAliasController().GetPortalAliasArrayByPortalID(PortalId).Cast<PortalAliasInfo>().Select(a => a.HTTPAlias).FirstOrDefault() ?? ""; }
        }

        public int DefaultTabId
        {
            get { return HomeTabId; }
        }

        // Users who may edit the page are in edit mode, as Globals.IsEditMode() says.
        public Mode UserMode
        {
            get { return Globals.IsEditMode() ? Mode.Edit : Mode.View; }
        }

        public static Hashtable GetModuleSettings(int ModuleId)
        {
            return new ModuleController().GetModuleSettings(ModuleId);
        }
    }
}
