// Stand-in for the platform's FolderPermissionController: may the current user view a folder (its READ roles).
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
            return ModulePermissionController.IsAdministrator()
                   || PortalSecurity.IsInRoles(ModulePermissionController.PermissionRoles("FolderPermission", "FolderID", folder.FolderID, "READ"));
        }
    }
}
