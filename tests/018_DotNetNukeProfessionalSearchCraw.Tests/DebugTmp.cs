using System.Collections.Generic;
using System.IO;
using TestSupport;
using Xunit;
namespace SearchCrawler.Tests {
public class DebugTmp {
  [Fact] public void Dbg() {
    var h = SiteClient.SignedIn("host", "host123!");
    File.WriteAllText("/tmp/d0.html", h.Html);
    h.Get(h.PageUrl("Search Crawler Admin"));
    File.WriteAllText("/tmp/d1.html", h.Html);
    h.PostBack("cmdUrlAdd", null);
    File.WriteAllText("/tmp/d2.html", h.Html + "\n<!--" + string.Join("\n", h.Form("cmdUrlAdd", null)) + "-->");
    h.PostBack("cmdUpdateUrlConfig", new Dictionary<string, string> { { "txtUrl", SiteClient.SiteUrl.TrimEnd('/') } });
    File.WriteAllText("/tmp/d3.html", h.Html);
  } } }
