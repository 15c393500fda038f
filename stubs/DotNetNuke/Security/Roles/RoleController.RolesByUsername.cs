// Stand-in for the platform's RoleController (part 012's members): a user's roles by user name.
using System.Collections;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Security.Roles
{
    public partial class RoleController
    {
        /// <summary>The user's current roles (only the role named, when roleName is given).</summary>
        public ArrayList GetUserRolesByUsername(int PortalID, string Username, string Rolename)
        {
            return new ArrayList(CBO.FillCollection<UserRoleInfo>(DataProvider.Instance().Query(UserRoleSelect +
                "WHERE u.Username = @p0 AND r.PortalID = @p1 AND (@p2 = '' OR r.RoleName = @p2) AND (ur.ExpiryDate IS NULL OR ur.ExpiryDate > NOW()) ORDER BY r.RoleName",
                Username, PortalID, Rolename ?? string.Empty)));
        }
    }
}
