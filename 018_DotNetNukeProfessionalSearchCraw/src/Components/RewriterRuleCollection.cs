/*
 * An ordered list of RewriterRule items, filled by RewriterConfiguration.
 */
using System.Collections.ObjectModel;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider.Components
{
    public class RewriterRuleCollection : Collection<RewriterRule>
    {
    }
}
