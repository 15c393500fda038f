namespace DotNetNuke.Professional.SearchCrawler.SearchSpider.Components
{
    public static class RewriterUtils
    {
        /// <summary>
        /// Resolves an application-relative URL ("~/...") against the application's base URL.
        /// </summary>
        public static string ResolveUrl(string appPath, string url)
        {
            if (url.Length == 0 || url[0] != '~')
                return url;

            if (url.Length == 1)
                return appPath;

            return appPath.TrimEnd('/') + "/" + url.Substring(1).TrimStart('/', '\\');
        }
    }
}
