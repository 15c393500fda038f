using System;
using System.Collections;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security.Roles;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// Checks and prepares what the settings page stores for a crawled URL.
    /// </summary>
    public static class IndexUrlHelper
    {
        public enum IndexUrlValidationStatus
        {
            Valid,
            Invalid,
            Empty
        }

        public static IndexUrlValidationStatus ValidateUrl(string url)
        {
            if (String.IsNullOrEmpty(url))
                return IndexUrlValidationStatus.Empty;

            Uri uri;
            if (Uri.TryCreate(url, UriKind.Absolute, out uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps))
                return IndexUrlValidationStatus.Valid;

            return IndexUrlValidationStatus.Invalid;
        }

        public static bool ExistsOtherIndexWithSameUrl(string url, int urlId)
        {
            return new SearchSpiderSettingsController().SelectUrl().Cast<SearchSpiderSettingsInfoUrl>()
                .Any(u => u.UrlId != urlId && u.Url.TrimEnd('/').Equals(url.TrimEnd('/'), StringComparison.InvariantCultureIgnoreCase));
        }

        /// <summary>
        /// The crawler impersonates one user of the chosen role; no role, no user. With no portal
        /// (a new URL), the role is looked up in the current portal, whose roles the page lists.
        /// </summary>
        public static string GetUserNameForSelectedRoles(int portalId, string roleName)
        {
            if (String.IsNullOrEmpty(roleName))
                return String.Empty;

            if (portalId == int.MinValue || Null.IsNull(portalId))
                portalId = PortalController.GetCurrentPortalSettings().PortalId;

            ArrayList users = new RoleController().GetUsersByRoleName(portalId, roleName);
            UserInfo user = users.Cast<UserInfo>().FirstOrDefault(u => !u.IsSuperUser);
            return user != null ? user.Username : String.Empty;
        }

        /// <summary>
        /// Encrypts as SearchSpider.Decrypt decrypts. An empty box keeps the password stored for the URL.
        /// </summary>
        public static string EncryptWindowsPassword(string password, int urlId)
        {
            if (String.IsNullOrEmpty(password))
            {
                SearchSpiderSettingsInfoUrl info = urlId > 0 ? new SearchSpiderSettingsController().SelectUrlById(urlId) : null;
                return info != null ? info.UrlWinPassword : String.Empty;
            }

            byte[] inputArray = Encoding.UTF8.GetBytes(password);
            var tripleDes = new TripleDESCryptoServiceProvider
            {
                Key = new ASCIIEncoding().GetBytes("123456789012345678901234"),
                Mode = CipherMode.ECB,
                Padding = PaddingMode.PKCS7
            };
            ICryptoTransform cryptoTransform = tripleDes.CreateEncryptor();
            byte[] resultArray = cryptoTransform.TransformFinalBlock(inputArray, 0, inputArray.Length);
            tripleDes.Clear();
            return Convert.ToBase64String(resultArray);
        }
    }
}
