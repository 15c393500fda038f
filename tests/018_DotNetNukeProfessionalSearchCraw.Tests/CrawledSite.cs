/*
 * Builds one crawled site that all tests in the "crawled site" collection share, and keeps the
 * outcomes they read. The constructor writes sample files and database rows, saves the crawler's
 * settings through postbacks on the host's settings page, runs the crawler from the scheduler and
 * waits for it to end, and searches for the lounge page. It then edits the URL entry to crawl as
 * the Subscribers role and crawls again. The lounge search must stay between the two crawls so
 * that it sees the index built without the role. Dispose deletes the page, the role membership,
 * the library rows and both directories. Test parallelization is turned off for the whole assembly
 * because every test uses the same site, database and scheduler.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using TestSupport;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SearchCrawler.Tests
{
    /// <summary>
    /// The site after the host has set the crawler up on its settings page (this site's URL, a portal
    /// directory with text, HTML, PDF, Word 2007 and Word 97 files, the Document Library with two documents) and run it
    /// from the scheduler: once crawling anonymously, once as the role Subscribers (user1), the only role
    /// that may see the page "Members Lounge".
    /// </summary>
    public class CrawledSite : IDisposable
    {
        /// <summary>
        /// Folder under Portals/0 that is indexed as a directory. WriteFiles creates it and Dispose
        /// deletes it.
        /// </summary>
        public const string Directory = "SearchCrawlerTest";

        public CrawledSite()
        {
            // The trailing slash is cut so paths can be joined as Site + "/..." and compared with
            // result paths built the same way.
            Site = SiteClient.SiteUrl.TrimEnd('/');
            Host = SiteClient.SignedIn("host", "host123!");
            // Files and rows must exist before the first crawl, since a crawl indexes only what is
            // present when it runs.
            WriteFiles();

            Settings();
            // cmdUrlAdd opens a new URL entry, and the next postback fills it with the site's own
            // address.
            Host.PostBack("cmdUrlAdd", null);
            Host.PostBack("cmdUpdateUrlConfig", new Dictionary<string, string> { { "txtUrl", Site } });
            Host.PostBack("cmdDirectoryAdd", new Dictionary<string, string> { { "ddlDirectoryAdd", Path.Combine(SiteFolder, "Portals", "0", Directory) } });
            Host.PostBack("cmdUpdate", new Dictionary<string, string> { { "ddlDirectoryRootUrl", new Uri(Site).Authority } });
            // The page shown right after saving, kept for the test that looks for the saved
            // message.
            SettingsSaved = Host.Html;
            AnonymousCrawl = Crawl();
            // Searched before the role is set and before the second crawl, so the result reflects
            // the index as the anonymous crawl left it.
            LoungeWithoutRole = Search(Host, "title:Lounge");

            Settings();
            // The edit control is posted as an image-button click, by its full name plus .x and .y
            // coordinates.
            string edit = Host.Name("cmdEdit");
            Host.PostBack(null, new Dictionary<string, string> { { edit + ".x", "1" }, { edit + ".y", "1" } });
            // Sets the edited URL entry to crawl as Subscribers. The history row of the run that
            // follows becomes RoleCrawl.
            Host.PostBack("cmdUpdateUrlConfig", new Dictionary<string, string> { { "rblDORVATORRoles", "Subscribers" } });
            RoleCrawl = Crawl();
        }

        /// <summary>Takes the page, the role membership, the library documents and the files out again for the tests that follow.</summary>
        public void Dispose()
        {
            // Each subquery finds its rows through the tab or library folder that the next
            // statement deletes. The child rows therefore have to go first, or the subquery would
            // find nothing.
            SiteDatabase.Execute("DELETE FROM TabPermission WHERE TabID IN (SELECT TabID FROM Tabs WHERE TabName = 'Members Lounge')");
            SiteDatabase.Execute("DELETE FROM Tabs WHERE TabName = 'Members Lounge'");
            SiteDatabase.Execute("DELETE FROM UserRoles WHERE UserID = 3 AND RoleID = 2");
            SiteDatabase.Execute("DELETE FROM dl_Document WHERE FolderId IN (SELECT FolderId FROM dl_Folder WHERE FolderName = 'Crawled')");
            SiteDatabase.Execute("DELETE FROM dl_Folder WHERE FolderName = 'Crawled'");
            // Recursive deletes of both folders that WriteFiles created.
            System.IO.Directory.Delete(Path.Combine(SiteFolder, "Portals", "0", Directory), true);
            System.IO.Directory.Delete(Path.Combine(SiteFolder, "Portals", "0", "SearchCrawlerLibrary"), true);
        }

        public string Site { get; private set; }
        public SiteClient Host { get; private set; }
        public string SettingsSaved { get; private set; }
        public Dictionary<string, object> AnonymousCrawl { get; private set; }
        public Dictionary<string, object> RoleCrawl { get; private set; }
        public string LoungeWithoutRole { get; private set; }

        /// <summary>
        /// All portal paths here are joined from the site folder under the build folder.
        /// </summary>
        public static string SiteFolder
        {
            get { return Path.Combine(SiteClient.BuildFolder(), "site"); }
        }

        /// <summary>
        /// Makes the Search Crawler Admin page the host client's current page, ready for the
        /// postbacks that follow, and returns its HTML.
        /// </summary>
        public string Settings()
        {
            return Host.Get(Host.PageUrl("Search Crawler Admin"));
        }

        public static string Search(SiteClient visitor, string query, string more = "")
        {
            // The query is escaped as URL data, e.g. title:Lounge becomes title%3ALounge. more is
            // appended unescaped, so it must already be a query-string fragment starting with &.
            return visitor.Get(visitor.PageUrl("Search Results") + "&search=" + Uri.EscapeDataString(query) + more);
        }

        /// <summary>Runs the crawler now from the scheduler page and waits for the run to end.</summary>
        public Dictionary<string, object> Crawl()
        {
            // The highest history id before this run, or 0 on an empty table through IFNULL. Only
            // a newer row can be the run started below.
            long last = Convert.ToInt64(SiteDatabase.Scalar("SELECT IFNULL(MAX(ScheduleHistoryID), 0) FROM ScheduleHistory"));
            Host.Get(Host.PageUrl("Scheduler"));
            Host.PostBack("cmdRunNow", null);
            // Polls once a second, up to 300 times (about five minutes), for a newer row whose
            // EndDate is set. It returns the first such row as a column-name dictionary.
            for (int i = 0; i < 300; i++)
            {
                var runs = SiteDatabase.Rows("SELECT * FROM ScheduleHistory WHERE ScheduleHistoryID > @p0 AND EndDate IS NOT NULL", last);
                if (runs.Count > 0) return runs[0];
                Thread.Sleep(1000);
            }
            throw new TimeoutException("the crawler did not finish");
        }

        private static void WriteFiles()
        {
            // Deleting and recreating the directory leaves only the files written below to be
            // indexed.
            string docs = Path.Combine(SiteFolder, "Portals", "0", Directory);
            if (System.IO.Directory.Exists(docs)) System.IO.Directory.Delete(docs, true);
            System.IO.Directory.CreateDirectory(docs);
            // Each file carries a made-up word found nowhere else, so a search for it shows
            // whether that file was indexed: quokkaplain for text, wombathtml for HTML, numbatpdf
            // for PDF, bilbydocx for .docx and platypussource for the large text.
            File.WriteAllText(Path.Combine(docs, "notes.txt"), "Field notes about the quokkaplain animal.");
            File.WriteAllText(Path.Combine(docs, "source.txt"), SourceText(1 << 20));
            // scriptword appears only inside a script element. The search settings test expects no
            // result for it.
            File.WriteAllText(Path.Combine(docs, "page.html"), "<html><head><title>Wombat page</title></head><body><script>var hidden='scriptword';</script><p>wombathtml burrows</p></body></html>");
            File.WriteAllBytes(Path.Combine(docs, "report.pdf"), Pdf("Numbat report", "numbatpdf termites"));
            // memo.doc holds just eight bytes and no document body. The role crawl's log is
            // expected to report an Office indexing error for this file.
            File.WriteAllBytes(Path.Combine(docs, "memo.doc"), new byte[] { 0xD0, 0xCF, 0x11, 0xE0, 0xA1, 0xB1, 0x1A, 0xE1 });
            // A minimal .docx: a zip holding only word/document.xml, with one paragraph of one
            // run.
            using (var zip = System.IO.Compression.ZipFile.Open(Path.Combine(docs, "letter.docx"), System.IO.Compression.ZipArchiveMode.Create))
            using (var writer = new StreamWriter(zip.CreateEntry("word/document.xml").Open()))
            {
                writer.Write("<w:document xmlns:w=\"http://schemas.openxmlformats.org/wordprocessingml/2006/main\"><w:body><w:p><w:r><w:t>Dear bilbydocx reader</w:t></w:r></w:p></w:body></w:document>");
            }

            // INSERT IGNORE keeps this from failing when the membership row already exists.
            SiteDatabase.Execute("INSERT IGNORE INTO UserRoles (UserID, RoleID) VALUES (3, 2)");
            SiteDatabase.Execute("INSERT INTO Tabs (PortalID, TabOrder, TabName, Title, TabPath, IsVisible, Level, UniqueId) VALUES (0, 9000, 'Members Lounge', 'Members Lounge', '//MembersLounge', 1, 0, UUID())");
            // The page's one VIEW permission goes to the same role id as the membership inserted
            // above.
            SiteDatabase.Execute("INSERT INTO TabPermission (TabID, PermissionKey, RoleID) SELECT TabID, 'VIEW', 2 FROM Tabs WHERE TabName = 'Members Lounge'");

            string library = Path.Combine(SiteFolder, "Portals", "0", "SearchCrawlerLibrary");
            System.IO.Directory.CreateDirectory(library);
            // Library files are stored under internal names such as koala_1.txt. The dl_Document
            // rows below pair each internal name with its display name.
            File.WriteAllText(Path.Combine(library, "koala_1.txt"), "koalatext eucalyptus");
            // The picture is written from base64 so the library holds an image document as well as
            // a text one.
            File.WriteAllBytes(Path.Combine(library, "kangaroo_2.png"), Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg=="));
            // The root library folder of portal 0 is added only when missing. Either way it is
            // then read back to parent the Crawled folder.
            if (SiteDatabase.Scalar("SELECT FolderId FROM dl_Folder WHERE PortalId = 0 AND FolderParentId IS NULL") == null)
            {
                SiteDatabase.Execute("INSERT INTO dl_Folder (FolderParentId, FolderName, FolderPath, FolderLevel, PortalId) VALUES (NULL, '0', @p0, 1, 0)", Path.Combine(SiteFolder, "Portals", "0"));
            }
            object root = SiteDatabase.Scalar("SELECT FolderId FROM dl_Folder WHERE PortalId = 0 AND FolderParentId IS NULL");
            // Crawled is created with FolderInheritSecurity 0. The rights test expects an
            // anonymous search to find none of its documents and the host to find them.
            SiteDatabase.Execute("INSERT INTO dl_Folder (FolderParentId, FolderName, FolderPath, FolderLevel, FolderInheritSecurity, PortalId) VALUES (@p0, 'Crawled', @p1, 2, 0, 0)", root, library);
            // MAX(FolderId) is taken to be the Crawled row just inserted.
            object folder = SiteDatabase.Scalar("SELECT MAX(FolderId) FROM dl_Folder");
            // Two documents are added in one insert. kangaroodesc appears only in a description,
            // so finding it shows that descriptions are indexed.
            SiteDatabase.Execute("INSERT INTO dl_Document (FolderId, DocumentName, DocumentNameInternal, DocumentDescription) VALUES (@p0, 'koala.txt', 'koala_1.txt', 'about koalas'), (@p0, 'kangaroo.png', 'kangaroo_2.png', 'kangaroodesc picture')", folder);
        }

        /// <summary>The parts' own C# files joined until <paramref name="size"/> characters, then the word platypussource.</summary>
        private static string SourceText(int size)
        {
            var text = new StringBuilder();
            // Takes the repository's directories matching 0*_* and every .cs file beneath them,
            // read in ordinal path order.
            var files = System.IO.Directory.GetDirectories(SiteClient.RepositoryRoot(), "0*_*").SelectMany(part => System.IO.Directory.GetFiles(part, "*.cs", SearchOption.AllDirectories));
            // TakeWhile is checked before each file, so reading stops once the text reaches size,
            // and the last file may push it past. For 1 << 20 that means at least 1,048,576
            // characters, unless the files run out first.
            foreach (string file in files.OrderBy(f => f, StringComparer.Ordinal).TakeWhile(f => text.Length < size)) text.AppendLine(File.ReadAllText(file));
            // The marker word is added last, so finding it shows that the end of the large file
            // was indexed.
            return text.Append(" platypussource").ToString();
        }

        /// <summary>Saves the Search Results module's settings on its settings page, searching the given indexes.</summary>
        public void SaveSearchSettings(Dictionary<string, string> fields, params string[] scope)
        {
            string module = Host.Get(Host.PageUrl("Search Results"));
            // The Settings link is taken from the module page's HTML and decoded from &amp; before
            // it is opened.
            Host.Get(System.Net.WebUtility.HtmlDecode(Regex.Match(module, "href=\"([^\"]*)\"[^>]*>Settings<").Groups[1].Value));
            // Posts the fields with the scope list box set to the given values. The settings test
            // shows that the stored order follows the list box, not this array.
            Host.PostBack("cmdUpdate", fields, "lsbSearchScope", scope);
        }

        /// <summary>Takes the Search Results module's settings out again.</summary>
        public static void ClearSearchSettings()
        {
            // Deletes every TabModuleSettings row of modules on the Search Results page, reached
            // through TabModuleID and TabID, so later tests find none stored.
            SiteDatabase.Execute("DELETE s FROM TabModuleSettings s JOIN TabModules t ON t.TabModuleID = s.TabModuleID JOIN Tabs p ON p.TabID = t.TabID WHERE p.TabName = 'Search Results'");
        }

        /// <summary>A one-page PDF with a title and a line of text.</summary>
        private static byte[] Pdf(string title, string text)
        {
            // A text block that selects font F1 at 18 points, moves to 20,100 and shows the text.
            // Its character count becomes the stream's /Length.
            string content = "BT /F1 18 Tf 20 100 Td (" + text + ") Tj ET";
            // Objects are numbered by position from 1: catalog, page tree, page, content, font,
            // info. References such as 2 0 R and /Info 6 0 R depend on this order.
            var objects = new[]
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 300 144] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                "<< /Length " + content.Length + " >>\nstream\n" + content + "\nendstream",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
                "<< /Title (" + title + ") >>"
            };
            var pdf = new StringBuilder("%PDF-1.4\n");
            var offsets = new List<int>();
            for (int i = 0; i < objects.Length; i++)
            {
                // Each object's offset is the builder's length before the object is written. This
                // equals its byte offset only because the whole text is ASCII.
                offsets.Add(pdf.Length);
                pdf.Append(i + 1).Append(" 0 obj\n").Append(objects[i]).Append("\nendobj\n");
            }
            int xref = pdf.Length;
            // The xref table has objects.Length + 1 entries, 7 here, starting with the free entry
            // for object 0.
            pdf.Append("xref\n0 ").Append(objects.Length + 1).Append("\n0000000000 65535 f \n");
            // Offsets are written as ten digits, e.g. the first object starts after "%PDF-1.4\n"
            // at 9, written as 0000000009.
            foreach (int offset in offsets) pdf.Append(offset.ToString("D10")).Append(" 00000 n \n");
            // startxref gives the xref keyword's offset, recorded before the table was written.
            pdf.Append("trailer\n<< /Size ").Append(objects.Length + 1).Append(" /Root 1 0 R /Info 6 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            return Encoding.ASCII.GetBytes(pdf.ToString());
        }
    }

    /// <summary>
    /// Test classes marked [Collection("crawled site")] share one CrawledSite, built before the
    /// first of them runs and disposed after the last.
    /// </summary>
    [CollectionDefinition("crawled site")]
    public class CrawledSiteCollection : ICollectionFixture<CrawledSite>
    {
    }
}
