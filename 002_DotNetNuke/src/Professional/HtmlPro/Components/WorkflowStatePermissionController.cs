using System.Collections.Generic;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Professional.HtmlPro.Components
{
    /// <summary>
    /// Permissions on the HTML module's workflow states.
    /// </summary>
    public class WorkflowStatePermissionController
    {
        public static List<WorkflowStatePermissionInfo> GetWorkflowStatePermissions(int stateId)
        {
            return CBO.FillCollection<WorkflowStatePermissionInfo>(DataProvider.Instance().GetWorkflowStatePermissionsByStateID(stateId));
        }

        /// <summary>
        /// True when the current user is granted the permission, for himself or through one of his roles, and nothing denies it;
        /// superusers always are.
        /// </summary>
        public static bool HasWorkflowStatePermission(List<WorkflowStatePermissionInfo> permissions, string permissionKey)
        {
            var user = UserController.Instance.GetCurrentUserInfo();
            if (user == null || user.UserID == Null.NullInteger)
            {
                return false;
            }
            if (user.IsSuperUser)
            {
                return true;
            }
            var applying = permissions.Where(p => p.PermissionKey == permissionKey
                                                  && ((p.UserID != Null.NullInteger && p.UserID == user.UserID)
                                                      || (!string.IsNullOrEmpty(p.RoleName) && user.IsInRole(p.RoleName)))).ToList();
            return applying.Any(p => p.AllowAccess) && !applying.Any(p => !p.AllowAccess);
        }
    }
}
