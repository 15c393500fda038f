/*
 * Tests the site's navigation menu against pages that the tests insert straight into the database,
 * all under the TabPath prefix "//MenuTest". Those pages are deleted both when each test starts
 * and when it ends, so a run that stopped early leaves nothing behind for the next one. Each test
 * fetches pages through SiteClient and cuts the menu block out with Menu before asserting on its
 * markup. Together the tests cover the plain menu, submenus from a template named in a page's head
 * meta, skin: and portal: template locations, and a template that fails to load.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

namespace Navigation.Tests
{
    /// <summary>The site's menu, built by the templated menu navigation provider from the portal's pages.</summary>
    public class TemplatedMenuTests : IDisposable
    {
        public TemplatedMenuTests()
        {
            // Clearing at construction removes pages left by an earlier run whose Dispose never
            // ran.
            Dispose();
        }

        public void Dispose()
        {
            // Permissions go first because the subquery finds their TabIDs through Tabs; once
            // those rows are deleted the permissions could no longer be matched.
            SiteDatabase.Execute("DELETE FROM TabPermission WHERE TabID IN (SELECT TabID FROM Tabs WHERE TabPath LIKE '//MenuTest%')");
            SiteDatabase.Execute("DELETE FROM Tabs WHERE TabPath LIKE '//MenuTest%'");
        }

        /// <summary>A page for all users; a child page when a parent is given.</summary>
        private static object AddPage(string name, object parentId, string pageHeadText)
        {
            // A top page gets Level 0 and ParentId -1, while a child gets Level 1 and its parent's
            // id; the name fills both TabName and Title.
            SiteDatabase.Execute("INSERT INTO Tabs (PortalID, TabOrder, TabName, Title, TabPath, IsVisible, Level, ParentId, PageHeadText, UniqueId) VALUES (0, 900, @p0, @p0, @p1, 1, @p2, @p3, @p4, UUID())",
                                 name, "//MenuTest" + name, parentId == null ? 0 : 1, parentId ?? -1, pageHeadText);
            // The insert returns no id, so the TabID is read back by the TabPath, which is unique
            // to this page.
            var tabId = SiteDatabase.Scalar("SELECT TabID FROM Tabs WHERE TabPath = @p0", "//MenuTest" + name);
            SiteDatabase.Execute("INSERT INTO TabPermission (TabID, PermissionKey, RoleID) VALUES (@p0, 'VIEW', -1)", tabId);
            return tabId;
        }

        private static string Menu(string html)
        {
            // The lazy, Singleline match stops at the first "</div></div>" even across lines. With
            // no match the group value is an empty string, so assertions fail rather than throw.
            return Regex.Match(html, "<div class=\"nav\">(.*?)</div></div>", RegexOptions.Singleline).Groups[1].Value;
        }

        [Fact]
        public void EveryPage_ShowsTheMenuOfThePortalsPages()
        {
            var visitor = new SiteClient();
            var home = Menu(visitor.Get("Default.aspx"));
            Assert.Contains("<div class=\"dnnMenu\">", home);
            Assert.Contains(">Home</a>", home);
            Assert.DoesNotContain(">Admin</a>", home);
            // A second page, My Modules, checks that the menu is not limited to the home page.
            var myModules = SiteDatabase.Scalar("SELECT TabID FROM Tabs WHERE TabName = 'My Modules'");
            Assert.Contains(">Home</a>", Menu(visitor.Get("Default.aspx?tabid=" + myModules)));
            // The signed-in admin's landing page is the one expected to list Admin.
            Assert.Contains(">Admin</a>", Menu(SiteClient.SignedIn("admin", "admin123!").Html));
        }

        [Fact]
        public void PageWithMenuTemplateMeta_GetsItsSubmenuFromTheTemplate_AndTheTemplateCssOnce()
        {
            var products = AddPage("Products", null, "<meta name=\"menuTemplate\" content=\"Default\"/>");
            AddPage("Widgets", products, "");
            AddPage("Gadgets", products, "");
            var services = AddPage("Services", null, "<meta name=\"menuTemplate\" content=\"Default\"/>");
            AddPage("Support", services, "");
            AddPage("Plain", null, "");

            var html = new SiteClient().Get("Default.aspx");
            var menu = Menu(html);
            Assert.Matches("<a href=\"[^\"]*\">Products</a><ul><li><div class=\"menuTemplate\">\\s*<ul><li><a href=\"/Default.aspx\\?tabid=\\d+\">Widgets</a></li><li><a href=\"/Default.aspx\\?tabid=\\d+\">Gadgets</a></li></ul>", menu);
            Assert.Matches(">Services</a><ul><li><div class=\"menuTemplate\">\\s*<ul><li><a href=\"[^\"]*\">Support</a></li></ul>", menu);
            Assert.Contains(">Plain</a></li>", menu);
            // Both Products and Services use the Default template, yet its CSS link must appear
            // exactly once in the whole page.
            Assert.Single(Regex.Matches(html, "<link[^>]*href=\"/Providers/NavigationProviders/TemplatedDORVATORMenuNavigationProvider/Default.css\""));
        }

        [Theory]
        [InlineData("skin:", "Portals/_default/Skins/Plain")]
        [InlineData("portal:", "Portals/0")]
        public void MenuTemplateMeta_WithSkinOrPortalPrefix_LoadsTheTemplateFromThatFolder(string prefix, string folder)
        {
            // A copy of the default template, with a mark of its own, in the skin's or the portal's folder. It stays there:
            // deleting or rewriting a control that the site has compiled makes Mono restart the application, which breaks
            // the requests of the tests that follow.
            var site = Path.Combine(SiteClient.BuildFolder(), "site");
            var template = Path.Combine(site, folder, "MenuTestTemplate.ascx");
            // The prefix without its colon becomes a second class, e.g. "skin:" gives
            // class="menuTemplate skin", which proves which copy was loaded.
            var text = File.ReadAllText(Path.Combine(site, "Providers/NavigationProviders/TemplatedDORVATORMenuNavigationProvider/Default.ascx"))
                           .Replace("class=\"menuTemplate\"", "class=\"menuTemplate " + prefix.TrimEnd(':') + "\"");
            // Comparing first means a rerun with an unchanged template touches nothing on disk.
            if (!File.Exists(template) || File.ReadAllText(template) != text) File.WriteAllText(template, text);

            // The meta gives the prefix and the name with no extension, e.g.
            // "portal:MenuTestTemplate" for Portals/0/MenuTestTemplate.ascx.
            var parent = AddPage("Located", null, "<meta name=\"menuTemplate\" content=\"" + prefix + "MenuTestTemplate\"/>");
            AddPage("Child", parent, "");
            var menu = Menu(new SiteClient().Get("Default.aspx"));
            Assert.Matches(">Located</a><ul><li><div class=\"menuTemplate " + prefix.TrimEnd(':') + "\">\\s*<ul><li><a href=\"[^\"]*\">Child</a>", menu);
        }

        [Fact]
        public void TemplateThatFailsToLoad_ShowsTheErrorTemplateToAVisitor_AndTheExceptionToHost()
        {
            // "Missing" names a template with no file anywhere.
            var broken = AddPage("Broken", null, "<meta name=\"menuTemplate\" content=\"Missing\"/>");
            AddPage("Inside", broken, "");

            var visitor = new SiteClient();
            // An anonymous visitor gets the error template in place of the submenu, not a failed
            // page.
            Assert.Contains(">Broken</a><ul><li><div class=\"menuTemplateError\">", Menu(visitor.Get("Default.aspx")));

            var host = SiteClient.SignedIn("host", "host123!");
            // The host instead sees the exception text, naming Missing.ascx, with status 500.
            Assert.Contains("Missing.ascx", host.Html);
            Assert.Equal(System.Net.HttpStatusCode.InternalServerError, host.StatusCode);
        }
    }
}
