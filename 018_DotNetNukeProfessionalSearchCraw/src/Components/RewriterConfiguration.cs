using System.IO;
using System.Xml.Linq;
using DotNetNuke.Common;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider.Components
{
    /// <summary>
    /// The site's friendly-URL rules, read from SiteUrls.config in the application folder
    /// (RewriterConfig/Rules/RewriterRule with LookFor and SendTo). No file means no rules.
    /// </summary>
    public class RewriterConfiguration
    {
        public RewriterRuleCollection Rules { get; private set; }

        public static RewriterConfiguration GetConfig()
        {
            var config = new RewriterConfiguration { Rules = new RewriterRuleCollection() };
            string fileName = Path.Combine(Globals.ApplicationMapPath, "SiteUrls.config");
            if (File.Exists(fileName))
            {
                foreach (XElement rule in XDocument.Load(fileName).Descendants("RewriterRule"))
                {
                    config.Rules.Add(new RewriterRule { LookFor = (string)rule.Element("LookFor"), SendTo = (string)rule.Element("SendTo") });
                }
            }
            return config;
        }
    }
}
