// Stand-in for the platform's TabPermissionController: view/edit checks of a page for the current user.
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;

namespace DotNetNuke.Security.Permissions
{
    public partial class TabPermissionController
    {
        public static bool CanViewPage()
        {
            var settings = PortalController.GetCurrentPortalSettings();
            return settings != null && CanViewPage(settings.ActiveTab);
        }

        /// <summary>
        /// This stub checks the tab's AuthorizedRoles string, not its VIEW tab permissions as the
        /// platform does.
        /// </summary>
        public static bool CanViewPage(TabInfo tab)
        {
            return tab != null && PortalSecurity.IsInRoles(tab.AuthorizedRoles);
        }

        public static bool CanAdminPage()
        {
            var settings = PortalController.GetCurrentPortalSettings();
            return settings != null && CanAdminPage(settings.ActiveTab);
        }

        public static bool CanAdminPage(TabInfo tab)
        {
            return ModulePermissionController.IsAdministrator() || (tab != null && PortalSecurity.IsInRoles(tab.AdministratorRoles));
        }
    }
}
