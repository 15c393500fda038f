/*
 * Runs against the site that CrawledSite set up and crawled, either as the host or as a new client
 * that is not signed in. It checks the settings page, the stored settings, the schedule history of
 * the crawls and the Search Results module. Tests that only read share the crawls' outcome. Tests
 * that change shared state, such as URL rows, the duplicate-pattern XML file or the module's
 * settings, restore it in finally blocks, so the order of tests doesn't matter. Paths reads the
 * result paths from a results page, and most assertions compare them with URLs built from the
 * site's address.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

namespace SearchCrawler.Tests
{
    /// <summary>The crawler's jobs on the running site, tried as the host user.</summary>
    [Collection("crawled site")]
    public class SearchCrawlerSiteTests
    {
        /// <summary>
        /// Built once by the collection and shared by every test in this class.
        /// </summary>
        private readonly CrawledSite _site;

        public SearchCrawlerSiteTests(CrawledSite site)
        {
            _site = site;
        }

        private static List<string> Paths(string html)
        {
            // Each result path is the text of a scrPath element, HTML-decoded so an & in a query
            // string compares as typed. A page without results gives an empty list.
            return Regex.Matches(html, "class=\"scrPath\">([^<]*)<").Cast<Match>().Select(m => System.Net.WebUtility.HtmlDecode(m.Groups[1].Value)).ToList();
        }

        [Fact]
        public void SettingsPageStoresTheCrawlerSettingsOnItsScheduleItem()
        {
            Assert.Contains("The search crawler settings were saved.", _site.SettingsSaved);
            // The crawler's schedule item is found by its type-name prefix, and its settings are
            // read into a name-to-value dictionary.
            var settings = SiteDatabase.Rows("SELECT s.SettingName, s.SettingValue FROM ScheduleItemSettings s JOIN Schedule i ON i.ScheduleID = s.ScheduleID WHERE i.TypeFullName LIKE 'DotNetNuke.Professional.SearchCrawler.%'")
                .ToDictionary(r => (string)r["SettingName"], r => (string)r["SettingValue"]);
            // EndsWith is used because the stored directory begins with the machine's site folder.
            Assert.EndsWith("Portals/0/" + CrawledSite.Directory, settings["IndexBaseDirectories"]);
            Assert.Equal(new Uri(_site.Site).Authority, settings["IndexBaseDirectoriesRootUrl"]);
            Assert.Equal(".pdf", settings["IndexPdfExtension"]);
            // The Document Library (021) is offered: it is registered under the friendly name and version that the page looks for.
            Assert.Matches("<input[^>]*chkEnableDL\"[^>]*checked=\"checked\"", _site.Settings());
        }

        [Fact]
        public void SettingsPageRefusesBadDuplicateAndSitemapUrls()
        {
            // Each refused value is posted to the same open URL entry in turn. The final count
            // shows that none of them was stored.
            _site.Settings();
            _site.Host.PostBack("cmdUrlAdd", null);
            _site.Host.PostBack("cmdUpdateUrlConfig", new Dictionary<string, string> { { "txtUrl", "not a url" } });
            Assert.Contains("Please enter a valid URL (http or https).", _site.Host.Html);

            // The site's address with a trailing slash counts as the URL already stored without
            // it.
            _site.Host.PostBack("cmdUpdateUrlConfig", new Dictionary<string, string> { { "txtUrl", _site.Site + "/" } });
            Assert.Contains("This URL is already indexed.", _site.Host.Html);

            // The page URL is posted together with a sitemap URL that is an ordinary site page.
            // The count below shows that the refusal keeps the page URL out as well.
            _site.Host.PostBack("cmdUpdateUrlConfig", new Dictionary<string, string> { { "txtUrl", _site.Site + "/Default.aspx?tabid=1" }, { "txtSitemapUrl", _site.Site + "/Default.aspx" } });
            Assert.Contains("The sitemap URL does not point to a valid sitemap.", _site.Host.Html);
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM SearchCrawler_Url WHERE Url LIKE '%tabid=1' OR Url = 'not a url'"));
        }

        [Fact]
        public void UrlIsAddedWithItsRoleAndDeletedOnTheSettingsPage()
        {
            _site.Settings();
            _site.Host.PostBack("cmdUrlAdd", null);
            // Choosing the role stores user1 in UrlDORVATORUser for the new entry.
            _site.Host.PostBack("cmdUpdateUrlConfig", new Dictionary<string, string> { { "txtUrl", "http://127.0.0.1:1/other" }, { "rblDORVATORRoles", "Subscribers" } });
            Assert.Equal("user1", SiteDatabase.Scalar("SELECT UrlDORVATORUser FROM SearchCrawler_Url WHERE Url = 'http://127.0.0.1:1/other'"));

            // The new entry is taken to be the grid's last row. Its delete button is posted as an
            // image click with .x and .y.
            var delete = Regex.Matches(_site.Host.Html, "name=\"([^\"]*dgUrls[^\"]*cmdDelete)\"").Cast<Match>().Last().Groups[1].Value;
            _site.Host.PostBack(null, new Dictionary<string, string> { { delete + ".x", "1" }, { delete + ".y", "1" } });
            Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM SearchCrawler_Url WHERE Url = 'http://127.0.0.1:1/other'"));
        }

        [Fact]
        public void UrlEditedAgainAfterARefusedSaveIsUpdatedNotAddedAgain()
        {
            try
            {
                // Inserted straight through the stored procedure so the page has an existing row
                // to edit.
                SiteDatabase.Execute("CALL SearchCrawler_AddUrl(@p0)", "http://127.0.0.1:1/before");
                _site.Settings();
                var edit = Regex.Matches(_site.Host.Html, "name=\"([^\"]*dgUrls[^\"]*cmdEdit)\"").Cast<Match>().Last().Groups[1].Value;
                _site.Host.PostBack(null, new Dictionary<string, string> { { edit + ".x", "1" }, { edit + ".y", "1" } });
                // The first save is refused as a duplicate of the site's URL. The test expects the
                // row to stay in edit mode, so the second save updates it.
                _site.Host.PostBack("cmdUpdateUrlConfig", new Dictionary<string, string> { { "txtUrl", _site.Site + "/" } });
                Assert.Contains("This URL is already indexed.", _site.Host.Html);

                _site.Host.PostBack("cmdUpdateUrlConfig", new Dictionary<string, string> { { "txtUrl", "http://127.0.0.1:1/after" } });
                // before is gone and after exists exactly once, so the row was updated rather than
                // a new one added.
                Assert.Equal(0L, SiteDatabase.Scalar("SELECT COUNT(*) FROM SearchCrawler_Url WHERE Url = 'http://127.0.0.1:1/before'"));
                Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM SearchCrawler_Url WHERE Url = 'http://127.0.0.1:1/after'"));
            }
            finally
            {
                SiteDatabase.Execute("DELETE FROM SearchCrawler_Url WHERE Url IN ('http://127.0.0.1:1/before', 'http://127.0.0.1:1/after')");
            }
        }

        [Fact]
        public void DuplicatePatternsAreAddedEditedAndDeletedInTheXmlFile()
        {
            // Duplicate patterns are kept in an XML file in the module's folder. Its text is saved
            // here and written back in the finally block.
            string file = Path.Combine(CrawledSite.SiteFolder, "DesktopModules", "DrameTra", "SearchCrawler", "SearchSpiderDuplicatePatterns.xml");
            string original = File.ReadAllText(file);
            try
            {
                _site.Settings();
                _site.Host.PostBack("cmdDupAdd", null);
                // articleid=(\d+ has an unclosed group, so the save must be refused.
                _site.Host.PostBack("cmdSaveDupConfig", new Dictionary<string, string> { { "txtDupDescr", "Articles" }, { "txtDupRegex", "articleid=(\\d+" } });
                Assert.Contains("The pattern is not a valid regular expression.", _site.Host.Html);
                _site.Host.PostBack("cmdSaveDupConfig", new Dictionary<string, string> { { "txtDupDescr", "Articles" }, { "txtDupRegex", "articleid=(\\d+)" } });
                // The description is stored in lower case, as articles, and the pattern inside
                // CDATA.
                Assert.Contains("descr=\"articles\"><![CDATA[articleid=(\\d+)]]>", File.ReadAllText(file));

                _site.Settings();
                // The new pattern is taken to be the duplicates grid's last row.
                string edit = Regex.Matches(_site.Host.Html, "name=\"([^\"]*dgDuplicates[^\"]*cmdEdit)\"").Cast<Match>().Last().Groups[1].Value;
                _site.Host.PostBack(null, new Dictionary<string, string> { { edit + ".x", "1" }, { edit + ".y", "1" } });
                _site.Host.PostBack("cmdUpdateDupConfig", new Dictionary<string, string> { { "txtDupRegex", "itemid=(\\d+)" } });
                Assert.Contains("descr=\"articles\"><![CDATA[itemid=(\\d+)]]>", File.ReadAllText(file));

                string delete = Regex.Matches(_site.Host.Html, "name=\"([^\"]*dgDuplicates[^\"]*cmdDelete)\"").Cast<Match>().Last().Groups[1].Value;
                _site.Host.PostBack(null, new Dictionary<string, string> { { delete + ".x", "1" }, { delete + ".y", "1" } });
                Assert.DoesNotContain("articles", File.ReadAllText(file));
            }
            finally
            {
                File.WriteAllText(file, original);
            }
        }

        [Fact]
        public void CrawlIsRecordedInTheScheduleHistoryAndAddsThePortalAlias()
        {
            // The role crawl's history row must show success. Its notes must record the site
            // crawled as user1, the directory, the error for memo.doc and the Document Library,
            // and must never mention logoff.
            Assert.True(Convert.ToBoolean(_site.RoleCrawl["Succeeded"]));
            string notes = (string)_site.RoleCrawl["LogNotes"];
            Assert.Contains("Start Indexing of Site " + _site.Site + " with User 'user1'", notes);
            Assert.Contains("Start Indexing of Directory", notes);
            Assert.Contains("Error indexing Office document. " + Path.Combine(CrawledSite.SiteFolder, "Portals", "0", CrawledSite.Directory, "memo.doc"), notes);
            Assert.Contains("Start Indexing of DocumentLibrary", notes);
            Assert.DoesNotContain("logoff", notes.ToLower());
            // Portal 0's primary alias, or its lowest-id alias when none is primary. The crawl
            // must have stored it exactly once as an http URL.
            string primary = (string)SiteDatabase.Scalar("SELECT HTTPAlias FROM PortalAlias WHERE PortalID = 0 ORDER BY IsPrimary DESC, PortalAliasID LIMIT 1");
            Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM SearchCrawler_Url WHERE Url = @p0", "http://" + primary));
            foreach (string index in new[] { new Uri(_site.Site).Authority.Replace(':', '_'), "DocumentLibrary" })
            {
                Assert.True(Directory.GetFiles(Path.Combine(CrawledSite.SiteFolder, "App_Data", "SearchCrawler", index + ".out")).Length > 1, index);
            }
        }

        [Fact]
        public void PortalAliasStoredWithATrailingSlashIsNotAddedAgain()
        {
            // What each crawl does for a portal's alias (AutoAddAlias) once the alias is stored as entered, with its slash.
            try
            {
                // The alias is added with its slash, then without it. One matching row means the
                // form without the slash is taken as the same URL.
                SiteDatabase.Execute("CALL SearchCrawler_AddUrl(@p0)", "http://127.0.0.1:1/alias/");
                SiteDatabase.Execute("CALL SearchCrawler_AddUrl(@p0)", "http://127.0.0.1:1/alias");
                Assert.Equal(1L, SiteDatabase.Scalar("SELECT COUNT(*) FROM SearchCrawler_Url WHERE Url LIKE 'http://127.0.0.1:1/alias%'"));
            }
            finally
            {
                SiteDatabase.Execute("DELETE FROM SearchCrawler_Url WHERE Url LIKE 'http://127.0.0.1:1/alias%'");
            }
        }

        [Fact]
        public void PageOnlyTheChosenRoleMaySeeIsIndexedOnlyWhenCrawlingAsThatRole()
        {
            // The lounge's tab id is looked up, and result paths are matched by ending in tabid=N.
            // The first list comes from the search made before the role crawl, the second from a
            // fresh search.
            string lounge = "tabid=" + SiteDatabase.Scalar("SELECT TabID FROM Tabs WHERE TabName = 'Members Lounge'");
            Assert.DoesNotContain(Paths(_site.LoungeWithoutRole), p => p.EndsWith(lounge));
            Assert.Contains(Paths(CrawledSite.Search(_site.Host, "title:Lounge")), p => p.EndsWith(lounge));
        }

        [Fact]
        public void SearchShowsTitleRelevanceHighlightedSampleAndLink()
        {
            // A new client with no sign-in.
            string html = CrawledSite.Search(new SiteClient(), "Welcome");

            Assert.Matches("Results 1 - \\d+ of \\d+ for <strong>Welcome</strong>", html);
            Assert.Contains(_site.Site + "/Default.aspx?tabid=1", Paths(html));
            Assert.Matches("class=\"scrRelevance\">Relevance:&nbsp;\\d+<", html);
            Assert.Matches("class=\"scrSample\">[^<]*<strong>Welcome</strong>", html);
            // The title link uses single quotes, opens in _self and begins with My Website > Home.
            Assert.Matches("<a class=\"scrTitle\" href='" + Regex.Escape(_site.Site) + "/Default.aspx\\?tabid=1' target='_self'>\\s*My Website > Home", html);
        }

        [Fact]
        public void SearchPagesThroughTheResults()
        {
            var visitor = new SiteClient();
            string first = CrawledSite.Search(visitor, "Home");
            // The page 2 link carries scp=10, and page 2 starts at result 11, which means ten
            // results per page.
            var next = Regex.Match(first, "<a class=\"scrPage\" href=\"([^\"]*scp=10[^\"]*)\">2</a>");
            Assert.True(next.Success, "no link to page 2");

            string second = visitor.Get(System.Net.WebUtility.HtmlDecode(next.Groups[1].Value));
            Assert.Matches("Results 11 - \\d+ of \\d+", second);
            Assert.Contains("<strong class=\"scrPage scrActive\">2</strong>", second);
            // No path may appear on both pages.
            Assert.Empty(Paths(first).Intersect(Paths(second)));
        }

        [Fact]
        public void SearchForAWordFoundNowhereSaysSo()
        {
            Assert.Contains("Your search - <strong>zzqqxxnothing</strong> - did not match any documents.", CrawledSite.Search(new SiteClient(), "zzqqxxnothing"));
        }

        [Fact]
        public void SearchWithBadSyntaxSaysSo()
        {
            // The unclosed parenthesis makes the query invalid.
            Assert.Contains("The search text is not a valid query.", CrawledSite.Search(new SiteClient(), "title:(welcome"));
        }

        [Fact]
        public void WithoutSearchTextTheModuleHidesFromVisitorsAndTellsEditors()
        {
            var visitor = new SiteClient();
            visitor.Get(visitor.PageUrl("Search Results"));
            // Without search text, a visitor gets no searchResults markup at all, while the host
            // sees a notice.
            Assert.DoesNotContain("searchResults", visitor.Html);

            _site.Host.Get(_site.Host.PageUrl("Search Results"));
            Assert.Contains("This module is shown to visitors only when they search.", _site.Host.Html);
        }

        [Fact]
        public void DocumentLibraryResultsFollowFolderRightsAndPicturesGetThumbnails()
        {
            // A visitor finds nothing in the Crawled folder. The host finds koala.txt once, as a
            // file download link.
            Assert.Empty(Paths(CrawledSite.Search(new SiteClient(), "koalatext")));

            var found = Paths(CrawledSite.Search(_site.Host, "koalatext"));
            Assert.Single(found);
            Assert.Contains("/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?pid=0&ift=1&did=", found[0]);

            string picture = CrawledSite.Search(_site.Host, "kangaroodesc");
            // The picture result shows a 125 by 125 thumbnail, with & written as &amp; inside the
            // attribute.
            Assert.Matches("src=\"[^\"]*/DesktopModules/DrameTra/DocumentLibrary/Components/Thumbnails/GetThumbnailPage.aspx\\?did=[^\"&]+&amp;width=125&amp;height=125\"", picture);
        }
    
        [Fact]
        public void SearchSettingsAreStoredAndFollowed()
        {
            // A directory's scope value is its root authority followed by its web path.
            string directoryUrl = new Uri(_site.Site).Authority + "/Portals/0/" + CrawledSite.Directory;
            try
            {
                // Searches by role, shows two results per page, cuts titles to 8 characters and
                // opens links in _blank.
                _site.SaveSearchSettings(new Dictionary<string, string> { { "chxSearchByRole", "on" }, { "txtResultsPerPage", "2" }, { "txtTitleLength", "8" }, { "ddlTitleLinkTarget", "_blank" } },
                    directoryUrl, _site.Site, "DocumentLibrary");
                var stored = SiteDatabase.Rows("SELECT s.SettingName, s.SettingValue FROM TabModuleSettings s JOIN TabModules t ON t.TabModuleID = s.TabModuleID JOIN Tabs p ON p.TabID = t.TabID WHERE p.TabName = 'Search Results'")
                    .ToDictionary(r => (string)r["SettingName"], r => (string)r["SettingValue"]);
                // The scope is stored as one comma-joined value with a trailing comma, in list-box
                // order rather than the order passed.
                Assert.Equal(_site.Site + "," + directoryUrl + ",DocumentLibrary,", stored["searchscope"]);
                // The checkbox's "on" is stored as Y.
                Assert.Equal("Y", stored["searchbyrole"]);

                Assert.Equal(new[] { _site.Site + "/Portals/0/" + CrawledSite.Directory + "/notes.txt" }, Paths(CrawledSite.Search(_site.Host, "quokkaplain")));
                Assert.Equal(new[] { _site.Site + "/Portals/0/" + CrawledSite.Directory + "/page.html" }, Paths(CrawledSite.Search(_site.Host, "wombathtml")));
                Assert.Empty(Paths(CrawledSite.Search(_site.Host, "scriptword")));
                Assert.Equal(new[] { _site.Site + "/Portals/0/" + CrawledSite.Directory + "/letter.docx" }, Paths(CrawledSite.Search(_site.Host, "bilbydocx")));
                string pdf = CrawledSite.Search(_site.Host, "numbatpdf");
                Assert.Equal(new[] { _site.Site + "/Portals/0/" + CrawledSite.Directory + "/report.pdf" }, Paths(pdf));
                // With a title length of 8, the PDF's title Numbat report is cut to Numbat r.
                Assert.Matches("target='_blank'>\\s*Numbat r\\s*</a>", pdf);

                // With search by role on, the host sees the lounge page and a visitor does not.
                Assert.NotEmpty(Paths(CrawledSite.Search(_site.Host, "title:Lounge")));
                Assert.Empty(Paths(CrawledSite.Search(new SiteClient(), "title:Lounge")));
                // With two results per page, the first page of results for Home ends at result 2.
                Assert.Matches("Results 1 - 2 of \\d+", CrawledSite.Search(new SiteClient(), "Home"));
            }
            finally
            {
                CrawledSite.ClearSearchSettings();
            }
        }

        [Fact]
        public void DirectoryWithAMegabyteOfTextKeepsItsIndex()
        {
            // The anonymous crawl's notes must not report a failed directory index, so the
            // megabyte of source text did not stop it.
            Assert.DoesNotContain("Error generating directory index", (string)_site.AnonymousCrawl["LogNotes"]);
            try
            {
                // Only the directory is in scope, so source.txt must be the single result for
                // platypussource, the word at the very end of its text.
                _site.SaveSearchSettings(null, new Uri(_site.Site).Authority + "/Portals/0/" + CrawledSite.Directory);

                Assert.Equal(new[] { _site.Site + "/Portals/0/" + CrawledSite.Directory + "/source.txt" }, Paths(CrawledSite.Search(_site.Host, "platypussource")));
            }
            finally
            {
                CrawledSite.ClearSearchSettings();
            }
        }
    }
}
