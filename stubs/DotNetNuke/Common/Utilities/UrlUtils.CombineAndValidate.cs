// Stand-in for the platform's URL helpers, part 002: joining paths and checking a return URL.
using System;

namespace DotNetNuke.Common.Utilities
{
    public static partial class UrlUtils
    {
        public static string Combine(string baseUrl, string relativeUrl)
        {
            if (string.IsNullOrEmpty(baseUrl)) return relativeUrl;
            if (string.IsNullOrEmpty(relativeUrl)) return baseUrl;
            return baseUrl.TrimEnd('/', '\\') + "/" + relativeUrl.TrimStart('/', '\\');
        }

        /// <summary>The URL when it is a local path, else null: a return URL may not lead to another site or run script.</summary>
        public static string ValidReturnUrl(string url)
        {
            if (string.IsNullOrEmpty(url))
            {
                return null;
            }
            var decoded = Uri.UnescapeDataString(url).Trim();
            if (!decoded.StartsWith("/") || decoded.StartsWith("//") || decoded.StartsWith("/\\") || decoded.IndexOf("javascript:", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return null;
            }
            return url;
        }
    }
}
