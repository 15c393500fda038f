// Stand-in for the platform's ModulePermissionController: view/edit checks of a module for the current user.
using System.Collections.Generic;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Security.Permissions
{
    public partial class ModulePermissionController
    {
        public static bool CanViewModule(ModuleInfo module)
        {
            if (module == null) return false;
            if (module.InheritViewPermissions) return PortalSecurity.IsInRoles(PermissionRoles("TabPermission", "TabID", module.TabID, "VIEW"));
            return PortalSecurity.IsInRoles(PermissionRoles("ModulePermission", "ModuleID", module.ModuleID, "VIEW"));
        }

        public static bool CanEditModuleContent(ModuleInfo module)
        {
            if (module == null) return false;
            return IsAdministrator() || PortalSecurity.IsInRoles(PermissionRoles("ModulePermission", "ModuleID", module.ModuleID, "EDIT"))
                   || PortalSecurity.IsInRoles(PermissionRoles("TabPermission", "TabID", module.TabID, "EDIT"));
        }

        public static bool CanManageModule(ModuleInfo module)
        {
            return CanEditModuleContent(module);
        }

        /// <summary>
        /// permissionKey is ignored in this stub. The platform uses it at the Edit level to choose
        /// which module permissions to check.
        /// </summary>
        public static bool HasModuleAccess(SecurityAccessLevel accessLevel, string permissionKey, ModuleInfo moduleConfiguration)
        {
            switch (accessLevel)
            {
                case SecurityAccessLevel.Anonymous:
                case SecurityAccessLevel.SkinObject:
                    return true;
                case SecurityAccessLevel.View:
                case SecurityAccessLevel.ViewPermissions:
                    return CanViewModule(moduleConfiguration);
                case SecurityAccessLevel.Edit:
                    return CanEditModuleContent(moduleConfiguration);
                case SecurityAccessLevel.Admin:
                    return IsAdministrator();
                case SecurityAccessLevel.Host:
                    return UserController.GetCurrentUserInfo().IsSuperUser;
            }
            return false;
        }

        internal static bool IsAdministrator()
        {
            var settings = PortalController.GetCurrentPortalSettings();
            return UserController.GetCurrentUserInfo().IsSuperUser || (settings != null && PortalSecurity.IsInRole(settings.AdministratorRoleName));
        }

        // Names of the roles ("All Users" for -1, "Unauthenticated Users" for -3) that hold a permission on a page, module or folder
        // (permission table TabPermission, ModulePermission or FolderPermission, keyed by idColumn).
        internal static string PermissionRoles(string permissionTable, string idColumn, int id, string permissionKey)
        {
            var roles = new List<string>();
            // Only rows that grant access are read, so a row that denies access has no effect
            // here. The platform's permission strings carry denied roles with a leading "!", and
            // these override grants.
            using (var dr = DataProvider.Instance().Query(
                "SELECT CASE p.RoleID WHEN -1 THEN 'All Users' WHEN -3 THEN 'Unauthenticated Users' ELSE r.RoleName END FROM " + permissionTable + " p LEFT JOIN Roles r ON r.RoleID = p.RoleID " +
                "WHERE p." + idColumn + " = @p0 AND p.PermissionKey = @p1 AND p.AllowAccess = 1", id, permissionKey))
            {
                while (dr.Read()) if (!dr.IsDBNull(0)) roles.Add(dr.GetString(0));
            }
            return string.Join(";", roles);
        }
    }
}
