using TestSupport;
using Xunit;

namespace WebServerManager.Tests
{
    /// <summary>The Web Server Manager on the running site: it sits behind the licence check.</summary>
    public class WebServerManagerTests
    {
        [Fact]
        public void WebServerManager_ShowsTheLicenceMessageInsteadOfTheServers()
        {
            var host = SiteClient.SignedIn("host", "host123!");
            host.Get(host.PageUrl("Web Server Manager"));
            Assert.Contains("This module needs a valid licence or trial.", host.Html);
            Assert.DoesNotContain("An error has occurred", host.Html);
            Assert.DoesNotContain("lstServers", host.Html);
            Assert.DoesNotContain("cmdExpire", host.Html);
        }
    }
}
