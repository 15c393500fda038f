namespace DotNetNuke.Professional.SearchCrawler.SearchSpider.Components
{
    /// <summary>
    /// A friendly-URL rule: a regular expression for the URL and the address it stands for.
    /// </summary>
    public class RewriterRule
    {
        public string LookFor { get; set; }
        public string SendTo { get; set; }
    }
}
