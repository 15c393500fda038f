// Stand-in for the platform's FolderPermissionController: may the current user view a folder (its READ roles).
using System.Collections.Generic;
using DotNetNuke.Data;
using DotNetNuke.Services.FileSystem;

namespace DotNetNuke.Security.Permissions
{
    public partial class FolderPermissionController
    {
        public static bool CanViewFolder(FolderInfo folder)
        {
            if (folder == null)
            {
                return false;
            }
            var roles = new List<string>();
            using (var dr = DataProvider.Instance().Query(
                "SELECT CASE fp.RoleID WHEN -1 THEN 'All Users' WHEN -3 THEN 'Unauthenticated Users' ELSE r.RoleName END FROM FolderPermission fp LEFT JOIN Roles r ON r.RoleID = fp.RoleID " +
                "WHERE fp.FolderID = @p0 AND fp.PermissionKey = 'READ' AND fp.AllowAccess = 1", folder.FolderID))
            {
                while (dr.Read()) if (!dr.IsDBNull(0)) roles.Add(dr.GetString(0));
            }
            return ModulePermissionController.IsAdministrator() || PortalSecurity.IsInRoles(string.Join(";", roles));
        }
    }
}
