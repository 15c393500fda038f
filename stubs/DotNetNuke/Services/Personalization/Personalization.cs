// Stand-in for the platform's Personalization: a visitor's personal values, kept per user in the database
// (table Personalization), so that they outlive an application restart; an anonymous visitor's stay in the session.
using System;
using System.Data;
using System.Globalization;
using System.Web;
using DotNetNuke.Data;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Services.Personalization
{
    public partial class Personalization
    {
        private static string Key(string namingContainer, string key)
        {
            return "Personalization:" + namingContainer + ":" + key;
        }

        private static int UserId
        {
            get { return HttpContext.Current == null ? -1 : UserController.GetCurrentUserInfo().UserID; }
        }

        public static object GetProfile(string namingContainer, string key)
        {
            if (UserId >= 0)
            {
                using (IDataReader dr = DataProvider.Instance().Query("SELECT ValueType, ProfileValue FROM Personalization WHERE UserID = @p0 AND ProfileKey = @p1", UserId, Key(namingContainer, key)))
                {
                    return dr.Read() ? Convert.ChangeType(dr.GetString(1), Type.GetType(dr.GetString(0)), CultureInfo.InvariantCulture) : null;
                }
            }
            var session = HttpContext.Current == null ? null : HttpContext.Current.Session;
            return session == null ? null : session[Key(namingContainer, key)];
        }

        public static void SetProfile(string namingContainer, string key, object value)
        {
            if (UserId >= 0)
            {
                // Each call writes to the database at once here; the platform changes the
                // request's loaded profile and saves it later in the request.
                DataProvider.Instance().Execute("REPLACE INTO Personalization (UserID, ProfileKey, ValueType, ProfileValue) VALUES (@p0, @p1, @p2, @p3)",
                    UserId, Key(namingContainer, key), value.GetType().FullName, Convert.ToString(value, CultureInfo.InvariantCulture));
                return;
            }
            var session = HttpContext.Current == null ? null : HttpContext.Current.Session;
            if (session != null)
            {
                session[Key(namingContainer, key)] = value;
            }
        }

        public static void RemoveProfile(string namingContainer, string key)
        {
            if (UserId >= 0)
            {
                DataProvider.Instance().Execute("DELETE FROM Personalization WHERE UserID = @p0 AND ProfileKey = @p1", UserId, Key(namingContainer, key));
                return;
            }
            var session = HttpContext.Current == null ? null : HttpContext.Current.Session;
            if (session != null)
            {
                session.Remove(Key(namingContainer, key));
            }
        }
    }
}
