// Stand-in for the platform's UserController: users, password check (salted SHA-256), sign-in by forms cookie.
using System;
using System.Collections;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Web.Security;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security.Membership;

namespace DotNetNuke.Entities.Users
{
    public partial class UserController : IUserController
    {
        private static readonly UserController instance = new UserController();

        internal const string UserSelect =
            "SELECT u.*, IFNULL(up.PortalId, @p0) AS PortalID, up.Authorised FROM Users u LEFT JOIN UserPortals up ON up.UserId = u.UserID AND up.PortalId = @p0 ";

        public static IUserController Instance
        {
            get { return instance; }
        }

        UserInfo IUserController.GetCurrentUserInfo()
        {
            return GetCurrentUserInfo();
        }

        UserInfo IUserController.GetUserById(int portalId, int userId)
        {
            return GetUserById(portalId, userId);
        }

        public static UserInfo GetCurrentUserInfo()
        {
            var context = HttpContext.Current;
            if (context == null) return new UserInfo();
            var user = context.Items["UserInfo"] as UserInfo;
            if (user == null)
            {
                if (context.Request.IsAuthenticated)
                {
                    var settings = PortalController.GetCurrentPortalSettings();
                    user = GetUserByName(settings == null ? 0 : settings.PortalId, context.User.Identity.Name);
                }
                user = user ?? new UserInfo();
                context.Items["UserInfo"] = user;
            }
            return user;
        }

        public static UserInfo GetUserByName(int portalId, string username)
        {
            return Fill(DataProvider.Instance().Query(UserSelect + "WHERE u.Username = @p1 AND u.IsDeleted = 0 AND (u.IsSuperUser = 1 OR up.UserId IS NOT NULL)", portalId, username));
        }

        /// <summary>
        /// Always looks in portal 0 here; the platform uses the current portal.
        /// </summary>
        public static UserInfo GetUserByName(string username)
        {
            return GetUserByName(0, username);
        }

        public static UserInfo GetUserById(int portalId, int userId)
        {
            return Fill(DataProvider.Instance().Query(UserSelect + "WHERE u.UserID = @p1", portalId, userId));
        }

        public UserInfo GetUser(int portalId, int userId)
        {
            return GetUserById(portalId, userId);
        }

        public static ArrayList GetUsers(int portalId)
        {
            int total = 0;
            return GetUsers(portalId, 0, int.MaxValue, ref total);
        }

        public static ArrayList GetUsers(int portalId, int pageIndex, int pageSize, ref int totalRecords)
        {
            return Page(UserSelect + "WHERE u.IsDeleted = 0 AND up.UserId IS NOT NULL", pageIndex, pageSize, ref totalRecords, portalId);
        }

        public static ArrayList GetUsersByUserName(int portalId, string userNameToMatch, int pageIndex, int pageSize, ref int totalRecords)
        {
            return Page(UserSelect + "WHERE u.IsDeleted = 0 AND (up.UserId IS NOT NULL OR u.IsSuperUser = 1) AND u.Username LIKE @p1", pageIndex, pageSize, ref totalRecords, portalId, userNameToMatch);
        }

        public static ArrayList GetUsersByEmail(int portalId, string emailToMatch, int pageIndex, int pageSize, ref int totalRecords)
        {
            return Page(UserSelect + "WHERE u.IsDeleted = 0 AND (up.UserId IS NOT NULL OR u.IsSuperUser = 1) AND u.Email LIKE @p1", pageIndex, pageSize, ref totalRecords, portalId, emailToMatch);
        }

