/*
 * Calls the crawler's own classes directly, with no site running, to check rules the crawl and the
 * search depend on. These include values that must round-trip through storage, index folders that
 * must match between a directory and its URL, text taken from Word files, and how workers and
 * sitemaps behave. Each test builds its own objects; only the .docx test writes to disk, to a temp
 * file it deletes afterwards.
 */
using System.IO;
using System.IO.Compression;
using System.Text;
using DotNetNuke.Professional.SearchCrawler.SearchSpider;
using Xunit;

namespace SearchCrawler.Tests
{
    /// <summary>Rules the crawl and the search rest on, through the crawler's own classes.</summary>
    public class CrawlerRulesTests
    {
        [Fact]
        public void WindowsPasswordSavedOnTheSettingsPageIsReadByTheCrawler()
        {
            // The stored form must differ from the plain password and must decrypt back through
            // SearchSpider, including its semicolon.
            string stored = IndexUrlHelper.EncryptWindowsPassword("Pa55;word", 0);

            Assert.NotEqual("Pa55;word", stored);
            Assert.Equal("Pa55;word", new SearchSpider(null).Decrypt(stored));
        }

        [Fact]
        public void PortalDirectoryIndexIsFoundUnderItsUrl()
        {
            // The search finds a directory's index by the folder of the URL rootUrl/Portals/...
            string directory = new DirectoryIndexFolder("App_Data/SearchCrawler", "Portals\\0\\Docs", "127.0.0.1:8118").FolderPath();
            // A directory given as a relative Windows path plus its root authority must land in
            // the same folder as its full URL, and the bare site URL in a different one.
            string url = new UrlIndexFolder("App_Data/SearchCrawler", "http://127.0.0.1:8118/Portals/0/Docs").FolderPath();

            Assert.Equal(url, directory);
            Assert.NotEqual(url, new UrlIndexFolder("App_Data/SearchCrawler", "http://127.0.0.1:8118/").FolderPath());
            // URL-decoding the folder path must leave it unchanged, so it holds no percent
            // escapes.
            Assert.Equal(System.Web.HttpUtility.UrlDecode(url), url);
        }

        [Fact]
        public void IndexedDirectoriesSurviveTheirSetting()
        {
            // Three entries: one containing a semicolon, one Windows path and one empty string.
            // Combine then Seperate must return all three, in order.
            var directories = new[] { "/site/Portals/0/a;b", "C:\\site\\Portals\\0", "" };

            Assert.Equal(directories, EscapedString.Seperate(EscapedString.Combine(directories)));
        }

        [Fact]
        public void DocxTextIsExtractedParagraphByParagraph()
        {
            string file = Path.Combine(Path.GetTempPath(), "searchcrawler-test.docx");
            using (var zip = ZipFile.Open(file, ZipArchiveMode.Create))
            using (var writer = new StreamWriter(zip.CreateEntry("word/document.xml").Open(), Encoding.UTF8))
            {
                // The first paragraph has two runs, the second with a preserved leading space; the
                // second paragraph has a w:tab between its texts. The asserts expect the runs
                // joined, the tab as \t and a line break between the paragraphs.
                writer.Write("<w:document xmlns:w=\"http://schemas.openxmlformats.org/wordprocessingml/2006/main\"><w:body>" +
                             "<w:p><w:r><w:t>Quarterly</w:t></w:r><w:r><w:t xml:space=\"preserve\"> report</w:t></w:r></w:p>" +
                             "<w:p><w:r><w:t>Second</w:t><w:tab/><w:t>line</w:t></w:r></w:p></w:body></w:document>");
            }
            try
            {
                string text = new DocxToText(file).ExtractText();

                Assert.Contains("Quarterly report", text);
                Assert.Contains("Second\tline", text);
                Assert.Matches("report\\r?\\nSecond", text);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void WorkerEndsItsCrawlBeforeTheNextWorkerStarts()
        {
            // A worker gives up after one wait on an empty queue (Spider.ObtainWork), so the workers take turns.
            var spider = new Spider();
            // Quit is read as soon as start returns, with no wait, so start is expected to return
            // only after the worker has ended its crawl.
            new DocumentWorker(spider).start();

            Assert.True(spider.Quit);
        }

        [Fact]
        public void SitemapThatCannotBeReadIsInvalid()
        {
            // A sitemap that can't be fetched must give IsValid false; an exception would fail the
            // test.
            Assert.False(new SitemapHelper("http://127.0.0.1:1/sitemap.xml").IsValid);
        }
    }
}
