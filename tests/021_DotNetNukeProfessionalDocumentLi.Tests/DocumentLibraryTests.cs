/*
 * End-to-end tests drive the document library page of a running site through SiteClient, as the
 * administrator, a regular user or an anonymous visitor, and check results in the returned HTML,
 * in the site database through SiteDatabase, and on disk under the portal's home folder. One
 * LibraryFolders fixture writes a T021 folder tree to disk, deletes the library's folder records
 * and visits the page once, so the library rebuilds its folders from the disk before the first
 * test. All tests share that tree and database, and several change rights, settings or files and
 * restore them in finally blocks, so parallel test runs are turned off for the whole assembly.
 * Grid, editor and uploader actions go through callbacks whose control ids are read from script
 * variables in the page. Settings, statistics, tracking and moderation screens are driven by
 * postbacks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DotNetNuke.Professional.DocumentLibrary.Tests
{
    /// <summary>Folders on disk that the library takes in from the portal's home folder on its next visit.</summary>
    public class LibraryFolders
    {
        /// <summary>
        /// Portal 0's home folder inside the built site; every disk path the tests check starts
        /// here.
        /// </summary>
        public static readonly string Home = Path.Combine(SiteClient.BuildFolder(), "site", "Portals", "0");

        /// <summary>
        /// xUnit builds this class fixture once, before the first test of DocumentLibraryTests, so
        /// later tests see whatever earlier ones left in the tree and the database.
        /// </summary>
        public LibraryFolders()
        {
            // Removes a T021 tree left by an earlier run, with everything in it, so the tree
            // starts from exactly the folders and files written below.
            if (Directory.Exists(Path.Combine(Home, "T021"))) Directory.Delete(Path.Combine(Home, "T021"), true);
            // T021Browse holds the two documents most tests use; T021Empty holds only a subfolder,
            // so its grid shows folders and no files; T021Queue is the folder the moderation tests
            // give rights of their own.
            Directory.CreateDirectory(Path.Combine(Home, "T021", "T021Browse"));
            Directory.CreateDirectory(Path.Combine(Home, "T021", "T021Empty", "T021Inner"));
            Directory.CreateDirectory(Path.Combine(Home, "T021", "T021Queue"));
            // The content of alpha.txt is distinct, so download checks can compare the response
            // body exactly, and alpha sorts before beta for the sort check.
            File.WriteAllText(Path.Combine(Home, "T021", "T021Browse", "alpha.txt"), "alpha content");
            File.WriteAllText(Path.Combine(Home, "T021", "T021Browse", "beta.txt"), "beta");
            // More documents than a page of ten, beside T021 (whose sync a test waits for).
            Directory.CreateDirectory(Path.Combine(Home, "T021Paged"));
            // Twelve files, page0.txt to page11.txt: two more than the default ten per page and
            // fewer than 25, so the page size test sees 10 rows and then 12.
            for (var i = 0; i < 12; i++) File.WriteAllText(Path.Combine(Home, "T021Paged", "page" + i + ".txt"), "page");
            // The library syncs the disk in when it finds no root folder of the portal.
            SiteDatabase.Execute("CALL dl_DeleteFolderAll(0)");
            // This admin visit, after the folder records are gone, is what starts the rebuild from
            // disk; without it the tests would begin with no folder rows at all.
            var admin = new SiteClient().AsBrowser();
            admin.Login("admin", "admin123!");
            admin.Get("Default.aspx?tabid=" + TabId);
        }

        /// <summary>
        /// Looks the tab up by its name on every read, so no id is kept across tests.
        /// </summary>
        public static int TabId
        {
            get { return Convert.ToInt32(SiteDatabase.Scalar("SELECT TabID FROM Tabs WHERE TabName = 'DocumentLibrary'")); }
        }

        /// <summary>
        /// Matches on FolderName alone, not path or portal, so each folder name the tests use must
        /// stay unique across the library for this to find the intended row.
        /// </summary>
        public static int FolderId(string name)
        {
            return Convert.ToInt32(SiteDatabase.Scalar("SELECT FolderId FROM dl_Folder WHERE FolderName = @p0", name));
        }

        /// <summary>
        /// When several documents share a name, the highest id wins, so the newest row is returned.
        /// </summary>
        public static int DocumentId(string name)
        {
            return Convert.ToInt32(SiteDatabase.Scalar("SELECT DocumentId FROM dl_Document WHERE DocumentName = @p0 ORDER BY DocumentId DESC LIMIT 1", name));
        }
    }

    /// <summary>
    /// xUnit creates a new instance per test but shares one LibraryFolders, so state flows from
    /// test to test; most tests rely on alpha.txt and beta.txt staying in T021Browse with their
    /// original content.
    /// </summary>
    public class DocumentLibraryTests : IClassFixture<LibraryFolders>
    {
        /// <summary>
        /// A null user opens the page anonymously; otherwise the client logs in first. The returned
        /// client holds the rendered main page, from which ClientId reads control ids.
        /// </summary>
        private static SiteClient Open(string user, string password)
        {
            var client = new SiteClient().AsBrowser();
            if (user != null) client.Login(user, password);
            client.Get("Default.aspx?tabid=" + LibraryFolders.TabId);
            return client;
        }

        /// <summary>
        /// Reads a control's client id from a script line of the form var name = 'value'; if the
        /// page has no such variable the match fails and an empty string comes back.
        /// </summary>
        private static string ClientId(SiteClient client, string variable)
        {
            return Regex.Match(client.Html, "var " + variable + " = '([^']*)'").Groups[1].Value;
        }

        // The download link of a document as the grid shows it to the administrator.
        private static string DownloadUrl(string documentName)
        {
            // The link is always read as the administrator, even when a visitor follows it
            // afterwards, so tests can check that holding the link does not get round view rights.
            var admin = Open("admin", "admin123!");
            // Only T021Browse is bound into the grid, so this helper finds documents of that
            // folder alone.
            admin.Callback(ClientId(admin, "g_sGridDocumentClientId"), "BindData", LibraryFolders.FolderId("T021Browse"), true);
            // Takes the href of the first anchor to FileDownloaderPage.aspx whose text starts with
            // the document name; Regex.Escape keeps the dot in a name like alpha.txt literal.
            var link = Regex.Match(admin.CallbackHtml, "<a[^>]*href=\"([^\"]*FileDownloaderPage.aspx[^\"]*)\"[^>]*>" + Regex.Escape(documentName));
            // The href comes HTML-encoded in the callback markup, so entities such as &amp; are
            // decoded; a doubled slash before DesktopModules is collapsed to one.
            return WebUtility.HtmlDecode(link.Groups[1].Value).Replace("//DesktopModules", "/DesktopModules");
        }

        [Fact]
        public void Browse_FolderTreeAndGrid_ListDocumentsOrSubfolders()
        {
            // Right after the fixture's rebuild, the administrator's folder tree links T021Browse.
            var admin = Open("admin", "admin123!");
            Assert.Contains(">T021Browse</a>", admin.Html);
            var grid = ClientId(admin, "g_sGridDocumentClientId");
            // Counts the folder's view records before binding, so the check after the bind can
            // require exactly one more row.
            var views = Convert.ToInt32(SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_FolderStats WHERE FolderId = @p0", LibraryFolders.FolderId("T021Browse")));

            // The trailing true goes with a folder id; the category test passes a category id with
            // false instead.
            admin.Callback(grid, "BindData", LibraryFolders.FolderId("T021Browse"), true);
            Assert.Contains("alpha.txt", admin.CallbackHtml);
            Assert.Contains("beta.txt", admin.CallbackHtml);
            Assert.Contains("FileDownloaderPage.aspx", admin.CallbackHtml);
            // Binding the folder into the grid is recorded as one visit in dl_FolderStats.
            Assert.Equal(views + 1, Convert.ToInt32(SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_FolderStats WHERE FolderId = @p0", LibraryFolders.FolderId("T021Browse"))));
            // Default order puts alpha.txt before beta.txt in the markup.
            Assert.True(admin.CallbackHtml.IndexOf("alpha.txt") < admin.CallbackHtml.IndexOf("beta.txt"));
            // dgDocument$ctl01$ctl00 is the first control in the grid's first row; posting it
            // reverses the order to beta.txt before alpha.txt.
            admin.CallbackEvent("dgDocument$ctl01$ctl00");
            Assert.True(admin.CallbackHtml.IndexOf("beta.txt") < admin.CallbackHtml.IndexOf("alpha.txt"));

            // T021Empty has no files, only T021Inner, which the grid shows as a folder link.
            admin.Callback(grid, "BindData", LibraryFolders.FolderId("T021Empty"), true);
            Assert.Contains(">T021Inner</a>", admin.CallbackHtml);
        }

        [Fact]
        public void Grid_PageSizeChosen_StaysOnTheNextCallback()
        {
            // Removes any saved page size, including the 25 that the settings test stores, so the
            // grid falls back to ten rows per page.
            SiteDatabase.Execute("DELETE FROM TabModuleSettings WHERE SettingName = 'dl_ItemsPerPage'");
            var admin = Open("admin", "admin123!");
            // T021Paged holds the twelve files the fixture wrote.
            admin.Callback(ClientId(admin, "g_sGridDocumentClientId"), "BindData", LibraryFolders.FolderId("T021Paged"), true);
            // Each listed document carries class dlDocumentName once, so the count is the number
            // of rows on the page: ten of the twelve.
            Assert.Equal(10, Regex.Matches(admin.CallbackHtml, "class=\"dlDocumentName\"").Count);
            // Chooses 25 in cboPageSize; the next callback, the sort event below, must keep that
            // choice and so lists all twelve.
            admin.CallbackEvent("cboPageSize", new Dictionary<string, string> { { "cboPageSize", "25" } });
            admin.CallbackEvent("dgDocument$ctl01$ctl00");
            Assert.Equal(12, Regex.Matches(admin.CallbackHtml, "class=\"dlDocumentName\"").Count);
        }

        [Fact]
        public void MainView_OpensFolderOrCategoryThatTheUrlNames_WithinRightsAndKey()
        {
            // Back from the statistics screen, which passes the folder on.
            var admin = Screen("statsdoc&fid=" + LibraryFolders.FolderId("T021Browse"));
            // The cmdBack link of the statistics screen, opened with fid, leads back to the main
            // view with T021Browse open, which is why alpha.txt is in the page.
            admin.Get(WebUtility.HtmlDecode(Regex.Match(admin.Html, "<a[^>]*id=\"[^\"]*cmdBack\"[^>]*href=\"([^\"]*)\"").Groups[1].Value));
            Assert.Contains("alpha.txt", admin.Html);
            // The same fid opened anonymously must not show the folder's documents: naming a
            // folder in the URL does not override view rights.
            Assert.DoesNotContain("alpha.txt", Open(null, null).Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&fid=" + LibraryFolders.FolderId("T021Browse")));

            // A category shown by direct URL only opens with its key.
            SiteDatabase.Execute("DELETE FROM dl_Category WHERE CategoryName = 'T021Direct'");
            // The row deleted just above is recreated, so reruns start from one T021Direct
            // category; with CategoryDirectViewOnly 1 and key K021, the asserts below expect it to
            // open only with ck=K021.
            SiteDatabase.Execute("INSERT INTO dl_Category (CategoryName, CategoryDirectViewOnly, CategoryDirectKey, PortalId) VALUES ('T021Direct', 1, 'K021', 0)");
            var category = Convert.ToInt32(SiteDatabase.Scalar("SELECT CategoryId FROM dl_Category WHERE CategoryName = 'T021Direct'"));
            // Links beta.txt to the new category, giving a document whose visibility depends on
            // the key.
            SiteDatabase.Execute("INSERT INTO dl_DocumentCategoryAssoc (DocumentId, CategoryId) VALUES (@p0, @p1)", LibraryFolders.DocumentId("beta.txt"), category);
            Assert.Contains("beta.txt", admin.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&cid=" + category + "&ck=K021"));
            // A wrong key shows nothing, even to the administrator.
            Assert.DoesNotContain("beta.txt", admin.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&cid=" + category + "&ck=other"));
        }

        [Fact]
        public void MainView_WithNothingSaved_TakesTheSettingsPageDefaults()
        {
            // Saved values are removed at both module and tab-module level, so the view must fall
            // back to the defaults the settings page uses; the asserts expect versioning on and
            // the upload date hidden.
            SiteDatabase.Execute("DELETE FROM ModuleSettings WHERE SettingName IN ('dl_VersioningEnabled', 'dl_DisplayDocumentUploaded')");
            SiteDatabase.Execute("DELETE FROM TabModuleSettings WHERE SettingName IN ('dl_VersioningEnabled', 'dl_DisplayDocumentUploaded')");
            var admin = Open("admin", "admin123!");
            // src is the uploader's iframe URL for T021Browse, reused for both uploads.
            var src = UploaderUrl(admin);
            Upload(admin, src, "omega.txt", "omega one");
            // The second upload overwrites omega.txt; with versioning on by default the first
            // content is kept as a version, which is what puts cmdVersions into the grid.
            Upload(admin, src, "omega.txt", "omega two", true);
            // A fresh main page supplies the grid id, and the grid is bound again after the
            // uploads.
            admin = Open("admin", "admin123!");
            admin.Callback(ClientId(admin, "g_sGridDocumentClientId"), "BindData", LibraryFolders.FolderId("T021Browse"), true);
            Assert.Contains("cmdVersions", admin.CallbackHtml);
            Assert.DoesNotContain(">Uploaded<", admin.CallbackHtml);
        }

        [Fact]
        public void Visitor_WithoutViewRight_SeesNoFolderAndCannotDownload()
        {
            // Anonymous client; at this point T021Browse still inherits rights that give visitors
            // no view right.
            var visitor = Open(null, null);
            Assert.DoesNotContain(">T021Browse</a>", visitor.Html);
            // The link was read by the administrator, so this checks that the downloader page
            // enforces view rights itself, and not only the hidden tree entry.
            visitor.Get(DownloadUrl("alpha.txt"));
            Assert.DoesNotContain("alpha content", visitor.Html);
            Assert.Contains("Access Denied", visitor.Html);

            // The folder gets rights of its own: view for all users.
            SiteDatabase.Execute("UPDATE dl_Folder SET FolderInheritSecurity = 0 WHERE FolderId = @p0", LibraryFolders.FolderId("T021Browse"));
            // With FolderInheritSecurity off just above, the folder uses the role list passed here
            // as one string, handed to dl_UpdateFolderDORVATORRoleAssoc unchanged.
            SiteDatabase.Execute("CALL dl_UpdateFolderDORVATORRoleAssoc(@p0, @p1)", LibraryFolders.FolderId("T021Browse"), "'All Users',1,0,0,0,0,0,0,0,0,0");
            // The finally block clears the role list and turns inheritance on again, so later
            // tests find the folder as the fixture left it even when an assert fails.
            try
            {
                visitor = Open(null, null);
                Assert.Contains(">T021Browse</a>", visitor.Html);
                // T021Empty still inherits, so the new rights reach only T021Browse.
                Assert.DoesNotContain(">T021Empty</a>", visitor.Html);
                visitor.Get(DownloadUrl("alpha.txt"));
                // Equal, not Contains: the response body is exactly the file's bytes.
                Assert.Equal("alpha content", visitor.Html);
            }
            finally
            {
                SiteDatabase.Execute("CALL dl_UpdateFolderDORVATORRoleAssoc(@p0, '')", LibraryFolders.FolderId("T021Browse"));
                SiteDatabase.Execute("UPDATE dl_Folder SET FolderInheritSecurity = 1 WHERE FolderId = @p0", LibraryFolders.FolderId("T021Browse"));
            }
        }

        [Fact]
        public void Track_FolderAndDocument_StoredAndUndone()
        {
            var admin = Open("admin", "admin123!");
            var folder = LibraryFolders.FolderId("T021Browse");
            admin.Callback(ClientId(admin, "g_sGridDocumentClientId"), "BindData", folder, true);
            // The id is kept as the database returns it and passed straight back as a query
            // parameter.
            var userId = SiteDatabase.Scalar("SELECT UserID FROM Users WHERE Username = 'admin'");

            // cmdTrack in the grid's first row tracks the open folder; cmdTrackDoc in the second
            // row tracks that row's document.
            admin.CallbackEvent("dgDocument$ctl01$cmdTrack");
            // COUNT(*) comes back boxed as a long, so the expected value is written 1L; an int 1
            // would not compare equal.
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_FolderTrack WHERE FolderId = @p0 AND DORVATORUserId = @p1", folder, userId));
            admin.CallbackEvent("dgDocument$ctl02$cmdTrackDoc");
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_DocumentTrack WHERE DORVATORUserId = @p0", userId));

            // Pressing the same two buttons again toggles tracking off and deletes the rows
            // instead of adding duplicates.
            admin.CallbackEvent("dgDocument$ctl01$cmdTrack");
            admin.CallbackEvent("dgDocument$ctl02$cmdTrackDoc");
            // Counts rows for the folder from any user, not only admin.
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_FolderTrack WHERE FolderId = @p0", folder));
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_DocumentTrack WHERE DORVATORUserId = @p0", userId));
        }

        [Fact]
        public void Download_Document_ComesBackWithNameAndContent()
        {
            var admin = Open("admin", "admin123!");
            admin.Get(DownloadUrl("alpha.txt"));
            Assert.Equal("alpha content", admin.Html);
            // Each download adds a row to dl_DocumentStats; other tests also download alpha.txt,
            // so only a count above zero is required.
            Assert.True(Convert.ToInt32(SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_DocumentStats WHERE DocumentId = @p0", LibraryFolders.DocumentId("alpha.txt"))) > 0);
        }

        [Fact]
        public void Upload_StoresAllowedFile_RefusesBlockedExtension()
        {
            var admin = Open("admin", "admin123!");
            var src = UploaderUrl(admin);

            // An upload that is stored answers with script that calls fileUploaderExecuted.
            Assert.Contains("fileUploaderExecuted(", Upload(admin, src, "gamma.txt", "gamma content"));
            // The file is written into the folder's directory on disk under its own name, and one
            // document row is created.
            Assert.Equal("gamma content", File.ReadAllText(Path.Combine(LibraryFolders.Home, "T021", "T021Browse", "gamma.txt")));
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = 'gamma.txt'"));

            // The response for tool.exe is not checked, only that neither a file nor a row exists
            // afterwards.
            Upload(admin, src, "tool.exe", "MZ");
            Assert.False(File.Exists(Path.Combine(LibraryFolders.Home, "T021", "T021Browse", "tool.exe")));
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = 'tool.exe'"));
        }

        [Fact]
        public void EditDocument_RenamesAndDescribes_ThenDeletes()
        {
            var admin = Open("admin", "admin123!");
            var src = UploaderUrl(admin);
            Upload(admin, src, "delta.txt", "delta");
            // A fresh main page after the upload supplies the editor's client id.
            admin = Open("admin", "admin123!");
            var editor = ClientId(admin, "g_sEditDocumentClientId");
            // BindData with the document id and mode E loads delta.txt into the editor; cmdUpdate
            // then posts the changed fields.
            admin.Callback(editor, "BindData", LibraryFolders.DocumentId("delta.txt"), "E");
            // A rename through the editor also renames the file on disk, as the second assert
            // checks.
            admin.CallbackEvent("ctlEditDocument$cmdUpdate", new Dictionary<string, string> { { "ctlEditDocument$txtDocumentName", "epsilon.txt" }, { "ctlEditDocument$txtDocumentDescription", "Renamed" } });
            Assert.Equal("Renamed", SiteDatabase.Scalar("SELECT DocumentDescription FROM dl_Document WHERE DocumentName = 'epsilon.txt'"));
            Assert.True(File.Exists(Path.Combine(LibraryFolders.Home, "T021", "T021Browse", "epsilon.txt")));

            admin.Callback(editor, "BindData", LibraryFolders.DocumentId("epsilon.txt"), "E");
            // Rebound to the renamed document, cmdDelete removes both its row and its file.
            admin.CallbackEvent("ctlEditDocument$cmdDelete");
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = 'epsilon.txt'"));
            Assert.False(File.Exists(Path.Combine(LibraryFolders.Home, "T021", "T021Browse", "epsilon.txt")));
        }

        [Fact]
        public void EditDocument_ModeratedEntryAfterDocumentOfModeratedFolder_UpdatesThatEntry()
        {
            var folder = LibraryFolders.FolderId("T021Queue");
            // Gives T021Queue the same own role list as the moderation test below, so this test
            // does not depend on running after it.
            SiteDatabase.Execute("UPDATE dl_Folder SET FolderInheritSecurity = 0 WHERE FolderId = @p0", folder);
            SiteDatabase.Execute("CALL dl_UpdateFolderDORVATORRoleAssoc(@p0, @p1)", folder, "'Registered Users',1,0,0,0,0,0,0,1,0,0|'Administrators',1,1,1,1,1,1,1,1,1,1");
            var userId = SiteDatabase.Scalar("SELECT UserID FROM Users WHERE Username = 'admin'");
            // Ticks make the name unique per run, so the final count sees only this run's queue
            // entry.
            var name = "entry" + DateTime.Now.Ticks + ".txt";
            // A live document named "kept" plus the name, in the same folder, inserted through the
            // procedure without any upload.
            var document = SiteDatabase.Scalar("CALL dl_InsertDocument(@p0, @p1, @p1, '', 3, '', @p2, 'admin', 'Administrator', NULL)", folder, "kept" + name, userId);
            // A queue entry with description first, which the update must replace.
            var entry = SiteDatabase.Scalar("CALL dl_InsertDocumentModerate(NULL, @p0, @p1, @p1, 'first', 3, '', @p2, 'admin', 'Administrator', 1, NULL)", folder, name, userId);

            var admin = Open("admin", "admin123!");
            var editor = ClientId(admin, "g_sEditDocumentClientId");
            // The editor is bound first to the live document in mode E and then to the queue entry
            // in mode EUM; the update must go to the entry bound last, not to the document bound
            // before it.
            admin.Callback(editor, "BindData", document, "E");
            admin.Callback(editor, "BindData", entry, "EUM");
            admin.CallbackEvent("ctlEditDocument$cmdUpdate", new Dictionary<string, string> { { "ctlEditDocument$txtDocumentDescription", "second" } });
            Assert.Equal("second", SiteDatabase.Scalar("SELECT DocumentDescription FROM dl_DocumentModerate WHERE DocumentModerateId = @p0", entry));
            // Exactly one queue row carries the name: the entry was changed in place and no second
            // one was added.
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_DocumentModerate WHERE DocumentName = @p0", name));
        }

        [Fact]
        public void Versions_UploadOverKeepsOldOne_RestoreSwapsThem_DestroyRemovesOne()
        {
            var moduleId = SiteDatabase.Scalar("SELECT ModuleID FROM TabModules WHERE TabID = @p0", LibraryFolders.TabId);
            // Turns versioning on for the module; ON DUPLICATE KEY UPDATE lets the statement run
            // whether or not the setting already exists.
            SiteDatabase.Execute("INSERT INTO ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, 'dl_VersioningEnabled', 'true') ON DUPLICATE KEY UPDATE SettingValue = 'true'", moduleId);
            var admin = Open("admin", "admin123!");
            var src = UploaderUrl(admin);
            Upload(admin, src, "zeta.txt", "zeta one");
            // Overwriting zeta.txt keeps a single document row and moves the first content into
            // dl_DocumentVersion, while the file on disk now holds the new content.
            Upload(admin, src, "zeta.txt", "zeta two", true);
            var documentId = LibraryFolders.DocumentId("zeta.txt");
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = 'zeta.txt'"));
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_DocumentVersion WHERE DocumentId = @p0", documentId));
            Assert.Equal("zeta two", File.ReadAllText(Path.Combine(LibraryFolders.Home, "T021", "T021Browse", "zeta.txt")));
            admin = Open("admin", "admin123!");
            // The version editor is bound with the document id alone.
            admin.Callback(ClientId(admin, "g_sEditDocumentVersionClientId"), "BindData", documentId);
            // The version's download link ends in iv=1 and serves the stored old content.
            var version = WebUtility.HtmlDecode(Regex.Match(admin.CallbackHtml, "href=\"([^\"]*FileDownloaderPage.aspx[^\"]*iv=1)\"").Groups[1].Value).Replace("//DesktopModules", "/DesktopModules");
            admin.Get(version);
            Assert.Equal("zeta one", admin.Html);
            // An anonymous visitor following the same link gets no content, so versions are bound
            // by the same view rights.
            var visitor = Open(null, null);
            visitor.Get(version);
            Assert.DoesNotContain("zeta one", visitor.Html);

            admin = Open("admin", "admin123!");
            admin.Callback(ClientId(admin, "g_sEditDocumentVersionClientId"), "BindData", documentId);
            Assert.Contains("cmdRestore", admin.CallbackHtml);
            // Restore in the second row swaps the two: the old content returns to the file, and
            // the content it replaced becomes a second version, giving two.
            admin.CallbackEvent("dgDocument$ctl02$cmdRestore");
            Assert.Equal("zeta one", File.ReadAllText(Path.Combine(LibraryFolders.Home, "T021", "T021Browse", "zeta.txt")));
            Assert.Equal(2L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_DocumentVersion WHERE DocumentId = @p0", documentId));

            admin = Open("admin", "admin123!");
            admin.Callback(ClientId(admin, "g_sEditDocumentVersionClientId"), "BindData", documentId);
            // Destroy deletes one version row, leaving one.
            admin.CallbackEvent("dgDocument$ctl02$cmdDestroy");
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_DocumentVersion WHERE DocumentId = @p0", documentId));
        }

        [Fact]
        public void Category_AddedOnce_DuplicateRefused_ListsItsDocuments()
        {
            var admin = Open("admin", "admin123!");
            var editor = ClientId(admin, "g_sEditCategoryClientId");
            // Ids -1 and -1 with mode A open an empty category editor; cmdUpdate then inserts the
            // posted name.
            admin.Callback(editor, "BindData", -1, -1, "A");
            admin.CallbackEvent("ctlEditCategory$cmdUpdate", new Dictionary<string, string> { { "ctlEditCategory$txtCategoryName", "T021Reports" } });
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Category WHERE CategoryName = 'T021Reports'"));

            admin = Open("admin", "admin123!");
            admin.Callback(editor, "BindData", -1, -1, "A");
            // Adding the same name again is refused: the row count stays at one and the callback's
            // script list carries showErrorStatus.
            admin.CallbackEvent("ctlEditCategory$cmdUpdate", new Dictionary<string, string> { { "ctlEditCategory$txtCategoryName", "T021Reports" } });
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Category WHERE CategoryName = 'T021Reports'"));
            // CallbackResult["script"] is an ArrayList of script strings; joining them lets one
            // Contains check all of them.
            Assert.Contains("showErrorStatus", string.Join(";", ((System.Collections.ArrayList)admin.CallbackResult["script"]).ToArray()));

            // A document put into the category is listed from the category tree.
            admin = Open("admin", "admin123!");
            admin.Callback(ClientId(admin, "g_sEditDocumentClientId"), "BindData", LibraryFolders.DocumentId("alpha.txt"), "E");
            // Finds the checkbox whose label is T021Reports in the document's category list; the
            // label text may carry leading "... " groups before the name.
            var box = Regex.Match(admin.CallbackHtml, "name=\"([^\"]*clbDocumentCategories\\$\\d+)\"[^>]*/><label[^>]*>(?:\\.\\.\\. )*T021Reports<").Groups[1].Value;
            // Posting that box as on assigns alpha.txt to the category.
            admin.CallbackEvent("ctlEditDocument$cmdUpdate", new Dictionary<string, string> { { box, "on" } });
            var category = Convert.ToInt32(SiteDatabase.Scalar("SELECT CategoryId FROM dl_Category WHERE CategoryName = 'T021Reports'"));
            admin = Open("admin", "admin123!");
            // With false, the id is a category id, and the grid lists that category's documents;
            // beta.txt is not in it and must be absent.
            admin.Callback(ClientId(admin, "g_sGridDocumentClientId"), "BindData", category, false);
            Assert.Contains("alpha.txt", admin.CallbackHtml);
            Assert.DoesNotContain("beta.txt", admin.CallbackHtml);
        }

        [Fact]
        public void Moderation_UploadGoesToQueue_AcceptMakesDocumentAndMailsAuthor()
        {
            var folder = LibraryFolders.FolderId("T021Queue");
            SiteDatabase.Execute("UPDATE dl_Folder SET FolderInheritSecurity = 0 WHERE FolderId = @p0", folder);
            // The folder gets its own role list, under which, as the asserts below show, user1's
            // upload goes to the queue and not into the folder.
            SiteDatabase.Execute("CALL dl_UpdateFolderDORVATORRoleAssoc(@p0, @p1)", folder, "'Registered Users',1,0,0,0,0,0,0,1,0,0|'Administrators',1,1,1,1,1,1,1,1,1,1");
            var user = Open("user1", "user123!");
            // The uploader URL is read by the administrator and then rewritten: un= and uid= in
            // its query name the uploading user, so both are swapped to user1.
            var src = UploaderUrl(Open("admin", "admin123!"), folder).Replace("un=admin", "un=user1");
            src = Regex.Replace(src, "uid=\\d+", "uid=" + SiteDatabase.Scalar("SELECT UserID FROM Users WHERE Username = 'user1'"));
            var name = "report" + DateTime.Now.Ticks + ".txt";
            Upload(user, src, name, "for review");
            // Status 1 in dl_DocumentModerate and no dl_Document row: the file waits for review.
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_DocumentModerate WHERE DocumentName = @p0 AND DocumentModerateStatus = 1", name));
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = @p0", name));

            // The author, a regular user, reviews the own submission: it may be updated, not accepted.
            user.Get(SiteClient.SiteUrl + "Default.aspx?tabid=" + LibraryFolders.TabId + "&ctl=moderate&mid=" + ModuleId);
            // cmdReview is an image button, so pressing it means posting its name with .x and .y
            // coordinates.
            var own = Regex.Match(user.Html, "name=\"([^\"]*cmdReview)\"").Groups[1].Value;
            user.PostBack(null, new Dictionary<string, string> { { own + ".x", "1" }, { own + ".y", "1" } });
            // The author sees the update command but not accept; both names sit HTML-encoded
            // inside postback script, hence &quot;.
            Assert.Contains("$cmdModerateUpdate&quot;", user.Html);
            Assert.DoesNotContain("$cmdModerateAccept&quot;", user.Html);
            var author = Open("user1", "user123!");
            author.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&ctl=moderate&mid=" + ModuleId);
            // A fresh author client reads the queued file's link, which ends in im=1, from the
            // moderation screen.
            var queued = WebUtility.HtmlDecode(Regex.Match(author.Html, "href=\"([^\"]*FileDownloaderPage.aspx[^\"]*im=1)\"").Groups[1].Value).Replace("//DesktopModules", "/DesktopModules");
            author.Get(queued);
            Assert.Equal("for review", author.Html);
            // An anonymous client gets nothing from that link.
            var stranger = Open(null, null);
            stranger.Get(queued);
            Assert.DoesNotContain("for review", stranger.Html);

            // The mail folder may not exist yet, which counts as zero; the loop below waits for
            // the count to change.
            var mails = Directory.Exists(Path.Combine(SiteClient.BuildFolder(), "mail")) ? Directory.GetFiles(Path.Combine(SiteClient.BuildFolder(), "mail")).Length : 0;
            var admin = Open("admin", "admin123!");
            admin.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&ctl=moderate&mid=" + SiteDatabase.Scalar("SELECT ModuleID FROM TabModules WHERE TabID = @p0", LibraryFolders.TabId));
            Assert.Contains(name, admin.Html);
            var review = Regex.Match(admin.Html, "name=\"([^\"]*cmdReview)\"").Groups[1].Value;
            // The administrator opens the entry with cmdReview and then posts accept by the event
            // target read from the encoded script.
            admin.PostBack(null, new Dictionary<string, string> { { review + ".x", "1" }, { review + ".y", "1" } });
            admin.PostBack(Regex.Match(admin.Html, "([^;&\"]*\\$cmdModerateAccept)&quot;").Groups[1].Value, null);
            // Accepting removes the queue row, creates the document in T021Queue and writes the
            // file into that folder on disk.
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_DocumentModerate WHERE DocumentName = @p0", name));
            Assert.Equal(folder, Convert.ToInt32(SiteDatabase.Scalar("SELECT FolderId FROM dl_Document WHERE DocumentName = @p0", name)));
            Assert.Equal("for review", File.ReadAllText(Path.Combine(LibraryFolders.Home, "T021", "T021Queue", name)));
            // Polls up to 50 times at 100 ms, five seconds in all, because the mail may appear
            // after the response; it stops as soon as the count changes.
            for (var i = 0; i < 50 && Directory.GetFiles(Path.Combine(SiteClient.BuildFolder(), "mail")).Length == mails; i++) System.Threading.Thread.Sleep(100);
            // Among all mail files one must go to user1 with a base64 body; the text after the
            // first blank line is decoded as UTF-8 and must end with "was accepted: " and then the
            // file name.
            Assert.Contains(Directory.GetFiles(Path.Combine(SiteClient.BuildFolder(), "mail")).Select(File.ReadAllText), m => m.Contains("To: user1@localhost") && m.Contains("Content-Transfer-Encoding: base64") &&
                Regex.IsMatch(Encoding.UTF8.GetString(Convert.FromBase64String(m.Substring(m.IndexOf("\r\n\r\n", StringComparison.Ordinal)).Trim())), "was accepted: .*" + Regex.Escape(name) + "$"));
        }

        /// <summary>
        /// The library's ModuleID on its tab, as a string for URLs and form fields, read afresh on
        /// every use.
        /// </summary>
        private static string ModuleId
        {
            get { return Convert.ToString(SiteDatabase.Scalar("SELECT ModuleID FROM TabModules WHERE TabID = @p0", LibraryFolders.TabId)); }
        }

        /// <summary>
        /// Opens one of the module's own screens as the administrator: ctl selects the screen by
        /// control key, and mid names the module.
        /// </summary>
        private static SiteClient Screen(string controlKey)
        {
            var admin = Open("admin", "admin123!");
            admin.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&ctl=" + controlKey + "&mid=" + ModuleId);
            return admin;
        }

        /// <summary>
        /// Finds a postback event target: the id preceded by $ and its naming container, then an
        /// encoded double or single quote, as it appears in script inside an attribute; empty when
        /// absent.
        /// </summary>
        private static string Target(SiteClient client, string id)
        {
            return Regex.Match(client.Html, "([^;&\"]*\\$" + Regex.Escape(id) + ")(?:&quot;|&#39;)").Groups[1].Value;
        }

        [Fact]
        public void Statistics_ListDownloads_RefuseUnknownUser()
        {
            var admin = Open("admin", "admin123!");
            // Downloading beta.txt first guarantees it a row in the download statistics.
            admin.Get(DownloadUrl("beta.txt"));
            admin = Screen("statsdoc");
            Assert.Contains(">View statistics</a>", admin.Html);
            // With no user filter the list shows the download together with its folder.
            admin.PostBack(Target(admin, "cmdViewStatistics"), null);
            Assert.Contains("beta.txt", admin.Html);
            Assert.Contains("T021Browse", admin.Html);

            // A user name that does not exist gets a message, not an empty list.
            admin.PostBack(Target(admin, "cmdViewStatistics"), new Dictionary<string, string> { { "txtUser", "nosuchuser" } });
            Assert.Contains("Unknown user name", admin.Html);

            // The statsfol screen lists T021Browse as well.
            admin = Screen("statsfol");
            admin.PostBack(Target(admin, "cmdViewStatistics"), null);
            Assert.Contains("T021Browse", admin.Html);
        }

        [Fact]
        public void TrackedDocuments_ListedAndUntracked()
        {
            var userId = SiteDatabase.Scalar("SELECT UserID FROM Users WHERE Username = 'admin'");
            // Tracks beta.txt through the procedure directly, so the screen has a known entry.
            SiteDatabase.Execute("CALL dl_InsertDocumentTrack(@p0, @p1)", LibraryFolders.DocumentId("beta.txt"), userId);
            var admin = Screen("track");
            admin.PostBack(Target(admin, "cmdViewTrack"), null);
            Assert.Contains("beta.txt", admin.Html);
            // On the track screen cmdTrack is an image button that untracks, pressed with .x and
            // .y.
            var untrack = Regex.Match(admin.Html, "name=\"([^\"]*cmdTrack)\"").Groups[1].Value;
            admin.PostBack(null, new Dictionary<string, string> { { untrack + ".x", "1" }, { untrack + ".y", "1" } });
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_DocumentTrack WHERE DocumentId = @p0", LibraryFolders.DocumentId("beta.txt")));
        }

        [Fact]
        public void Settings_UpdateStoresOnTabModuleAndModule_AndShowsThemAgain()
        {
            var admin = Open("admin", "admin123!");
            // ctl=Module with ModuleId opens the module's settings page.
            admin.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&ctl=Module&ModuleId=" + ModuleId);
            Assert.Contains(">Documents per page</label>", admin.Html);
            // One form writes both levels: dl_ItemsPerPage to TabModuleSettings and
            // dl_StatsLogDays to ModuleSettings.
            admin.PostBack("cmdUpdate", new Dictionary<string, string> { { "cboItemsPerPage", "25" }, { "txtStatsLogDays", "45" } });
            Assert.Equal("25", SiteDatabase.Scalar("SELECT SettingValue FROM TabModuleSettings WHERE SettingName = 'dl_ItemsPerPage'"));
            Assert.Equal("45", SiteDatabase.Scalar("SELECT SettingValue FROM ModuleSettings WHERE ModuleID = @p0 AND SettingName = 'dl_StatsLogDays'", ModuleId));
            admin.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&ctl=Module&ModuleId=" + ModuleId);
            // Reloading shows 25 selected, read back from storage.
            Assert.Matches("<option selected=\"selected\" value=\"25\">", admin.Html);
        }

        [Fact]
        public void RootFolderChange_RebuildsFolders_ThenSyncNowFollowsTheDisk()
        {
            var root = Path.Combine(LibraryFolders.Home, "T021");
            var admin = Open("admin", "admin123!");
            admin.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&ctl=Module&ModuleId=" + ModuleId);
            try
            {
                // The enable button is pressed first, then the root folder is chosen in
                // cboRootFolder, then the form is saved with the same value.
                var enable = admin.Name("cmdRootFolderEnable");
                admin.PostBack(null, new Dictionary<string, string> { { enable + ".x", "1" }, { enable + ".y", "1" } });
                admin.PostBack("cboRootFolder", new Dictionary<string, string> { { "cboRootFolder", root } });
                admin.PostBack("cmdUpdate", new Dictionary<string, string> { { "cboRootFolder", root } });
                // The background sync has reached T021Browse's files before the disk changes under it.
                for (var i = 0; i < 50 && Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = 'beta.txt'")) == 0; i++) System.Threading.Thread.Sleep(100);
                // With T021 as root, the rebuilt tree's top folder is T021 and T021Browse exists
                // once.
                Assert.Equal("T021", SiteDatabase.Scalar("SELECT FolderName FROM dl_Folder WHERE FolderParentId IS NULL"));
                Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Folder WHERE FolderName = 'T021Browse'"));

                // The disk changes after the first sync: a new folder holding eta.txt, and
                // beta.txt deleted.
                Directory.CreateDirectory(Path.Combine(root, "T021Synced"));
                File.WriteAllText(Path.Combine(root, "T021Synced", "eta.txt"), "eta");
                File.Delete(Path.Combine(root, "T021Browse", "beta.txt"));
                admin.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&ctl=Module&ModuleId=" + ModuleId);
                var sync = admin.Name("cmdRootFolderSync");
                // cmdRootFolderSync starts a sync; the loop waits up to five seconds for
                // beta.txt's row to go.
                admin.PostBack(null, new Dictionary<string, string> { { sync + ".x", "1" }, { sync + ".y", "1" } });
                for (var i = 0; i < 50 && Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = 'beta.txt'")) > 0; i++) System.Threading.Thread.Sleep(100);
                Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = 'eta.txt'"));
                Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = 'beta.txt'"));
                // The sync log SyncLog_p0.htm in the module's logs folder must mention the new
                // file.
                Assert.Contains("eta.txt", File.ReadAllText(Path.Combine(SiteClient.BuildFolder(), "site", "DesktopModules", "DrameTra", "DocumentLibrary", "logs", "SyncLog_p0.htm")));
            }
            finally
            {
                // Back to the portal's home folder as root, as on first use.
                File.WriteAllText(Path.Combine(root, "T021Browse", "beta.txt"), "beta");
                // With no root folder settings and no folder rows, the admin visit below rebuilds
                // the tree from the home folder, so later tests find T021Browse again, with new
                // ids; T021Synced and eta.txt stay on disk.
                SiteDatabase.Execute("DELETE FROM ModuleSettings WHERE SettingName IN ('dl_RootFolderPath', 'dl_RootFolderName')");
                SiteDatabase.Execute("CALL dl_DeleteFolderAll(0)");
                Open("admin", "admin123!");
            }
        }

        [Fact]
        public void SecureFiles_RenamesFilesBothWays_DownloadStillWorks()
        {
            var alpha = Path.Combine(LibraryFolders.Home, "T021", "T021Browse", "alpha.txt");
            var admin = Open("admin", "admin123!");
            admin.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&ctl=Module&ModuleId=" + ModuleId);
            // Checking chxSecureFiles renames stored files on disk with a .dl.resx suffix and
            // stores that name as DocumentNameInternal.
            admin.PostBack("cmdUpdate", new Dictionary<string, string> { { "chxSecureFiles", "on" } });
            Assert.True(File.Exists(alpha + ".dl.resx") && !File.Exists(alpha));
            Assert.Equal("alpha.txt.dl.resx", SiteDatabase.Scalar("SELECT DocumentNameInternal FROM dl_Document WHERE DocumentId = @p0", LibraryFolders.DocumentId("alpha.txt")));
            // Downloads still return the plain content from the renamed file.
            Assert.Equal("alpha content", admin.Get(DownloadUrl("alpha.txt")));

            // Off again: the settings form posted without the box.
            admin = Open("admin", "admin123!");
            admin.Get("Default.aspx?tabid=" + LibraryFolders.TabId + "&ctl=Module&ModuleId=" + ModuleId);
            // A null value posts the form without the box, which turns the setting off and renames
            // the file back.
            admin.PostBack("cmdUpdate", new Dictionary<string, string> { { "chxSecureFiles", null } });
            Assert.True(File.Exists(alpha) && !File.Exists(alpha + ".dl.resx"));
            Assert.Equal("alpha.txt", SiteDatabase.Scalar("SELECT DocumentNameInternal FROM dl_Document WHERE DocumentId = @p0", LibraryFolders.DocumentId("alpha.txt")));
            Assert.Equal("alpha content", admin.Get(DownloadUrl("alpha.txt")));
        }

        [Fact]
        public void Thumbnail_OfPicture_CachedOnDisk_TamperedTokenRefused()
        {
            // Turns dl_DisplayMedia on for the library's tab module; the grid then renders a
            // thumbnail image for the picture.
            SiteDatabase.Execute("INSERT INTO TabModuleSettings (TabModuleID, SettingName, SettingValue) SELECT TabModuleID, 'dl_DisplayMedia', 'true' FROM TabModules WHERE TabID = @p0 ON DUPLICATE KEY UPDATE SettingValue = 'true'", LibraryFolders.TabId);
            var admin = Open("admin", "admin123!");
            // A blank 200 by 100 PNG is written to the temp folder and uploaded as iota.png.
            using (var bitmap = new System.Drawing.Bitmap(200, 100))
            {
                var picture = Path.Combine(Path.GetTempPath(), "iota.png");
                bitmap.Save(picture, System.Drawing.Imaging.ImageFormat.Png);
                admin.Get(UploaderUrl(admin));
                admin.PostBackFile("cmdUpload", null, "fileUpload", "iota.png", File.ReadAllBytes(picture));
            }
            admin = Open("admin", "admin123!");
            admin.Callback(ClientId(admin, "g_sGridDocumentClientId"), "BindData", LibraryFolders.FolderId("T021Browse"), true);
            // Takes the first GetThumbnailPage.aspx image source from the grid.
            var thumbnail = WebUtility.HtmlDecode(Regex.Match(admin.CallbackHtml, "src=\"([^\"]*GetThumbnailPage.aspx[^\"]*)\"").Groups[1].Value);
            Assert.NotEqual("", thumbnail);
            // Asks for 60 by 40 instead of the size in the link; the regex only matches width
            // immediately followed by height.
            var url = Regex.Replace(thumbnail, "&width=[^&]*&height=[^&]*", "&width=60&height=40");
            using (var http = new HttpClient())
            {
                // A plain HttpClient, without the signed-in session, resolved against the site's
                // base URL.
                var answer = http.GetAsync(new Uri(new Uri(SiteClient.SiteUrl), url)).Result;
                // The PNG comes back as JPEG.
                Assert.Equal("image/jpeg", answer.Content.Headers.ContentType.MediaType);
                using (var image = System.Drawing.Image.FromStream(answer.Content.ReadAsStreamAsync().Result))
                {
                    // Width is exactly 60; height is not checked.
                    Assert.Equal(60, image.Width);
                }
                // The thumbnail is cached in _dlThumbnail under a name ending in _, the document
                // id and _60_40.jpg.
                Assert.NotEmpty(Directory.GetFiles(Path.Combine(LibraryFolders.Home, "_dlThumbnail"), "*_" + LibraryFolders.DocumentId("iota.png") + "_60_40.jpg"));
                // Replacing did with the document's plain id, the rest of the URL unchanged, must
                // not yield an image.
                var tampered = http.GetAsync(new Uri(new Uri(SiteClient.SiteUrl), Regex.Replace(url, "did=[^&]*", "did=" + LibraryFolders.DocumentId("iota.png")))).Result;
                // A missing content type counts as not JPEG.
                Assert.NotEqual("image/jpeg", tampered.Content.Headers.ContentType == null ? "" : tampered.Content.Headers.ContentType.MediaType);
            }
        }

        [Fact]
        public void UploadZip_UnpacksIntoFoldersAndDocuments()
        {
            var admin = Open("admin", "admin123!");
            // leaveOpen true keeps the MemoryStream open after the archive is disposed, and
            // disposing the archive is what finishes writing it.
            var zip = new MemoryStream();
            using (var archive = new System.IO.Compression.ZipArchive(zip, System.IO.Compression.ZipArchiveMode.Create, true))
            {
                // One entry inside a subfolder and one at the top level.
                using (var writer = new StreamWriter(archive.CreateEntry("T021Zipped/kappa.txt").Open())) writer.Write("kappa");
                using (var writer = new StreamWriter(archive.CreateEntry("lambda.txt").Open())) writer.Write("lambda");
            }
            admin.Get(UploaderUrl(admin));
            // With chxDocumentUnzip on, the response calls fileUploaderExecutedUnzip.
            Assert.Contains("fileUploaderExecutedUnzip(", admin.PostBackFile("cmdUpload", new Dictionary<string, string> { { "chxDocumentUnzip", "on" } }, "fileUpload", "pack.zip", zip.ToArray()));
            // The subfolder is created in lower case, t021zipped, under T021Browse, on disk and as
            // a child folder record.
            Assert.Equal("kappa", File.ReadAllText(Path.Combine(LibraryFolders.Home, "T021", "T021Browse", "t021zipped", "kappa.txt")));
            Assert.Equal(LibraryFolders.FolderId("T021Browse"), Convert.ToInt32(SiteDatabase.Scalar("SELECT FolderParentId FROM dl_Folder WHERE FolderName = 't021zipped'")));
            // Stored as the sync reads the folder from the disk, so a sync finds it again.
            Assert.Equal(new DirectoryInfo(Path.Combine(LibraryFolders.Home, "T021", "T021Browse", "t021zipped")).FullName, SiteDatabase.Scalar("SELECT FolderPath FROM dl_Folder WHERE FolderName = 't021zipped'"));
            // lambda.txt becomes a document, and the archive itself is not kept as one.
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = 'lambda.txt'"));
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document WHERE DocumentName = 'pack.zip'"));
        }

        [Fact]
        public void TrackMail_SentToFolderTrackerWhenDocumentChanges()
        {
            var admin = Open("admin", "admin123!");
            admin.Callback(ClientId(admin, "g_sGridDocumentClientId"), "BindData", LibraryFolders.FolderId("T021Browse"), true);
            // Tracks T021Browse for admin; the finally block deletes the folder's tracking rows so
            // later tests find it untracked.
            admin.CallbackEvent("dgDocument$ctl01$cmdTrack");
            var mailFolder = Path.Combine(SiteClient.BuildFolder(), "mail");
            var before = Directory.Exists(mailFolder) ? Directory.GetFiles(mailFolder).Length : 0;
            try
            {
                admin.Callback(ClientId(admin, "g_sEditDocumentClientId"), "BindData", LibraryFolders.DocumentId("alpha.txt"), "E");
                // Changing alpha.txt's description is the change that must mail the folder's
                // tracker.
                admin.CallbackEvent("ctlEditDocument$cmdUpdate", new Dictionary<string, string> { { "ctlEditDocument$txtDocumentDescription", "Tracked change" } });
                // Waits up to five seconds for a new mail file, also while the folder does not
                // exist yet.
                for (var i = 0; i < 50 && (!Directory.Exists(mailFolder) || Directory.GetFiles(mailFolder).Length == before); i++) System.Threading.Thread.Sleep(100);
                // A mail to admin with subject Document changed.
                Assert.Contains(Directory.GetFiles(mailFolder).Select(File.ReadAllText), m => m.Contains("To: admin@localhost") && m.Contains("Subject: Document changed"));
            }
            finally
            {
                SiteDatabase.Execute("DELETE FROM dl_FolderTrack WHERE FolderId = @p0", LibraryFolders.FolderId("T021Browse"));
            }
        }

        [Fact]
        public void UserPicker_FiltersByLetter_AndPicksIntoOpener()
        {
            // Opened from the statistics screen's link, then the letter U as the browser follows it.
            var admin = Screen("statsdoc");
            // popUp3('...') in the decoded statistics page holds the picker's URL.
            admin.Get(Regex.Match(WebUtility.HtmlDecode(admin.Html), "popUp3\\('([^']*)'").Groups[1].Value);
            // The link for letter U on the first page, cpi=0; the ampersand before cpi may or may
            // not still be encoded.
            var letter = WebUtility.HtmlDecode(Regex.Match(admin.Html, "<a href=\"([^\"]*ulf=U&(?:amp;)?cpi=0)\"").Groups[1].Value);
            // The link must be rooted at /DesktopModules/.
            Assert.StartsWith("/DesktopModules/", letter);
            admin.Get(letter);
            // Filtering by U lists user1 and not admin.
            Assert.Contains("user1@localhost", admin.Html);
            Assert.DoesNotContain("admin@localhost", admin.Html);
            var select = admin.Name("cmdSelect");
            admin.PostBack(null, new Dictionary<string, string> { { select + ".x", "1" }, { select + ".y", "1" } });
            // Selecting writes user1 into the opener's txtUser field by script.
            Assert.Contains("_txtUser').value='user1'", admin.Html);
        }

        [Fact]
        public void Upgrade_FromOldEdition_CopiesData_RenamesSettings_RemovesOldModule()
        {
            // Each dl_ table gets an xsdl_ twin with the same columns and all current rows, so the
            // upgrade has old-edition data to copy.
            var tables = new[] { "Category", "CategoryDORVATORRoleAssoc", "CategoryStats", "Folder", "FolderDORVATORRoleAssoc", "FolderDORVATORUserAssoc", "FolderStats", "FolderTrack",
                                 "Document", "DocumentCategoryAssoc", "DocumentDORVATORUserAssoc", "DocumentModerate", "DocumentModerateCategoryAssoc", "DocumentStats", "DocumentTrack", "DocumentVersion" };
            foreach (var table in tables)
            {
                SiteDatabase.Execute("DROP TABLE IF EXISTS xsdl_" + table);
                SiteDatabase.Execute("CREATE TABLE xsdl_" + table + " LIKE dl_" + table);
                SiteDatabase.Execute("INSERT INTO xsdl_" + table + " SELECT * FROM dl_" + table);
            }
            // Deleting 9021 first lets reruns insert the marker category again.
            SiteDatabase.Execute("DELETE FROM xsdl_Category WHERE CategoryId = 9021");
            SiteDatabase.Execute("DELETE FROM TabModuleSettings WHERE SettingName IN ('dl_T021Option', 'xsdl_T021Option')");
            // Category 9021 exists only in xsdl_Category, so finding it in dl_Category afterwards
            // shows that the copy ran.
            SiteDatabase.Execute("INSERT INTO xsdl_Category (CategoryId, CategoryName, PortalId) VALUES (9021, 'T021FromOldEdition', 0)");
            // Registers a module named Open-DocumentLibrary, set to version 04.01.03 below, which
            // the upgrade must remove.
            SiteDatabase.Execute("CALL RegisterModuleControl('Open-DocumentLibrary', '', 'DesktopModules/XSDocumentLibrary/XSDocumentLibrary.ascx', 'Old Document Library', 0)");
            SiteDatabase.Execute("UPDATE DesktopModules SET Version = '04.01.03' WHERE ModuleName = 'Open-DocumentLibrary'");
            // A setting with the xsdl_ prefix, which the upgrade must rename to dl_T021Option.
            SiteDatabase.Execute("INSERT INTO TabModuleSettings (TabModuleID, SettingName, SettingValue) SELECT TabModuleID, 'xsdl_T021Option', 'old' FROM TabModules WHERE TabID = @p0", LibraryFolders.TabId);

            var host = new SiteClient().AsBrowser();
            host.Login("host", "host123!");
            host.Get(host.PageUrl("Module Tools"));
            // The host runs the module's upgrade for 04.01.03 from the Module Tools page, which
            // prints True when it succeeds.
            host.PostBack("cmdUpgrade", new Dictionary<string, string> { { "txtModuleId", ModuleId }, { "txtVersion", "04.01.03" } });
            Assert.Contains("True", host.Html);
            Assert.Equal("T021FromOldEdition", SiteDatabase.Scalar("SELECT CategoryName FROM dl_Category WHERE CategoryId = 9021"));
            Assert.Equal("old", SiteDatabase.Scalar("SELECT SettingValue FROM TabModuleSettings WHERE SettingName = 'dl_T021Option'"));
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM DesktopModules WHERE ModuleName = 'Open-DocumentLibrary'"));
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM DesktopModules WHERE ModuleName = 'DocumentLibrary'"));
        }

        [Fact]
        public void SearchIndexing_OneItemPerDocumentOfThePortal_ItemsDeletedWhenSearchIsOff()
        {
            var host = new SiteClient().AsBrowser();
            host.Login("host", "host123!");
            try
            {
                // REPLACE INTO turns search on whether or not the setting exists.
                SiteDatabase.Execute("REPLACE INTO ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, 'dl_DORVATORSearchEnabled', 'True')", ModuleId);
                host.Get(host.PageUrl("Module Tools"));
                host.PostBack("cmdIndex", new Dictionary<string, string> { { "txtModuleId", ModuleId } });
                // Counts documents whose folders belong to portal 0; indexing must produce one
                // search item per document.
                var documents = SiteDatabase.Scalar("SELECT COUNT(*) FROM dl_Document d JOIN dl_Folder f ON f.FolderId = d.FolderId WHERE f.PortalId = 0");
                Assert.Contains(documents + " search item(s).", host.Html);
                Assert.Equal(documents, SiteDatabase.Scalar("SELECT COUNT(*) FROM SearchItem WHERE ModuleID = @p0", ModuleId));
                // alpha.txt's item has a title ending in " - alpha.txt" and the GUID fid= followed
                // by its folder id.
                Assert.Equal("fid=" + LibraryFolders.FolderId("T021Browse"), SiteDatabase.Scalar("SELECT GUID FROM SearchItem WHERE Title LIKE '% - alpha.txt'"));

                // With search off, indexing again reports no items and deletes every item of the
                // module.
                SiteDatabase.Execute("UPDATE ModuleSettings SET SettingValue = 'False' WHERE ModuleID = @p0 AND SettingName = 'dl_DORVATORSearchEnabled'", ModuleId);
                host.PostBack("cmdIndex", new Dictionary<string, string> { { "txtModuleId", ModuleId } });
                Assert.Contains("No search items.", host.Html);
                Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM SearchItem WHERE ModuleID = @p0", ModuleId));
            }
            finally
            {
                // Removes the setting at the end, so it is not left on for later tests.
                SiteDatabase.Execute("DELETE FROM ModuleSettings WHERE SettingName = 'dl_DORVATORSearchEnabled'");
            }
        }

        /// <summary>
        /// folderId 0 means T021Browse; BindData takes -1 and then the folder id, and the uploader
        /// comes back as an iframe whose src is returned decoded.
        /// </summary>
        private static string UploaderUrl(SiteClient admin, int folderId = 0)
        {
            admin.Callback(ClientId(admin, "g_sUploadDocumentClientId"), "BindData", -1, folderId == 0 ? LibraryFolders.FolderId("T021Browse") : folderId);
            return WebUtility.HtmlDecode(Regex.Match(admin.CallbackHtml, "<iframe[^>]*src=\"([^\"]*)\"").Groups[1].Value);
        }

        /// <summary>
        /// Loads the uploader page first so PostBackFile posts from it; overwrite adds
        /// chxDocumentOverwrite, the content is sent as UTF-8 bytes, and the response HTML is
        /// returned.
        /// </summary>
        private static string Upload(SiteClient client, string uploaderUrl, string fileName, string content, bool overwrite = false)
        {
            client.Get(uploaderUrl);
            var fields = overwrite ? new Dictionary<string, string> { { "chxDocumentOverwrite", "on" } } : null;
            return client.PostBackFile("cmdUpload", fields, "fileUpload", fileName, System.Text.Encoding.UTF8.GetBytes(content));
        }
    }
}
