// Stand-in for the platform's UserRoleInfo: a user's membership in a role (UserRoles table).
using System;

namespace DotNetNuke.Security.Roles
{
    [Serializable]
    public partial class UserRoleInfo : RoleInfo
    {
        public int UserRoleID { get; set; }
        public int UserID { get; set; }
        public string FullName { get; set; }
        public string Email { get; set; }
        public DateTime EffectiveDate { get; set; }
        public DateTime ExpiryDate { get; set; }
        public bool IsOwner { get; set; }
    }
}
