using TestSupport;
using Xunit;

namespace UserSwitcher.Tests
{
    /// <summary>The User Switcher on the running site: it sits behind the licence check.</summary>
    public class UserSwitcherTests
    {
        [Fact]
        public void UserSwitcher_ShowsTheLicenceMessageInsteadOfTheUsers()
        {
            var host = SiteClient.SignedIn("host", "host123!");
            host.Get(host.PageUrl("User Switcher"));
            Assert.Contains("This module needs a valid licence or trial.", host.Html);
            Assert.DoesNotContain("An error has occurred", host.Html);
            Assert.DoesNotContain("grdUsers", host.Html);
            Assert.DoesNotContain("Impersonate", host.Html);
        }
    }
}
