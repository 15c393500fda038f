// Stand-in for the platform's UserInfo: a user (Users table) with roles and profile.
using System;
using System.Linq;
using DotNetNuke.Security.Roles;

namespace DotNetNuke.Entities.Users
{
    [Serializable]
    public partial class UserInfo
    {
        private string[] roles;
        private UserProfile profile;

        public UserInfo()
        {
            UserID = -1;
            PortalID = -1;
            Username = "";
            FirstName = "";
            LastName = "";
            DisplayName = "";
            Email = "";
            Membership = new UserMembership();
        }

        public int UserID { get; set; }
        public int PortalID { get; set; }
        public string Username { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string DisplayName { get; set; }
        public string Email { get; set; }
        public bool IsSuperUser { get; set; }
        public bool IsDeleted { get; set; }
        public DateTime CreatedDate { get; set; }
        public UserMembership Membership { get; set; }

        public string FullName
        {
            get { return (FirstName + " " + LastName).Trim(); }
        }

        public string[] Roles
        {
            get
            {
                if (roles == null)
                {
                    roles = UserID < 0 ? new string[0] : new RoleController().GetUserRoles(this, true).Select(r => r.RoleName).ToArray();
                }
                return roles;
            }
            set { roles = value; }
        }

        public UserProfile Profile
        {
            get
            {
                if (profile == null)
                {
                    profile = UserController.LoadProfile(this);
                }
                return profile;
            }
            set { profile = value; }
        }

        public bool IsInRole(string role)
        {
            if (IsSuperUser || role == "All Users") return true;
            if (role == "Unauthenticated Users") return UserID < 0;
            // Unlike the platform's IsInRole, which also matches a role written as the user's ID
            // in brackets (such as [12] for user 12), this stub checks only the role names.
            return Roles.Any(r => string.Equals(r, role, StringComparison.OrdinalIgnoreCase));
        }
    }
}
