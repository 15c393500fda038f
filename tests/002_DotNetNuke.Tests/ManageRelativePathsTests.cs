/*
 * Calls HtmlTextController.ManageRelativePaths directly, without a site, and pins its output for
 * relative, absolute and portal-rooted src values and for a value with no closing quote.
 */
using DotNetNuke.Professional.HtmlPro;
using Xunit;

namespace HtmlPro.Tests
{
    /// <summary>The rewriting of relative src/background paths onto the portal's home folder, which every view of the module runs.</summary>
    public class ManageRelativePathsTests
    {
        [Fact]
        public void RelativePathsGoUnderThePortalFolder_AbsoluteOnesStay()
        {
            var html = "<img src=\"images/a.png\"><img src=\"http://example.com/b.png\"><img src=\"/Portals/0/c.png\"><td background=\"d.gif\">";
            // Only src is rewritten because that attribute is passed, so background="d.gif" stays.
            // Both the relative a.png and the already rooted /Portals/0/c.png come out under the
            // lower-cased /portals/0/, while the http URL is untouched.
            Assert.Equal("<img src=\"/portals/0/images/a.png\"><img src=\"http://example.com/b.png\"><img src=\"/portals/0/c.png\"><td background=\"d.gif\">",
                         HtmlTextController.ManageRelativePaths(html, "/Portals/0/", "src", 0));
        }

        [Fact]
        public void ValueWithoutClosingQuote_IsKeptAsItIs()
        {
            // With or without the closing quote the path gets the portal prefix; the output keeps
            // whatever quote the input had.
            Assert.Equal("<img src=\"/portals/0/a.png", HtmlTextController.ManageRelativePaths("<img src=\"a.png", "/Portals/0/", "src", 0));
            Assert.Equal("<img src=\"/portals/0/a.png\"", HtmlTextController.ManageRelativePaths("<img src=\"a.png\"", "/Portals/0/", "src", 0));
        }
    }
}
