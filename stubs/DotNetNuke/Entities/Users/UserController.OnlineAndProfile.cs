// Stand-in for the platform's UserController, part 007's members: online users and the search by a profile property.
using System.Collections;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Users
{
    public partial class UserController
    {
        /// <summary>The portal's users who signed in within the last 20 minutes (the session's time-out).</summary>
        public static ArrayList GetOnlineUsers(int portalId)
        {
            var users = new ArrayList();
            using (var dr = DataProvider.Instance().Query(UserSelect + "WHERE u.IsDeleted = 0 AND up.UserId IS NOT NULL AND u.LastLoginDate >= NOW() - INTERVAL 20 MINUTE ORDER BY u.Username", portalId))
            {
                while (dr.Read())
                {
                    UserInfo user = Read(dr);
                    user.Membership.IsOnLine = true;
                    users.Add(user);
                }
            }
            return users;
        }

        public static ArrayList GetUsersByProfileProperty(int portalId, string propertyName, string propertyValue, int pageIndex, int pageSize, ref int totalRecords)
        {
            // First and last name are kept with the user, the other properties in Profile.
            return Page(UserSelect +
                "WHERE u.IsDeleted = 0 AND (up.UserId IS NOT NULL OR u.IsSuperUser = 1) AND ((@p1 = 'FirstName' AND u.FirstName LIKE @p2) OR " +
                "(@p1 = 'LastName' AND u.LastName LIKE @p2) OR EXISTS (SELECT 1 FROM Profile p WHERE p.UserID = u.UserID AND p.PropertyName = @p1 AND p.PropertyValue LIKE @p2))",
                pageIndex, pageSize, ref totalRecords, portalId, propertyName, propertyValue);
        }
    }
}
