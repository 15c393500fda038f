/*
 * Drives the File Manager page of portal 0 as the signed-in admin to check the S3 folder mapping,
 * and checks each result both in the returned HTML and in the site's Folders and Files tables. The
 * constructor opens the page and saves the mapping's settings, so every test starts on the same
 * page with the same bucket. All helpers share the one client, whose current page each Get or
 * PostBack replaces. Message and OpenFolder scan that current page, so they must run right after
 * the request whose page they read. NewFolder gives each test a folder of its own, and later
 * postbacks act inside it.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

namespace FolderProviders.Tests
{
    /// <summary>
    /// The S3 folder mapping of portal 0 through the File Manager page: folders and files kept by the
    /// S3 folder provider in the bucket of the local S3 server.
    /// </summary>
    public class AmazonFolderProviderTests
    {
        /// <summary>
        /// One signed-in client per test instance. xUnit builds a new instance for every test, so
        /// the session, the current page and its HTML are not carried from one test to the next.
        /// </summary>
        private readonly SiteClient _admin = SiteClient.SignedIn("admin", "admin123!");

        public AmazonFolderProviderTests()
        {
            // The File Manager's TabID is looked up by page name rather than fixed. The page is
            // loaded first so the settings postback below has this page's form to post.
            _admin.Get("Default.aspx?tabid=" + SiteDatabase.Scalar("SELECT TabID FROM Tabs WHERE TabName = 'File Manager'"));
            SaveSettings("dnn-files");
        }

        /// <summary>The mapping's settings as the settings form saves them (the local server's keys).</summary>
        private void SaveSettings(string bucket)
        {
            // Fills the settings form's four fields and presses Save. Only the bucket varies,
            // which lets the missing-setting test save an empty bucket and then put dnn-files
            // back.
            _admin.PostBack("cmdSaveSettings", new Dictionary<string, string>
                {
                    { "txtAccessKeyId", "S3RVER" }, { "txtSecretAccessKey", "S3RVER" }, { "txtBucket", bucket }, { "txtProtocol", "HTTP" }
                });
        }

        private string Message()
        {
            // Takes the text between class="fileMessage"> and the next <, HTML-decoded. When
            // nothing matches, the group's value is "", which the helpers below read as success.
            return WebUtility.HtmlDecode(Regex.Match(_admin.Html, "class=\"fileMessage\">([^<]*)<").Groups[1].Value);
        }

        /// <summary>Opens the subfolder listed under the given path.</summary>
        private void OpenFolder(string folderPath)
        {
            // The link is found by its exact text, the full mapped path such as S3/f3c9a01b2/,
            // escaped so it matches literally. Its href is HTML-decoded because & in a query
            // string appears as &amp; in the markup.
            var link = Regex.Match(_admin.Html, "<a href=\"([^\"]*)\">" + Regex.Escape(folderPath) + "</a>");
            Assert.True(link.Success, "no folder " + folderPath + " is listed");
            _admin.Get(WebUtility.HtmlDecode(link.Groups[1].Value));
        }

        private string NewFolder()
        {
            // "f" plus the first 8 hex digits of a new GUID, e.g. f3c9a01b2, so tests don't see
            // each other's folders or files.
            var name = "f" + Guid.NewGuid().ToString("N").Substring(0, 8);
            _admin.PostBack("cmdAddFolder", new Dictionary<string, string> { { "txtNewFolder", name } });
            // An empty message means the add was accepted. The folder is then opened so uploads
            // and postbacks that follow act inside it.
            Assert.Equal("", Message());
            OpenFolder("S3/" + name + "/");
            return name;
        }

        private void Upload(string fileName, string content)
        {
            // The content is sent as UTF-8 bytes, so an ASCII string such as hello s3 world is 14
            // bytes, the size the listing test expects.
            _admin.PostBackFile("cmdUpload", null, "fileUpload", fileName, Encoding.UTF8.GetBytes(content));
            Assert.Equal("", Message());
        }

        [Fact]
        public void Folders_CreateAFolderAndASubfolder_ListsTheSubfolders()
        {
            var name = NewFolder();
            _admin.PostBack("cmdAddFolder", new Dictionary<string, string> { { "txtNewFolder", "sub" } });
            // The subfolder must show on the page with its full path and exist as exactly one
            // Folders row.
            Assert.Contains(">S3/" + name + "/sub/</a>", _admin.Html);
            Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Folders WHERE FolderPath = @p0", "S3/" + name + "/sub/")));
        }

        [Fact]
        public void Files_UploadListWithSizeAndTime_DownloadBothWays_AndCheckExistence()
        {
            NewFolder();
            Upload("hello.txt", "hello s3 world");
            Assert.Contains("<td class=\"name\">hello.txt</td>", _admin.Html);
            Assert.Contains("<td class=\"size\">14</td>", _admin.Html);
            // The listed modified time is parsed with the machine's culture and converted to UTC.
            // It must fall within five minutes either side of now.
            var modified = DateTime.Parse(Regex.Match(_admin.Html, "<td class=\"modified\">([^<]*)</td>").Groups[1].Value).ToUniversalTime();
            Assert.InRange(modified, DateTime.UtcNow.AddMinutes(-5), DateTime.UtcNow.AddMinutes(5));

            // Through the provider's stream, and through its pre-signed URL that the S3 server answers.
            var read = WebUtility.HtmlDecode(Regex.Match(_admin.Html, "<a class=\"stream\" href=\"([^\"]*)\"").Groups[1].Value);
            // The folder page's URL is kept because fetching the stream link makes the file body
            // the client's current page. The pre-signed link is then read from the reloaded folder
            // page.
            var folderPage = _admin.Url;
            Assert.Equal("hello s3 world", _admin.Get(read));
            _admin.Get(folderPage);
            var url = WebUtility.HtmlDecode(Regex.Match(_admin.Html, "<a class=\"url\" href=\"([^\"]*)\"").Groups[1].Value);
            // A Signature= parameter marks a pre-signed query-string URL. It is fetched with a
            // plain HttpClient that has none of the site's cookies, so the S3 server answers it on
            // its own.
            Assert.Contains("Signature=", url);
            using (var http = new HttpClient())
            {
                Assert.Equal("hello s3 world", http.GetStringAsync(url).Result);
            }

            // Existence is checked in the current folder, once for the uploaded name and once for
            // a name never uploaded.
            _admin.PostBack("cmdCheckFile", new Dictionary<string, string> { { "txtCheckFile", "hello.txt" } });
            Assert.Equal("The file exists.", Message());
            _admin.PostBack("cmdCheckFile", new Dictionary<string, string> { { "txtCheckFile", "missing.txt" } });
            Assert.Equal("The file does not exist.", Message());
        }

        [Fact]
        public void Files_RenameAFile_ThenDeleteIt()
        {
            NewFolder();
            Upload("old.txt", "content");
            // rptFiles$ctl00 is the first row of the file repeater. The new folder holds only
            // old.txt, so these controls belong to that file.
            _admin.PostBack("rptFiles$ctl00$cmdRename", new Dictionary<string, string> { { "rptFiles$ctl00$txtNewName", "new.txt" } });
            Assert.Contains("<td class=\"name\">new.txt</td>", _admin.Html);
            Assert.DoesNotContain("old.txt", _admin.Html);
            _admin.PostBack("rptFiles$ctl00$cmdDelete", null);
            Assert.DoesNotContain("<td class=\"name\">", _admin.Html);
            // The Files table is checked by name across all folders, so neither name may be left
            // in any folder.
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Files WHERE FileName IN ('old.txt', 'new.txt')")));
        }

        [Fact]
        public void Folders_RenameAFolderWithItsFiles_ThenDeleteIt()
        {
            var name = NewFolder();
            Upload("kept.txt", "kept");
            _admin.PostBack("cmdRenameFolder", new Dictionary<string, string> { { "txtFolderName", name + "x" } });
            Assert.Contains(">S3/" + name + "x/<", _admin.Html);
            Assert.Contains("<td class=\"name\">kept.txt</td>", _admin.Html);
            // The file's Folder column must follow the renamed folder, so the rename reaches the
            // database rows of the folder's files.
            Assert.Equal("S3/" + name + "x/", SiteDatabase.Scalar("SELECT Folder FROM Files WHERE FileName = 'kept.txt'"));

            _admin.PostBack("cmdDeleteFolder", null);
            Assert.DoesNotContain("S3/" + name, _admin.Html);
            // The % wildcard matches the folder and any path below it, so no subfolder row may
            // remain either.
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Folders WHERE FolderPath LIKE @p0", "S3/" + name + "%")));
        }

        [Fact]
        public void Mapping_WithAMissingSetting_FailsWithSettingsCannotBeFound()
        {
            // An empty bucket is saved and the page reloaded. The finally block saves dnn-files
            // again whether or not the assertion passes, so the mapping is left working.
            try
            {
                SaveSettings("");
                _admin.Get(_admin.Url);
                Assert.Equal("Settings cannot be found.", Message());
            }
            finally
            {
                SaveSettings("dnn-files");
            }
        }
    }
}
