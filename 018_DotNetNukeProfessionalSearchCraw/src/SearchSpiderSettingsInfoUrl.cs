namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// One site the crawler indexes: its start URL, sitemap, the role (and a user in it) to crawl
    /// as, and the Windows credentials (password encrypted by IndexUrlHelper).
    /// </summary>
    public class SearchSpiderSettingsInfoUrl
    {
        public int UrlId { get; set; }
        public string Url { get; set; }
        public bool UrlActive { get; set; }
        public string UrlSitemap { get; set; }
        public string UrlDORVATORRole { get; set; }
        public string UrlDORVATORUser { get; set; }
        public bool UrlWinAuthentication { get; set; }
        public string UrlWinDomain { get; set; }
        public string UrlWinUser { get; set; }
        public string UrlWinPassword { get; set; }
    }
}
