// Stand-in for the platform's Personalization: a visitor's personal values, kept in the session.
using System.Web;

namespace DotNetNuke.Services.Personalization
{
    public partial class Personalization
    {
        private static string Key(string namingContainer, string key)
        {
            return "Personalization:" + namingContainer + ":" + key;
        }

        public static object GetProfile(string namingContainer, string key)
        {
            var session = HttpContext.Current == null ? null : HttpContext.Current.Session;
            return session == null ? null : session[Key(namingContainer, key)];
        }

        public static void SetProfile(string namingContainer, string key, object value)
        {
            var session = HttpContext.Current == null ? null : HttpContext.Current.Session;
            if (session != null)
            {
                session[Key(namingContainer, key)] = value;
            }
        }

        public static void RemoveProfile(string namingContainer, string key)
        {
            var session = HttpContext.Current == null ? null : HttpContext.Current.Session;
            if (session != null)
            {
                session.Remove(Key(namingContainer, key));
            }
        }
    }
}
