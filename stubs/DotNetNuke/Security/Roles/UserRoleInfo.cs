// Stand-in for the platform's UserRoleInfo: a user's membership in a role (UserRoles table).
using System;

namespace DotNetNuke.Security.Roles
{
    [Serializable]
    public partial class UserRoleInfo : RoleInfo
    {
        public int UserID { get; set; }
    }
}
