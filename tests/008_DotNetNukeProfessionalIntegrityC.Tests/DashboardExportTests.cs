/*
 * Exercises the running site's dashboard Web API and its Integrity Checker page. The first test
 * edits one signed skin file, deletes another and corrupts the signature database in the site's
 * build folder. It then asks the Controls action for XML, checks that each change is reported, and
 * restores all three files in finally. The second test checks that the host gets only the licence
 * notice on the Integrity Checker page.
 */
using System.IO;
using TestSupport;
using Xunit;

namespace IntegrityChecker.Tests
{
    /// <summary>The integrity report of the running site's core files, as the platform dashboard exports it (not behind the licence check).</summary>
    public class DashboardExportTests
    {
        /// <summary>
        /// Base URL of the dashboard Web API; the tests append the action name Controls.
        /// </summary>
        private static readonly string Api = SiteClient.SiteUrl + "DesktopModules/DorvatorDash_SimpleDashboard/API/Dash/";

        [Fact]
        public void Controls_ShowsModifiedAndMissingSignedFiles_AndABrokenDatabase()
        {
            var site = Path.Combine(SiteClient.BuildFolder(), "site");
            var css = Path.Combine(site, "Portals/_default/Skins/Plain/skin.css");
            var placeholder = Path.Combine(site, "Portals/0/placeholder.txt");
            var database = Path.Combine(site, "DotNetNuke.signatures");
            // The originals are read before any change, so finally can write all three back even
            // after a failed assertion.
            var cssText = File.ReadAllText(css);
            var placeholderText = File.ReadAllText(placeholder);
            var databaseText = File.ReadAllText(database);
            try
            {
                File.AppendAllText(css, "/* changed */");
                File.Delete(placeholder);
                // Requested with application/xml so the body can be matched against the XML
                // element names below.
                var body = SiteClient.SignedIn("host", "host123!").Get(Api + "Controls", "application/xml");
                Assert.Contains("<ModifiedFile path=\"Portals/_default/Skins/Plain/skin.css\" algorithm=\"SHA256\">", body);
                Assert.Contains("<ExpectedHash>", body);
                Assert.Contains("<MissingFile path=\"Portals/0/placeholder.txt\"", body);

                // "<signature>" is 11 characters long, so +20 points 9 characters into the tag's
                // content.
                var signature = databaseText.IndexOf("<signature>", System.StringComparison.Ordinal) + 20;
                // That one character is flipped (A becomes B, anything else becomes A), so the
                // file always differs from the original by exactly one character and its signature
                // no longer verifies.
                File.WriteAllText(database, databaseText.Substring(0, signature) + (databaseText[signature] == 'A' ? 'B' : 'A') + databaseText.Substring(signature + 1));
                Assert.Contains("<InvalidDatabase", SiteClient.SignedIn("host", "host123!").Get(Api + "Controls", "application/xml"));
            }
            finally
            {
                File.WriteAllText(css, cssText);
                // The deleted placeholder is recreated with its old text.
                File.WriteAllText(placeholder, placeholderText);
                File.WriteAllText(database, databaseText);
            }
        }


        [Fact]
        public void IntegrityPage_ShowsTheLicenceMessageToTheHost()
        {
            var tabId = SiteDatabase.Scalar("SELECT TabID FROM Tabs WHERE TabName = 'Integrity Checker'");
            var html = SiteClient.SignedIn("host", "host123!").Get("Default.aspx?tabid=" + tabId);
            Assert.Contains("needs a valid licence", html);
            // Without a licence the page must not render the file lists, e.g. the unmodifiedFiles
            // element.
            Assert.DoesNotContain("unmodifiedFiles", html);
        }
    }
}
