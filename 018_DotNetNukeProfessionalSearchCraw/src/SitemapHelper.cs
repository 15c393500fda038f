/*
 * Downloads a sitemap in the constructor and keeps the trimmed text of every loc element under the
 * url elements of a urlset root. Element names are matched by local name, so any XML namespace is
 * accepted. IsValid tells callers whether reading succeeded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// Fetches a sitemap (urlset of url/loc) and lists its page addresses.
    /// </summary>
    public class SitemapHelper
    {
        private readonly List<string> _urls = new List<string>();

        public SitemapHelper(string url)
        {
            try
            {
                using (var client = new WebClient())
                {
                    XDocument sitemap = XDocument.Parse(client.DownloadString(url));
                    // Any other root, such as a sitemap index, leaves the list empty and IsValid
                    // false.
                    if (sitemap.Root == null || sitemap.Root.Name.LocalName != "urlset")
                        return;

                    _urls.AddRange(sitemap.Root.Elements().Where(e => e.Name.LocalName == "url")
                        .SelectMany(e => e.Elements().Where(l => l.Name.LocalName == "loc"))
                        .Select(l => l.Value.Trim()));
                    IsValid = true;
                }
            }
            catch (Exception)
            {
                IsValid = false;
            }
        }

        public bool IsValid { get; private set; }

        public IEnumerable<string> Urls
        {
            get { return _urls; }
        }
    }
}