        /// <summary>
        /// VerificationCode, PortalName and IP are ignored, and failed attempts are neither counted
        /// nor locked out; the platform's membership provider tracks failures and can return a
        /// locked-out status.
        /// </summary>
        public static UserInfo ValidateUser(int portalId, string Username, string Password, string VerificationCode, string PortalName, string IP, ref UserLoginStatus loginStatus)
        {
            loginStatus = UserLoginStatus.LOGIN_FAILURE;
            var user = GetUserByName(portalId, Username);
            if (user == null) return null;
            var stored = DataProvider.Instance().Query("SELECT Password, PasswordSalt FROM Users WHERE UserID = @p0", user.UserID);
            string hash, salt;
            try
            {
                if (!stored.Read()) return null;
                hash = stored.GetString(0);
                salt = stored.GetString(1);
            }
            finally
            {
                stored.Close();
            }
            if (!string.Equals(hash, HashPassword(salt, Password ?? ""), StringComparison.OrdinalIgnoreCase)) return null;
            if (!user.Membership.Approved)
            {
                loginStatus = UserLoginStatus.LOGIN_USERNOTAPPROVED;
                return null;
            }
            loginStatus = user.IsSuperUser ? UserLoginStatus.LOGIN_SUPERUSER : UserLoginStatus.LOGIN_SUCCESS;
            return user;
        }

        public static void UserLogin(int portalId, UserInfo user, string PortalName, string IP, bool CreatePersistentCookie)
        {
            FormsAuthentication.SetAuthCookie(user.Username, CreatePersistentCookie);
            DataProvider.Instance().Execute("UPDATE Users SET LastLoginDate = NOW() WHERE UserID = @p0", user.UserID);
            if (HttpContext.Current != null) HttpContext.Current.Items["UserInfo"] = user;
        }

        /// <summary>
        /// Only a duplicate user name is refused here; the platform also rejects a password that
        /// breaks its membership rules (InvalidPassword).
        /// </summary>
        public static UserCreateStatus CreateUser(ref UserInfo objUser)
        {
            if (GetUserByName(objUser.PortalID, objUser.Username) != null) return UserCreateStatus.DuplicateUserName;
            var salt = Guid.NewGuid().ToString("N");
            objUser.UserID = DataProvider.Instance().Execute(
                "INSERT INTO Users (Username, FirstName, LastName, DisplayName, Email, IsSuperUser, Password, PasswordSalt, CreatedDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, NOW())",
                objUser.Username, objUser.FirstName, objUser.LastName, objUser.DisplayName, objUser.Email, objUser.IsSuperUser, HashPassword(salt, objUser.Membership.Password ?? ""), salt);
            if (!objUser.IsSuperUser)
            {
                DataProvider.Instance().Execute("INSERT INTO UserPortals (UserId, PortalId, Authorised, CreatedDate) VALUES (@p0, @p1, @p2, NOW())", objUser.UserID, objUser.PortalID, objUser.Membership.Approved);
                var settings = new PortalController().GetPortal(objUser.PortalID);
                if (settings != null && settings.RegisteredRoleId >= 0)
                {
                    DataProvider.Instance().Execute("INSERT INTO UserRoles (UserID, RoleID) VALUES (@p0, @p1)", objUser.UserID, settings.RegisteredRoleId);
                }
            }
            SaveProfile(objUser);
            return UserCreateStatus.Success;
        }

        public static void UpdateUser(int portalId, UserInfo objUser)
        {
            DataProvider.Instance().Execute("UPDATE Users SET FirstName = @p1, LastName = @p2, DisplayName = @p3, Email = @p4, IsSuperUser = @p5, IsDeleted = @p6 WHERE UserID = @p0",
                objUser.UserID, objUser.FirstName, objUser.LastName, objUser.DisplayName, objUser.Email, objUser.IsSuperUser, objUser.IsDeleted);
            DataProvider.Instance().Execute("UPDATE UserPortals SET Authorised = @p2 WHERE UserId = @p0 AND PortalId = @p1", objUser.UserID, portalId, objUser.Membership.Approved);
            SaveProfile(objUser);
            DataCache.ClearUserCache(portalId, objUser.Username);
        }

        /// <summary>
        /// The oldPassword argument is never checked here; the platform verifies it before changing
        /// the password.
        /// </summary>
        public static bool ChangePassword(UserInfo user, string oldPassword, string newPassword)
        {
            var salt = Guid.NewGuid().ToString("N");
            return DataProvider.Instance().Execute("UPDATE Users SET Password = @p1, PasswordSalt = @p2 WHERE UserID = @p0", user.UserID, HashPassword(salt, newPassword), salt) > 0;
        }

