// Stand-in for the platform's PortalSecurity: role checks of the current user, input filtering, symmetric encryption.
using System;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Security;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Security
{
    public partial class PortalSecurity
    {
        [Flags]
        public enum FilterFlag
        {
            MultiLine = 1,
            NoMarkup = 2,
            NoScripting = 4,
            NoSQL = 8,
            NoAngleBrackets = 16,
            NoProfanity = 32
        }

        public static bool IsInRole(string role)
        {
            var user = UserController.GetCurrentUserInfo();
            if (string.IsNullOrEmpty(role)) return false;
            if (role == "All Users") return true;
            if (role == "Unauthenticated Users") return user.UserID < 0;
            return user.UserID >= 0 && user.IsInRole(role);
        }

        public static bool IsInRoles(string roles)
        {
            if (UserController.GetCurrentUserInfo().IsSuperUser) return true;
            if (string.IsNullOrEmpty(roles)) return false;
            foreach (var role in roles.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (role.StartsWith("!"))
                {
                    if (IsInRole(role.Substring(1))) return false;
                }
                else if (IsInRole(role))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// The MultiLine and NoProfanity flags change nothing in this stub, whereas DotNetNuke's
        /// own filter turns line breaks into HTML breaks for MultiLine and replaces listed words
        /// for NoProfanity. NoSQL here only doubles single quotes, while DotNetNuke's filter also
        /// strips SQL keywords and comment markers.
        /// </summary>
        public string InputFilter(string userInput, FilterFlag filterType)
        {
            if (userInput == null) return "";
            var result = userInput;
            if ((filterType & FilterFlag.NoScripting) != 0)
            {
                result = Regex.Replace(result, @"<script[^>]*>.*?</script>|javascript:|on\w+\s*=", "", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            }
            if ((filterType & FilterFlag.NoMarkup) != 0) result = HttpUtility.HtmlEncode(result);
            if ((filterType & FilterFlag.NoAngleBrackets) != 0) result = result.Replace("<", "").Replace(">", "");
            if ((filterType & FilterFlag.NoSQL) != 0) result = result.Replace("'", "''");
            return result;
        }

        public string Encrypt(string strKey, string strData)
        {
            if (string.IsNullOrEmpty(strData)) return "";
            using (var des = Crypto(strKey))
            {
                var data = Encoding.UTF8.GetBytes(strData);
                return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length));
            }
        }

        public string Decrypt(string strKey, string strData)
        {
            if (string.IsNullOrEmpty(strData)) return "";
            try
            {
                using (var des = Crypto(strKey))
                {
                    var data = Convert.FromBase64String(strData);
                    return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(data, 0, data.Length));
                }
            }
            catch (FormatException)
            {
                return "";
            }
            catch (CryptographicException)
            {
                return "";
            }
            catch (ArgumentException)
            {
                return "";
            }
        }

        public void SignOut()
        {
            FormsAuthentication.SignOut();
            if (HttpContext.Current != null)
            {
                HttpContext.Current.Items.Remove("UserInfo");
                if (HttpContext.Current.Session != null) HttpContext.Current.Session.Abandon();
            }
        }

        private static TripleDES Crypto(string key)
        {
            var des = TripleDES.Create();
            using (var md5 = MD5.Create())
            {
                var hash = md5.ComputeHash(Encoding.UTF8.GetBytes(key ?? ""));
                var bytes = new byte[24];
                Array.Copy(hash, bytes, 16);
                Array.Copy(hash, 0, bytes, 16, 8);
                des.Key = bytes;
                des.IV = new byte[8];
            }
            return des;
        }
    }
}
