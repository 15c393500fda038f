// Stand-in for the platform's TabPermissionController: view/edit checks of a page for the current user.
using System.Collections.Generic;
using DotNetNuke.Data;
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

        internal static string TabRoles(int tabId, string permissionKey)
        {
            var roles = new List<string>();
            using (var dr = DataProvider.Instance().Query(
                "SELECT CASE tp.RoleID WHEN -1 THEN 'All Users' WHEN -3 THEN 'Unauthenticated Users' ELSE r.RoleName END FROM TabPermission tp LEFT JOIN Roles r ON r.RoleID = tp.RoleID " +
                "WHERE tp.TabID = @p0 AND tp.PermissionKey = @p1 AND tp.AllowAccess = 1", tabId, permissionKey))
            {
                while (dr.Read()) if (!dr.IsDBNull(0)) roles.Add(dr.GetString(0));
            }
            return string.Join(";", roles);
        }
    }
}
