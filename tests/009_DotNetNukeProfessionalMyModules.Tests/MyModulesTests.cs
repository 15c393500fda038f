/*
 * Drives the My Modules page over HTTP as different signed-in users and checks its grid of
 * editable modules against rows read straight from the site database. PageUrl looks the page's tab
 * id up on each call, Titles pulls the module titles out of the grid rows, and PageTo follows
 * numbered pager postbacks until a wanted fragment turns up. The sorting test adds a hidden page
 * that places every portal module a second time so the grid runs past one page, and removes those
 * rows in finally so later tests see the original data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

namespace MyModules.Tests
{
    /// <summary>The My Modules page: the modules that the visitor may edit, in the grid stand-in (sorting, paging).</summary>
    public class MyModulesTests
    {
        private static string PageUrl()
        {
            return "Default.aspx?tabid=" + SiteDatabase.Scalar("SELECT TabID FROM Tabs WHERE TabName = 'My Modules'");
        }

        /// <summary>The module titles of the grid's rows, in order.</summary>
        private static List<string> Titles(string html)
        {
            // Only cells whose link ends in "#digits" (page#module) match, so the page-link cells,
            // which carry no fragment, are not counted; titles are HTML-decoded so "&amp;"
            // compares as "&". Example: <td><a href="/Default.aspx?tabid=5#12">My Modules</a></td>
            // yields "My Modules".
            return Regex.Matches(html, "<td><a href=\"[^\"]*#\\d+\">([^<]*)</a></td>").Cast<Match>().Select(m => WebUtility.HtmlDecode(m.Groups[1].Value)).ToList();
        }

        /// <summary>The grid page, from the first one on, that holds the fragment: admin may edit more modules than a page shows.</summary>
        private static string PageTo(SiteClient client, string fragment)
        {
            var html = client.Get(PageUrl());
            Assert.Equal(HttpStatusCode.OK, client.StatusCode);
            // The count starts at 2 because the first page is already loaded. Each round posts
            // back the pager link whose text is that page number, and the assertion inside ends
            // the loop with a message once no such link exists, instead of looping when the
            // fragment never shows.
            for (var page = 2; !html.Contains(fragment); page++)
            {
                // Pager links render as __doPostBack calls with HTML-encoded apostrophes (&#39;);
                // the group captures the event target to post back.
                var link = Regex.Match(html, "__doPostBack\\(&#39;([^&]*)&#39;,&#39;&#39;\\)\">" + page + "</a>");
                Assert.True(link.Success, "No page of the grid holds " + fragment);
                // The returned page replaces html, so the next round searches its pager for the
                // following number.
                html = client.PostBack(link.Groups[1].Value, null);
            }
            return html;
        }

        [Fact]
        public void Admin_SeesTheModulesHeMayEdit_WithPageTitleTypeAndActionLinks()
        {
            var admin = SiteClient.SignedIn("admin", "admin123!");
            var myModulesTab = SiteDatabase.Scalar("SELECT TabID FROM Tabs WHERE TabName = 'My Modules'");
            // The module that sits on the My Modules page itself, read by its tab id.
            var myModulesModule = SiteDatabase.Scalar("SELECT ModuleID FROM TabModules WHERE TabID = @p0", myModulesTab);
            // Page link, module link (page#module), type and the settings link of the page's own module.
            var html = PageTo(admin, "<a href=\"/Default.aspx?tabid=" + myModulesTab + "#" + myModulesModule + "\">");
            // The page-link cell has no #fragment, while the module link on the next line does.
            Assert.Contains("<td><a href=\"/Default.aspx?tabid=" + myModulesTab + "\">My Modules</a></td>", html);
            Assert.Contains("<a href=\"/Default.aspx?tabid=" + myModulesTab + "#" + myModulesModule + "\">My Modules</a>", html);
            Assert.Contains("<td>My Modules Module</td>", html);
            // The settings link uses ctl=Module&ModuleId, with & encoded as &amp; in the HTML.
            Assert.Contains("/Default.aspx?tabid=" + myModulesTab + "&amp;ctl=Module&amp;ModuleId=" + myModulesModule + "\">[Settings]</a>", html);
            // The module link lands on the module: its page holds the anchor of that name.
            Assert.Contains("<a name=\"" + myModulesModule + "\"></a>", admin.Get("Default.aspx?tabid=" + myModulesTab));
            // A DORVATOR_HTML module gets its edit link.
            var html1 = SiteDatabase.Rows("SELECT tm.TabID, m.ModuleID FROM TabModules tm JOIN Modules m ON m.ModuleID = tm.ModuleID JOIN ModuleDefinitions md ON md.ModuleDefID = m.ModuleDefID " +
                                          "JOIN DesktopModules dm ON dm.DesktopModuleID = md.DesktopModuleID WHERE dm.ModuleName = 'DORVATOR_HTML' LIMIT 1");
            // With no DORVATOR_HTML module in the database, the edit-link check is skipped.
            if (html1.Count > 0)
            {
                html = PageTo(admin, "<a href=\"/Default.aspx?tabid=" + html1[0]["TabID"] + "#" + html1[0]["ModuleID"] + "\">");
                // The edit link uses ctl=edit&mid, and its text ends in a space before </a>.
                Assert.Contains("tabid=" + html1[0]["TabID"] + "&amp;ctl=edit&amp;mid=" + html1[0]["ModuleID"] + "\">[Edit] </a>", html);
            }
        }

        [Fact]
        public void User1_WhoMayEditNothing_SeesAnEmptyList()
        {
            var user = SiteClient.SignedIn("user1", "user123!");
            var html = user.Get(PageUrl());
            Assert.Equal(HttpStatusCode.OK, user.StatusCode);
            // The grid table is rendered even when it holds no module rows.
            Assert.Contains("rgMasterTable", html);
            Assert.Empty(Titles(html));
            Assert.DoesNotContain("[Settings]", html);
        }

        [Fact]
        public void Grid_SortsByAColumn_AndPages()
        {
            // A hidden page that holds every module once more gives the grid more than one page of rows.
            SiteDatabase.Execute("INSERT INTO Tabs (PortalID, TabOrder, TabName, Title, TabPath, IsVisible, Level, UniqueId) VALUES (0, 990, 'More Modules', 'More Modules', '//MoreModules', 0, 0, UUID())");
            // MAX picks the newest row if an earlier run left a page of the same name behind.
            var tabId = SiteDatabase.Scalar("SELECT MAX(TabID) FROM Tabs WHERE TabName = 'More Modules'");
            try
            {
                SiteDatabase.Execute("INSERT INTO TabPermission (TabID, PermissionKey, RoleID) VALUES (@p0, 'VIEW', 0)", tabId);
                // Every portal-0 module gets a second placement titled "Zz Copy <ModuleID>"; that
                // prefix lets the descending sort put a copy first.
                SiteDatabase.Execute("INSERT INTO TabModules (TabID, ModuleID, ModuleTitle, PaneName, ModuleOrder, UniqueId) " +
                                     "SELECT @p0, ModuleID, CONCAT('Zz Copy ', ModuleID), 'ContentPane', 1, UUID() FROM Modules WHERE PortalID = 0", tabId);
                var admin = SiteClient.SignedIn("admin", "admin123!");
                var firstPage = Titles(admin.Get(PageUrl()));
                // The grid shows ten rows on its first page.
                Assert.Equal(10, firstPage.Count);

                admin.PostBack(Regex.Match(admin.Html, "__doPostBack\\(&#39;([^&]*)&#39;,&#39;&#39;\\)\">2</a>").Groups[1].Value, null);
                var secondPage = Titles(admin.Html);
                Assert.NotEmpty(secondPage);
                // No title may appear on both the first and the second page.
                Assert.Empty(secondPage.Intersect(firstPage));
                Assert.Contains("[Settings]", admin.Html);

                var sortTitle = Regex.Match(admin.Html, "__doPostBack\\(&#39;([^&]*)&#39;,&#39;&#39;\\)\">Module Title</a>").Groups[1].Value;
                admin.PostBack(sortTitle, null);
                var ascending = Titles(admin.Html);
                // The ascending page must equal itself sorted with the current culture's comparer.
                Assert.Equal(ascending.OrderBy(t => t, StringComparer.CurrentCulture).ToList(), ascending);
                // A second click on the same header reverses the sort.
                admin.PostBack(sortTitle, null);
                var descending = Titles(admin.Html);
                Assert.StartsWith("Zz Copy", descending[0]);
                Assert.Equal(descending.OrderByDescending(t => t, StringComparer.CurrentCulture).ToList(), descending);
            }
            finally
            {
                // Child rows go first, the Tabs row last.
                SiteDatabase.Execute("DELETE FROM TabModules WHERE TabID = @p0", tabId);
                SiteDatabase.Execute("DELETE FROM TabPermission WHERE TabID = @p0", tabId);
                SiteDatabase.Execute("DELETE FROM Tabs WHERE TabID = @p0", tabId);
            }
        }
    }
}
