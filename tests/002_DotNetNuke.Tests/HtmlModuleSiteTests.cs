/*
 * Runs end-to-end checks of an HTML module against a running site. Each test signs in through
 * SiteClient, either calls the module's Web API or posts back on the Module Tools page, and then
 * checks both the response and the site database, read directly through SiteDatabase.Scalar. Most
 * tests make their own module with NewModule on the home tab, so the seeded Welcome module's
 * content stays as it was. Every Web API call needs the tab and module headers plus an
 * anti-forgery token taken from a page fetched by the same client, so ModuleHeaders must be given
 * the client that will send the request. The versioning test switches portal settings on and
 * removes them again in finally.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;
using static TestSupport.SiteDatabase;

namespace HtmlPro.Tests
{
    /// <summary>The HTML module on the running site: its view, its Web API (HtmlTextProController) and the host's tools of its controller.</summary>
    public class HtmlModuleSiteTests
    {
        /// <summary>
        /// Base URL of the module's Web API; each call appends an action name such as Save,
        /// CreateNewModule or MakeMaster.
        /// </summary>
        private static readonly string Api = SiteClient.SiteUrl + "DesktopModules/HtmlPro/API/HtmlTextPro/";
        /// <summary>
        /// Tab the tests treat as the home page; HomeModuleId finds the Welcome module on it, and
        /// NewModule places new modules on it.
        /// </summary>
        private const int HomeTabId = 1;

        /// <summary>
        /// Looked up on every access rather than cached, by the module title 'Welcome' on the home
        /// tab.
        /// </summary>
        private static int HomeModuleId
        {
            get { return Convert.ToInt32(Scalar("SELECT ModuleID FROM TabModules WHERE TabID = @p0 AND ModuleTitle = 'Welcome'", HomeTabId)); }
        }

        /// <summary>
        /// Orders by Version descending and takes one row, so this is the newest version whether or
        /// not it is published.
        /// </summary>
        private static string LatestContent(int moduleId)
        {
            return (string)Scalar("SELECT Content FROM HtmlText WHERE ModuleID = @p0 ORDER BY Version DESC LIMIT 1", moduleId);
        }

        /// <summary>Headers of a Web API call about a module: its tab and module, and the anti-forgery token that its page gave.</summary>
        private static IDictionary<string, string> ModuleHeaders(SiteClient client, int tabId, int moduleId)
        {
            // The tab page is fetched with the same client first, because the hidden
            // __RequestVerificationToken field read next comes from this page.
            client.Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + tabId);
            string token;
            // TryGetValue leaves token null when the page has no such field; the header is then
            // sent as an empty string rather than left out.
            client.Form(null, null).TryGetValue("__RequestVerificationToken", out token);
            return new Dictionary<string, string> { { "TabId", tabId.ToString() }, { "ModuleId", moduleId.ToString() }, { "RequestVerificationToken", token ?? "" } };
        }

        private static int NewModule(SiteClient admin, string content)
        {
            var body = admin.PostJson(Api + "CreateNewModule", "{\"PaneName\":\"ContentPane\",\"Content\":\"" + content + "\"}", ModuleHeaders(admin, HomeTabId, HomeModuleId));
            Assert.Equal(HttpStatusCode.OK, admin.StatusCode);
            // Pulls the number from the body with a regex, e.g. {"moduleId":57} gives 57;
            // int.Parse throws if the field is absent.
            return int.Parse(Regex.Match(body, "\"moduleId\":(\\d+)").Groups[1].Value);
        }

        /// <summary>
        /// The stored welcome text carries a [Portal:PortalName] token (it shows up raw in the
        /// search test), which the view replaces with the portal's name, My Website.
        /// </summary>
        [Fact]
        public void Visitor_SeesPublishedContentWithTokensReplaced()
        {
            var html = new SiteClient().Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + HomeTabId);
            Assert.Contains("<h2>Welcome</h2>", html);
            Assert.Contains("This page is My Website.", html);
        }

        /// <summary>
        /// The content goes in HTML-encoded, and the anonymous visitor's page must show it decoded
        /// into real tags and plain double quotes.
        /// </summary>
        [Fact]
        public void Visitor_SeesEncodedDoubleQuotesAsDoubleQuotes()
        {
            NewModule(SiteClient.SignedIn("admin", "admin123!"), "&lt;p&gt;She said &quot;quoted&quot;&lt;/p&gt;");
            Assert.Contains("<p>She said \"quoted\"</p>", new SiteClient().Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + HomeTabId));
        }

        /// <summary>
        /// Saving the same text a second time answers success false, while the stored content stays
        /// the second text.
        /// </summary>
        [Fact]
        public void Save_StoresChangedText_AndAnswersFalseForUnchangedText()
        {
            var admin = SiteClient.SignedIn("admin", "admin123!");
            var moduleId = NewModule(admin, "<p>first</p>");
            var headers = ModuleHeaders(admin, HomeTabId, moduleId);

            Assert.Contains("\"success\":true", admin.PostJson(Api + "Save", "{\"HtmlText\":\"<p>second</p>\"}", headers));
            Assert.Equal("<p>second</p>", LatestContent(moduleId));
            Assert.Contains("\"success\":false", admin.PostJson(Api + "Save", "{\"HtmlText\":\"<p>second</p>\"}", headers));
        }

        /// <summary>
        /// Two refusals must both give 401. The first is an anonymous client even though it holds a
        /// page token. The second is a signed-in admin whose headers lack RequestVerificationToken.
        /// </summary>
        [Fact]
        public void Save_IsRefusedToAnonymousCallers_AndWithoutAntiForgeryToken()
        {
            var anonymous = new SiteClient();
            anonymous.PostJson(Api + "Save", "{\"HtmlText\":\"x\"}", ModuleHeaders(anonymous, HomeTabId, HomeModuleId));
            Assert.Equal(HttpStatusCode.Unauthorized, anonymous.StatusCode);

            var admin = SiteClient.SignedIn("admin", "admin123!");
            admin.PostJson(Api + "Save", "{\"HtmlText\":\"x\"}", new Dictionary<string, string> { { "TabId", HomeTabId.ToString() }, { "ModuleId", HomeModuleId.ToString() } });
            Assert.Equal(HttpStatusCode.Unauthorized, admin.StatusCode);
        }

        /// <summary>
        /// The expected content is the old text followed by the new, so UpdateModuleContent appends
        /// rather than replaces.
        /// </summary>
        [Fact]
        public void CreateNewModule_PlacesContentOnThePage_AndUpdateModuleContentAppends()
        {
            var admin = SiteClient.SignedIn("admin", "admin123!");
            var moduleId = NewModule(admin, "<p>made by the API</p>");
            Assert.Equal(HomeTabId, Convert.ToInt32(Scalar("SELECT TabID FROM TabModules WHERE ModuleID = @p0", moduleId)));

            admin.PostJson(Api + "UpdateModuleContent", "{\"ModuleId\":" + moduleId + ",\"Content\":\"<p>appended</p>\"}", ModuleHeaders(admin, HomeTabId, moduleId));
            Assert.Equal(HttpStatusCode.OK, admin.StatusCode);
            Assert.Equal("<p>made by the API</p><p>appended</p>", LatestContent(moduleId));
            Assert.Contains("made by the API", new SiteClient().Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + HomeTabId));
        }

        /// <summary>
        /// The module is shared by inserting a second TabModules row on the DORVATOR_HTML tab. That
        /// page then offers the master page action. MakeMaster, sent with that tab's headers, moves
        /// the module's ContentItems row to it.
        /// </summary>
        [Fact]
        public void MakeMaster_MovesTheSharedModulesContentItemToThisPage()
        {
            var admin = SiteClient.SignedIn("admin", "admin123!");
            var moduleId = NewModule(admin, "<p>shared</p>");
            var otherTab = Convert.ToInt32(Scalar("SELECT TabID FROM Tabs WHERE TabName = 'DORVATOR_HTML'"));
            // Scalar serves for a plain INSERT here; its result is ignored.
            Scalar("INSERT INTO TabModules (TabID, ModuleID, ModuleTitle, PaneName, ModuleOrder) VALUES (@p0, @p1, 'Shared', 'ContentPane', 5)", otherTab, moduleId);

            var page = admin.Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + otherTab);
            Assert.Contains("master page", page);

            // The body is empty; the tab and module reach the server only through the headers.
            Assert.Contains("\"success\":\"success\"", admin.PostJson(Api + "MakeMaster", "", ModuleHeaders(admin, otherTab, moduleId)));
            Assert.Equal(otherTab, Convert.ToInt32(Scalar("SELECT TabID FROM ContentItems WHERE ModuleID = @p0", moduleId)));
        }

        /// <summary>
        /// The edit control (ctl=Edit) shows the licence message in place of the editor, so the
        /// page has no cmdClose button.
        /// </summary>
        [Fact]
        public void EditPage_ShowsTheLicenceMessage()
        {
            var admin = SiteClient.SignedIn("admin", "admin123!");
            var html = admin.Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + HomeTabId + "&ctl=Edit&mid=" + HomeModuleId);
            Assert.Contains("licence", html);
            Assert.DoesNotContain("cmdClose", html);
        }

        /// <summary>
        /// Opens the Module Tools page, then posts back by pressing the named button with the given
        /// fields. The response is HTML-decoded, so tests can match markup such as &lt;htmltext&gt;
        /// literally.
        /// </summary>
        private static string ModuleTools(SiteClient host, string button, params string[] fields)
        {
            var url = SiteClient.SiteUrl + "Default.aspx?tabid=" + Scalar("SELECT TabID FROM Tabs WHERE TabName = 'Module Tools'");
            // The GET must come first, so that the postback submits that page's form.
            host.Get(url);
            var values = new Dictionary<string, string>();
            // Fields come as name, value pairs, e.g. ("txtModuleId", "7", "txtVersion", "2") sets
            // txtModuleId to 7 and txtVersion to 2; an odd count makes fields[i + 1] run past the
            // end.
            for (var i = 0; i < fields.Length; i += 2) values[fields[i]] = fields[i + 1];
            return WebUtility.HtmlDecode(host.PostBack(button, values));
        }

        /// <summary>
        /// Export turns the portal path /Portals/0/ into the {{PortalRoot}} token, and import turns
        /// it back. The target therefore ends up with the source's exact original markup.
        /// </summary>
        [Fact]
        public void ExportAndImport_CarryContentWithPortalLinksToAnotherModule()
        {
            var admin = SiteClient.SignedIn("admin", "admin123!");
            var source = NewModule(admin, "<p><img src='/Portals/0/logo.png'>exported</p>");
            var target = NewModule(admin, "<p>before</p>");
            var host = SiteClient.SignedIn("host", "host123!");

            var exported = ModuleTools(host, "cmdExport", "txtModuleId", source.ToString());
            // Singleline lets .*? cross line breaks, and the lazy match takes only the first
            // htmltext element.
            var xml = Regex.Match(exported, "<htmltext>.*?</htmltext>", RegexOptions.Singleline).Value;
            Assert.Contains("{{PortalRoot}}logo.png", xml);

            // The exported XML goes straight into the import form, together with a version string.
            Assert.Contains("Done.", ModuleTools(host, "cmdImport", "txtModuleId", target.ToString(), "txtContent", xml, "txtVersion", "09.01.00"));
            Assert.Equal("<p><img src='/Portals/0/logo.png'>exported</p>", LatestContent(target));
        }

        /// <summary>
        /// The index text is the module title followed by the stored content with its token left
        /// unreplaced. A begin date of tomorrow (UTC) finds no document.
        /// </summary>
        [Fact]
        public void SearchDocuments_ListThePublishedContentChangedSinceADate()
        {
            var host = SiteClient.SignedIn("host", "host123!");
            var html = ModuleTools(host, "cmdIndex", "txtModuleId", HomeModuleId.ToString(), "txtBeginDate", "2000-01-01");
            Assert.Contains("1 document(s).", html);
            Assert.Contains("Welcome: Welcome This page is [Portal:PortalName].", html);
            Assert.Contains("0 document(s).", ModuleTools(host, "cmdIndex", "txtModuleId", HomeModuleId.ToString(), "txtBeginDate", DateTime.UtcNow.AddDays(1).ToString("yyyy-MM-dd")));
        }

        /// <summary>
        /// Attaches a uniquely named old-style workflow (states Draft and Approved) to a new module
        /// through its WorkflowID setting, then runs the upgrade hook for three versions.
        /// Afterwards portal 0 must have three keyed content workflows, and the home tab must sit
        /// in the Approved state of the content workflow with the same name.
        /// </summary>
        [Fact]
        public void UpgradeHooks_CreateTheDefaultWorkflows_AndMoveHtmlWorkflowsToPages()
        {
            var host = SiteClient.SignedIn("host", "host123!");
            // The random suffix keeps the name unique, so the later lookup by name finds this
            // run's workflow and no other.
            var name = "Review " + Guid.NewGuid().ToString("N").Substring(0, 6);
            // Insert and LAST_INSERT_ID go in one call, so the new row's ID comes back from the
            // same connection.
            var workflowId = Convert.ToInt32(Scalar("INSERT INTO Workflow (PortalID, WorkflowName, Description, IsDeleted) VALUES (0, @p0, '', 0); SELECT LAST_INSERT_ID()", name));
            Scalar("INSERT INTO WorkflowStates (WorkflowID, StateName, `Order`) VALUES (@p0, 'Draft', 1), (@p0, 'Approved', 2)", workflowId);
            var moduleId = NewModule(SiteClient.SignedIn("admin", "admin123!"), "<p>under a workflow</p>");
            Scalar("INSERT INTO ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, 'WorkflowID', @p1)", moduleId, workflowId.ToString());
            // The hooks run in ascending version order, one postback each, and each must answer
            // Done.
            foreach (var version in new[] { "05.01.02", "08.00.00", "09.01.00" })
            {
                Assert.Contains("Done.", ModuleTools(host, "cmdUpgrade", "txtModuleId", HomeModuleId.ToString(), "txtVersion", version));
            }
            Assert.Equal(3L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM ContentWorkflows WHERE PortalID = 0 AND WorkflowKey <> ''")));
            var approvedState = Convert.ToInt32(Scalar("SELECT s.StateID FROM ContentWorkflowStates s JOIN ContentWorkflows w ON w.WorkflowID = s.WorkflowID WHERE w.WorkflowName = @p0 AND s.StateName = 'Approved'", name));
            Assert.Equal(approvedState, Convert.ToInt32(Scalar("SELECT StateID FROM Tabs WHERE TabID = @p0", HomeTabId)));
        }

        /// <summary>
        /// Walks a module through tab versioning with at most 3 versions kept, following its
        /// versions and what visitors and the admin see. The first Save makes unpublished version
        /// 2. A Save while that draft exists answers false but rewrites the draft in place: two
        /// rows remain, and the admin sees the draft text. Visitors keep seeing version 1 until
        /// version 2 is published. Save three makes version 3, and rolling back to 2 makes version
        /// 4. Deleting version 4 leaves 3 as the highest.
        /// </summary>
        [Fact]
        public void ChangeControl_KeepsVersions_VisitorsSeeThePublishedOne_AndVersionHooksWork()
        {
            var admin = SiteClient.SignedIn("admin", "admin123!");
            var host = SiteClient.SignedIn("host", "host123!");
            var tag = Guid.NewGuid().ToString("N").Substring(0, 8);
            var moduleId = NewModule(admin, "<p>" + tag + "-one</p>");
            var headers = ModuleHeaders(admin, HomeTabId, moduleId);
            // REPLACE INTO inserts the two portal settings or overwrites them if present; finally
            // deletes both again.
            Scalar("REPLACE INTO PortalSettings (PortalID, SettingName, SettingValue) VALUES (0, 'TabVersioningEnabled', 'True'), (0, 'TabVersionsMaxNumber', '3')");
            try
            {
                Assert.Contains("\"success\":true", admin.PostJson(Api + "Save", "{\"HtmlText\":\"<p>" + tag + "-two</p>\"}", headers));
                Assert.Equal(0, Convert.ToInt32(Scalar("SELECT IsPublished FROM HtmlText WHERE ModuleID = @p0 AND Version = 2", moduleId)));
                Assert.Contains("\"success\":false", admin.PostJson(Api + "Save", "{\"HtmlText\":\"<p>" + tag + "-draft</p>\"}", headers));
                Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM HtmlText WHERE ModuleID = @p0", moduleId)));
                // Exactly one TabVersionDetails row links module version 2 to a tab version.
                Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM TabVersionDetails WHERE ModuleID = @p0 AND ModuleVersion = 2", moduleId)));

                var visitorPage = new SiteClient().Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + HomeTabId);
                Assert.Contains(tag + "-one", visitorPage);
                Assert.DoesNotContain(tag + "-draft", visitorPage);
                Assert.Contains(tag + "-draft", admin.Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + HomeTabId));

                Assert.Contains("Done.", ModuleTools(host, "cmdPublish", "txtModuleId", moduleId.ToString(), "txtVersion", "2"));
                Assert.Contains(tag + "-draft", new SiteClient().Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + HomeTabId));

                Assert.Contains("\"success\":true", admin.PostJson(Api + "Save", "{\"HtmlText\":\"<p>" + tag + "-three</p>\"}", headers));
                // Versions are now 1, 2, 3 and the new 4; with TabVersionsMaxNumber 3 the lowest
                // left must be 2, as the MIN check below shows.
                Assert.Contains("New version 4.", ModuleTools(host, "cmdRollBack", "txtModuleId", moduleId.ToString(), "txtVersion", "2"));
                // The regex pulls the tagged word out of the content, e.g. ab12cd34-draft, so only
                // the rolled-back text is compared.
                Assert.Equal(tag + "-draft", Regex.Match(LatestContent(moduleId), tag + "-\\w+").Value);
                Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT MIN(Version) FROM HtmlText WHERE ModuleID = @p0", moduleId)));

                Assert.Contains("Done.", ModuleTools(host, "cmdDeleteVersion", "txtModuleId", moduleId.ToString(), "txtVersion", "4"));
                Assert.Equal(3L, Convert.ToInt64(Scalar("SELECT MAX(Version) FROM HtmlText WHERE ModuleID = @p0", moduleId)));
            }
            finally
            {
                // Runs even when an assertion fails, so later tests find tab versioning off.
                Scalar("DELETE FROM PortalSettings WHERE PortalID = 0 AND SettingName IN ('TabVersioningEnabled', 'TabVersionsMaxNumber')");
            }
        }

        /// <summary>
        /// The host superuser sees the unlicensed notice on the home page, while the admin user's
        /// view of the same page has none.
        /// </summary>
        [Fact]
        public void SuperUserWithoutLicence_IsToldTheBlockCannotBeEdited()
        {
            Assert.Contains("cannot be edited: Professional Edition has no valid licence.", SiteClient.SignedIn("host", "host123!").Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + HomeTabId));
            Assert.DoesNotContain("cannot be edited", SiteClient.SignedIn("admin", "admin123!").Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + HomeTabId));
        }
    }
}
