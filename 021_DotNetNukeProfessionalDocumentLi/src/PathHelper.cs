/*
 * Maps a file or folder path to a URL. It strips the application's physical root and prefixes the
 * current request's scheme, host, port and application path, so it needs an HttpContext.
 * Directories get a trailing slash.
 */
using System;
using System.IO;
using System.Web;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// Turns a physical path under the web application into its absolute http address.
    /// </summary>
    public static class PathHelper
    {
        public static string PhysicalToAbsolute(string physicalPath)
        {
            var request = HttpContext.Current.Request;
            var root = request.PhysicalApplicationPath.Replace('\\', '/').TrimEnd('/');
            var path = physicalPath.Replace('\\', '/');
            if (!path.StartsWith(root, StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("The path is not under the web application.", "physicalPath");
            }
            var relative = path.Substring(root.Length).TrimStart('/');
            var appPath = request.ApplicationPath.TrimEnd('/');
            return request.Url.GetLeftPart(UriPartial.Authority) + appPath + "/" + relative + (Directory.Exists(physicalPath) ? "/" : "");
        }
    }
}
