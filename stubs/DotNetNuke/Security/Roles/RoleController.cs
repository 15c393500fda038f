// Stand-in for the platform's RoleController: portal roles and the users in them.
using System;
using System.Collections;
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Security.Roles
{
    public partial class RoleController
    {
        internal const string UserRoleSelect =
            "SELECT r.*, ur.UserID FROM UserRoles ur JOIN Roles r ON r.RoleID = ur.RoleID JOIN Users u ON u.UserID = ur.UserID ";

        /// <summary>
        /// PortalID is ignored in this stub, so a role of any portal is found by its ID, unlike
        /// DotNetNuke, which looks the role up within the given portal.
        /// </summary>
        public RoleInfo GetRole(int RoleID, int PortalID)
        {
            return CBO.FillObject<RoleInfo>(DataProvider.Instance().Query("SELECT * FROM Roles WHERE RoleID = @p0", RoleID));
        }

        public RoleInfo GetRoleByName(int PortalId, string RoleName)
        {
            return CBO.FillObject<RoleInfo>(DataProvider.Instance().Query("SELECT * FROM Roles WHERE PortalID = @p0 AND RoleName = @p1", PortalId, RoleName));
        }

        public ArrayList GetPortalRoles(int PortalId)
        {
            return CBO.FillCollection(DataProvider.Instance().Query("SELECT * FROM Roles WHERE PortalID = @p0 ORDER BY RoleName", PortalId), typeof(RoleInfo));
        }

        public ArrayList GetRoles()
        {
            return CBO.FillCollection(DataProvider.Instance().Query("SELECT * FROM Roles ORDER BY PortalID, RoleName"), typeof(RoleInfo));
        }

        public string[] GetRolesByUser(int UserId, int PortalId)
        {
            var names = new List<string>();
            using (var dr = DataProvider.Instance().Query("SELECT r.RoleName FROM UserRoles ur JOIN Roles r ON r.RoleID = ur.RoleID WHERE ur.UserID = @p0 AND r.PortalID = @p1 AND (ur.ExpiryDate IS NULL OR ur.ExpiryDate > NOW())", UserId, PortalId))
            {
                while (dr.Read()) names.Add(dr.GetString(0));
            }
            return names.ToArray();
        }

        /// <summary>
        /// includePrivate is ignored in this stub, so private roles are always listed, unlike
        /// DotNetNuke, which leaves them out when the flag is false.
        /// </summary>
        public IList<UserRoleInfo> GetUserRoles(UserInfo user, bool includePrivate)
        {
            return CBO.FillCollection<UserRoleInfo>(DataProvider.Instance().Query(UserRoleSelect + "WHERE ur.UserID = @p0 AND (ur.ExpiryDate IS NULL OR ur.ExpiryDate > NOW()) ORDER BY r.RoleName", user.UserID));
        }

        public ArrayList GetUserRolesByRoleName(int portalId, string roleName)
        {
            return CBO.FillCollection(DataProvider.Instance().Query(UserRoleSelect + "WHERE r.PortalID = @p0 AND r.RoleName = @p1", portalId, roleName), typeof(UserRoleInfo));
        }

        public ArrayList GetUsersByRoleName(int PortalID, string RoleName)
        {
            var users = new ArrayList();
            foreach (UserRoleInfo userRole in GetUserRolesByRoleName(PortalID, RoleName))
            {
                var user = UserController.GetUserById(PortalID, userRole.UserID);
                if (user != null) users.Add(user);
            }
            return users;
        }

        public void AddUserRole(int PortalID, int UserId, int RoleId, DateTime ExpiryDate)
        {
            AddUserRole(PortalID, UserId, RoleId, Null.NullDate, ExpiryDate);
        }

        public void AddUserRole(int PortalID, int UserId, int RoleId, DateTime EffectiveDate, DateTime ExpiryDate)
        {
            DataProvider.Instance().Execute("DELETE FROM UserRoles WHERE UserID = @p0 AND RoleID = @p1", UserId, RoleId);
            DataProvider.Instance().Execute("INSERT INTO UserRoles (UserID, RoleID, EffectiveDate, ExpiryDate) VALUES (@p0, @p1, @p2, @p3)",
                UserId, RoleId, Null.IsNull(EffectiveDate) ? (object)DBNull.Value : EffectiveDate, Null.IsNull(ExpiryDate) ? (object)DBNull.Value : ExpiryDate);
        }
    }
}