        public static string GeneratePassword()
        {
            return GeneratePassword(10);
        }

        public static string GeneratePassword(int length)
        {
            const string chars = "abcdefghijkmnpqrstuvwxyzABCDEFGHJKLMNPQRSTUVWXYZ23456789";
            var bytes = new byte[length];
            using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(bytes);
            var result = new StringBuilder();
            foreach (var b in bytes) result.Append(chars[b % chars.Length]);
            return result.ToString();
        }

        // Hex SHA-256 of salt followed by password; the seed computes the same with SHA2(CONCAT(salt, password), 256).
        internal static string HashPassword(string salt, string password)
        {
            using (var sha = SHA256.Create())
            {
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(salt + password));
                var hex = new StringBuilder();
                foreach (var b in hash) hex.Append(b.ToString("x2"));
                return hex.ToString();
            }
        }

        internal static UserProfile LoadProfile(UserInfo user)
        {
            var profile = new UserProfile();
            profile.Load("FirstName", user.FirstName);
            profile.Load("LastName", user.LastName);
            if (user.UserID < 0) return profile;
            using (var dr = DataProvider.Instance().Query("SELECT PropertyName, PropertyValue FROM Profile WHERE UserID = @p0", user.UserID))
            {
                while (dr.Read()) profile.Load(dr.GetString(0), dr.IsDBNull(1) ? "" : dr.GetString(1));
            }
            return profile;
        }

        private static void SaveProfile(UserInfo user)
        {
            if (user.UserID < 0 || !user.Profile.IsDirty) return;
            foreach (var property in user.Profile.Values)
            {
                DataProvider.Instance().Execute("REPLACE INTO Profile (UserID, PropertyName, PropertyValue) VALUES (@p0, @p1, @p2)", user.UserID, property.Key, property.Value);
            }
        }

        private static UserInfo Fill(System.Data.IDataReader dr)
        {
            try
            {
                return dr.Read() ? Read(dr) : null;
            }
            finally
            {
                dr.Close();
            }
        }

        private static UserInfo Read(System.Data.IDataReader dr)
        {
            var user = new UserInfo
            {
                UserID = Convert.ToInt32(dr["UserID"]),
                PortalID = Convert.ToInt32(dr["PortalID"]),
                Username = Convert.ToString(dr["Username"]),
                FirstName = Convert.ToString(dr["FirstName"]),
                LastName = Convert.ToString(dr["LastName"]),
                DisplayName = Convert.ToString(dr["DisplayName"]),
                Email = Convert.ToString(dr["Email"]),
                IsSuperUser = Convert.ToBoolean(dr["IsSuperUser"]),
                IsDeleted = Convert.ToBoolean(dr["IsDeleted"]),
                CreatedDate = dr["CreatedDate"] == DBNull.Value ? Null.NullDate : Convert.ToDateTime(dr["CreatedDate"])
            };
            user.Membership.CreatedDate = user.CreatedDate;
            user.Membership.LastLoginDate = dr["LastLoginDate"] == DBNull.Value ? Null.NullDate : Convert.ToDateTime(dr["LastLoginDate"]);
            user.Membership.Approved = dr["Authorised"] == DBNull.Value || Convert.ToBoolean(dr["Authorised"]);
            return user;
        }

        private static ArrayList Page(string sql, int pageIndex, int pageSize, ref int totalRecords, params object[] values)
        {
            var all = new ArrayList();
            using (var dr = DataProvider.Instance().Query(sql + " ORDER BY u.Username", values))
            {
                while (dr.Read()) all.Add(Read(dr));
            }
            totalRecords = all.Count;
            var start = Math.Max(0, pageIndex) * (long)pageSize;
            if (start >= all.Count) return new ArrayList();
            return all.GetRange((int)start, (int)Math.Min(pageSize, all.Count - start));
        }
    }
}
