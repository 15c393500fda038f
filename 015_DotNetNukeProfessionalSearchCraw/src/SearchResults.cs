/*
 * Shows search results by querying the Lucene indexes written by the search crawler's scheduled
 * job. On first load OnLoad reads the search query parameter and calls Search. Search works out
 * which index folders to open from the scheduler settings, the stored crawl URLs and the module's
 * search scope. It runs a multi-field query, passes the hits through RemoveHits for folder, page
 * and language checks, and fills the results table for the requested page. DisplayResults then
 * binds the result and paging repeaters and writes the summary, reading the counts and offsets
 * Search left in the fields, so Search has to run first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text.RegularExpressions;

using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.ComponentModel;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Entities;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Services.FileSystem;
using DotNetNuke.Services.Localization;
using DotNetNuke.Services.Scheduling;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;

using DotNetNuke.Entities.Host;
using Lucene.Net.Analysis;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Documents;
using Lucene.Net.Search.Highlight;
using Lucene.Net.QueryParsers.Classic;
using Lucene.Net.Search;
using Lucene.Net.Store;

using Directory = System.IO.Directory;
using Version = Lucene.Net.Util.LuceneVersion;

using DotNetNuke.Instrumentation;

using DotNetNuke.Professional.SearchCrawler.SearchSpider;
using DotNetNuke.Professional.SearchCrawler.SearchSpider.Components;
using DotNetNuke.Professional.SearchCrawler.SearchResults.Components;

namespace DotNetNuke.Professional.SearchCrawler.SearchResults
{
    /// <summary>
    /// Module control whose per-request state lives in private fields. Search fills them, and
    /// Paging, Results and DisplayResults read them afterwards in the same load.
    /// </summary>
    public class SearchResults : PortalModuleBase
    {
        #region Controls

        /// <summary>
        /// Written by OnLoad, Search and DisplayResults to show the summary, errors, messages,
        /// result rows and page links.
        /// </summary>
        protected Label lblHeaderSummary;
        protected Label lblErrorMessage;
        protected Label lblMessage;
        protected Repeater rptResults;
        protected Label lblResultsNavigation;
        protected Repeater rptResultsNavigation;

        #endregion

        #region Private Members

        /// <summary>
        /// Filled by Search with one row per hit shown on the current page, and exposed through
        /// Results for binding.
        /// </summary>
        readonly DataTable _results = new DataTable();

        /// <summary>
        /// Number of hits left after RemoveHits has dropped the ones the user may not see; paging
        /// and the summary are based on it.
        /// </summary>
        private int _totalResultCount;

        /// <summary>
        /// Wall-clock time Search took, shown in seconds in the summary.
        /// </summary>
        private TimeSpan _duration;

        /// <summary>
        /// One-based first and last result numbers of the current page, used by the summary text;
        /// _toItem is capped at _totalResultCount.
        /// </summary>
        private int _fromItem;
        /// <summary>
        /// Page size. The default of 10 is replaced by the "resultsperpage" setting in Search, and
        /// it is the divisor in PageCount and Paging.
        /// </summary>
        private int _maxResults = 10;
        /// <summary>
        /// Zero-based index into the filtered hits of the first row on this page, taken from the
        /// "scp" parameter by InitStartAt.
        /// </summary>
        private int _startAt;
        private int _toItem;

        /// <summary>
        /// Module-setting values with their defaults; Search overwrites each from Settings when the
        /// setting is present and non-empty.
        /// </summary>
        private string _searchByRole = "N";
        private int _maxTitleLength = 100;
        private int _maxFragmentsNumber = 3;
        private string _hideFragments = "N";
        private string _target = "_self";

        #endregion


        #region Protected Properties

        /// <summary>
        /// Returns the trimmed search text, " " when the parameter is present but blank, or null
        /// when it is absent. OnLoad and DisplayResults rely on these three cases differing.
        /// </summary>
        protected string UserQuery
        {
            get
            {
                string sUserQuery = Request.Params["search"];
                
                if (sUserQuery != null)
                {
                    // Each '+' is turned into "%2B" before decoding, so a literal plus survives
                    // instead of being decoded as a space.
                    sUserQuery = Server.UrlDecode(sUserQuery.Replace("+", "%2B")).Trim();
                    if (sUserQuery != string.Empty)
                    {
                        return sUserQuery;
                    }
                    else
                    {
                        // A single space rather than an empty string; OnLoad trims it and reports
                        // an empty query.
                        return " ";
                    }
                }
                return null;
            }
        }

        /// <summary>
        /// Physical path of the Document Library assembly, mapped relative to the current request
        /// path, that every DynaInvoke call in this class loads.
        /// </summary>
        protected string DocumentLibraryAssemblyPath
        {
            get
            {
                return (Server.MapPath("bin/DotNetNuke.Professional.DocumentLibrary.dll"));
            }
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Work happens only on the first request, not on postbacks. Any exception, including
        /// int.Parse or Boolean.Parse failures on settings inside Search, goes to
        /// ProcessModuleLoadException.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            try
            {
                if (!IsPostBack)
                {
                    if (UserQuery != null)
                    {
                        // UserQuery returns " " for a blank parameter, so this trim is what sends
                        // blank searches to the empty-query message.
                        if (UserQuery.Trim() != string.Empty)
                        {
                            Search();
                        }
                        else
                        {
                            lblErrorMessage.Visible = true;
                            lblErrorMessage.Text = LocalizeString("EmptyQuery.Text");
                            return;
                        }
                    }
                    else
                    {
                        // The "showonsearch" setting defaults to "Y". Any value other than "N"
                        // means the module stays out of sight when no search was made.
                        bool boVisible = ((Settings["showonsearch"] != null && Settings["showonsearch"].ToString() != string.Empty) ? Settings["showonsearch"].ToString() : "Y") != "N";
                        if (boVisible)
                        {
                            if (IsEditable == false)
                            {
                                // For normal visitors the container is hidden. DisplayResults then
                                // returns at once because it checks ContainerControl.Visible.
                                ContainerControl.Visible = false;
                            }
                            else
                            {
                                // Editors see a notice instead of the hidden module, and the
                                // method returns without calling DisplayResults.
                                Skin.AddModuleMessage(this, LocalizeString("ModuleVisibleAdministrator.Text"),
                                                      ModuleMessage.ModuleMessageType.RedError);
                                return;
                            }
                        }
                    }
                    // Reached after a successful Search, or with no query when "showonsearch" is
                    // "N". In that second case _totalResultCount is 0 and the no-search message is
                    // shown.
                    DisplayResults();
                }
            }
            catch (Exception exc)
            {
                // Reports the failure through the platform's module-load handling rather than
                // letting it reach the page.
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        #endregion
        #region DataSource Members

        /// <summary>
        /// Builds the page-link rows: the current page as plain text, up to five earlier and up to
        /// five later pages as links. Each row's HTML has '&amp;' escaped for the markup.
        /// </summary>
        protected DataTable Paging
        {
            get
            {
                // Zero-based current page, rounding _startAt up. For example, _startAt 20 with 10
                // per page gives (20+9)/10 = 2, shown as page 3.
                int currentPage = (_startAt + _maxResults - 1) / _maxResults;
                var pagingResults = new DataTable();
                pagingResults.Columns.Add("html", typeof(string));

                DataRow dataRow = pagingResults.NewRow();

                // The current page is inactive, so PagingItemHtml renders it as a highlighted
                // label rather than a link.
                dataRow["html"] = PagingItemHtml(_startAt, currentPage + 1,
                                                 false).Replace("&", "&amp;");
                pagingResults.Rows.Add(dataRow);
                // Walks backwards and inserts each row at the front, so the earlier pages end up
                // in ascending order. From page index 2 this adds starts 10 and 0, labelled 2 and
                // 1.
                for (int j = currentPage - 1; j >= 0 && j >= currentPage - 5; j--)
                {
                    int i = j - currentPage;
                    DataRow pr = pagingResults.NewRow();
                    pr["html"] = PagingItemHtml(_startAt + _maxResults * i, j + 1, true).Replace("&", "&amp;");
                    pagingResults.Rows.InsertAt(pr, 0);
                }
                // PageCount is the last zero-based page index. With 45 hits and 10 per page it is
                // 4, so from index 2 the links are starts 30 and 40, labelled 4 and 5.
                for (int j = currentPage + 1; j <= PageCount && j <= currentPage + 5; j++)
                {
                    int i = j - currentPage;
                    DataRow pr = pagingResults.NewRow();
                    pr["html"] = PagingItemHtml(_startAt + _maxResults * i, j + 1,
                                                true).Replace("&", "&amp;");
                    pagingResults.Rows.Add(pr);
                }

                return pagingResults;
            }
        }

        /// <summary>
        /// Zero-based index of the last page. Integer division truncates toward zero, so 0 hits
        /// gives (−1)/10 = 0, and 45 hits at 10 per page gives 4.
        /// </summary>
        private int PageCount
        {
            get { return ((_totalResultCount - 1) / _maxResults); }
        }

        /// <summary>
        /// Offset of the first hit on the last page, for example 4 × 10 = 40. InitStartAt clamps
        /// out-of-range offsets to it.
        /// </summary>
        private int LastPageStartsAt
        {
            get { return (PageCount*_maxResults); }
        }

        protected DataTable Results
        {
            get { return (_results); }
        }

        #endregion

        #region Performing a Search

        /// <summary>
        /// Reads the module settings, finds the crawler's schedule item, resolves the index folders
        /// for the search scope, and opens them into one reader. It then parses and runs the query,
        /// filters the hits and fills _results for the current page. Problems with the index or the
        /// query set lblErrorMessage and return early.
        /// </summary>
        private void Search()
        {
            // "searchbyrole" must be exactly "Y" to turn on the permission filtering in
            // RemoveHits; any other value leaves it off.
            _searchByRole = (Settings["searchbyrole"] != null && Settings["searchbyrole"].ToString() != string.Empty)
                                ? Settings["searchbyrole"].ToString()
                                : "N";

            // These numeric settings go through int.Parse, so non-numeric text throws and ends up
            // in OnLoad's exception handler.
            _maxResults = (Settings["resultsperpage"] != null && Settings["resultsperpage"].ToString() != string.Empty)
                              ? int.Parse(Settings["resultsperpage"].ToString())
                              : 10;

            _maxTitleLength = (Settings["titlelength"] != null && Settings["titlelength"].ToString() != string.Empty)
                              ? int.Parse(Settings["titlelength"].ToString())
                              : 100;

            _maxFragmentsNumber = (Settings["fragmentsnumber"] != null &&
                                   Settings["fragmentsnumber"].ToString() != string.Empty)
                                      ? int.Parse(Settings["fragmentsnumber"].ToString())
                                      : 3;

            _hideFragments = (Settings["hidefragments"] != null && Settings["hidefragments"].ToString() != string.Empty)
                                 ? Settings["hidefragments"].ToString()
                                 : "N";

            _target = (Settings["target"] != null && Settings["target"].ToString() != string.Empty)
                          ? Settings["target"].ToString()
                          : "_self";

            // Start time for _duration, which covers everything up to the end of Search.
            var dStart = DateTime.Now;

            // try to get the crawler's scheduled item
            ScheduleItem objScheduleItem = SchedulingProvider.Instance().GetSchedule(
                "DotNetNuke.Professional.SearchCrawler.SearchSpider.SearchSpider, DotNetNuke.Professional.SearchCrawler", string.Empty);
            // Falls back to scanning every schedule item for the crawler type when the lookup with
            // an empty server name finds nothing; the first match is taken.
            if (objScheduleItem == null)
            {
                var arrScheduleItems = SchedulingProvider.Instance().GetSchedule();
                foreach (ScheduleItem si in arrScheduleItems.Cast<ScheduleItem>().Where(si => si.TypeFullName == "DotNetNuke.Professional.SearchCrawler.SearchSpider.SearchSpider, DotNetNuke.Professional.SearchCrawler"))
                {
                    objScheduleItem = si;
                    break;
                }
            }
            // Without the schedule item there is no index path or base-directory setting, so the
            // search cannot go on.
            if (objScheduleItem == null)
            {
                throw new Exception(
                    "SearchCrawler - No Scheduled Item Settings found. If you enabled \"Run on Servers\" scheduler attribute, " +
                    "make sure that the server name is the same as the one reported in the \"Host Name\" of the Host Settings section");
            }

            // Index physical path from scheduler
            string sPhysicalIndexPath = objScheduleItem.GetSetting("IndexPath");
            // "IndexPath" stays in its unmapped form as well, because the index folder classes
            // below take it as given.
            string sAbsoluteIndexPath = Server.MapPath(sPhysicalIndexPath);
            string[] sIndexBaseUris = null;

            // Index Base Directories Uri from scheduler
            int iCounter = 0;
            string sIndexBaseDirectories = objScheduleItem.GetSetting("IndexBaseDirectories");
            string sIndexBaseDirectoriesRootUrl = objScheduleItem.GetSetting("IndexBaseDirectoriesRootUrl");
            // Only the directories whose path contains "portals" (in any case) become searchable
            // URIs, and they are stored in their filtered order.
            if (!String.IsNullOrEmpty(sIndexBaseDirectories))
            {
                string[] arrIndexBaseDirs = EscapedString.Seperate(sIndexBaseDirectories).Where(d => d.ToLower().IndexOf("portals") >= 0).ToArray();
                sIndexBaseUris = new string[arrIndexBaseDirs.Count()];

                foreach (string indexBaseDir in arrIndexBaseDirs)
                {
                    // Cuts the path so it starts at "portals". For example, a directory ending in
                    // "\Portals\0\docs" becomes "Portals/0/docs" and is appended to the root URL
                    // after a "/".
                    string sAbsoluteIndexBaseDirectory = indexBaseDir.Substring(indexBaseDir.ToLower().IndexOf("portals"),
                                                                                    indexBaseDir.Length - indexBaseDir.ToLower().IndexOf("portals"));
                    string sIndexURI = sIndexBaseDirectoriesRootUrl + "/" + sAbsoluteIndexBaseDirectory.Replace("\\", "/");
                    sIndexBaseUris[iCounter] = sIndexURI;
                    iCounter++;
                }
            }

            // Index Base Portal Urls from database
            string[] sIndexBaseUrls = null;
            iCounter = 0;
            var ssrc = new SearchSpiderSettingsController();
            // Crawled site URLs stored by the spider settings controller become a second source of
            // base URIs.
            var lstUrls = ssrc.SelectUrl();
            if (lstUrls.Count > 0)
            {
                sIndexBaseUrls = new string[lstUrls.Count];
                foreach (SearchSpiderSettingsInfoUrl itemUrl in lstUrls)
                {
                    sIndexBaseUrls[iCounter] = itemUrl.Url;
                    iCounter++;
                }
            }

            // Index Base Uris
            string[] sIndexBaseUriAll;
            // Joins the directory-based URIs and the stored URLs into one array, directories
            // first. If both are missing the result is an empty array, not null.
            if (sIndexBaseUris != null && sIndexBaseUrls != null)
            {
                sIndexBaseUriAll = new string[sIndexBaseUris.Length + sIndexBaseUrls.Length];
                Array.Copy(sIndexBaseUris, 0, sIndexBaseUriAll, 0, sIndexBaseUris.Length);
                Array.Copy(sIndexBaseUrls, 0, sIndexBaseUriAll, sIndexBaseUris.Length, sIndexBaseUrls.Length);
            }
            else if (sIndexBaseUris != null)
            {
                sIndexBaseUriAll = new string[sIndexBaseUris.Length];
                Array.Copy(sIndexBaseUris, 0, sIndexBaseUriAll, 0, sIndexBaseUris.Length);
            }
            else if (sIndexBaseUrls != null)
            {
                sIndexBaseUriAll = new string[sIndexBaseUrls.Length];
                Array.Copy(sIndexBaseUrls, 0, sIndexBaseUriAll, 0, sIndexBaseUrls.Length);
            }
            else
            {
                sIndexBaseUriAll = new string[0];
            }
            // Is Document Library indexing enabled? DotNetNuke.Professional.DocumentLibrary
            bool boEnableDL = (!String.IsNullOrEmpty(objScheduleItem.GetSetting("IndexEnableDL")) &&
                               Boolean.Parse(objScheduleItem.GetSetting("IndexEnableDL")));
            // Set later only if a "documentlibrary.out" index is actually found. It then turns on
            // Document Library security in RemoveHits.
            bool boIsDocumentLibraryImplemented = false;
            if (boEnableDL)
            {
                // The literal "DocumentLibrary" entry stands for the Document Library index and is
                // recognised by name in the loops below.
                Array.Resize(ref sIndexBaseUriAll, (sIndexBaseUriAll.Length) + 1);
                sIndexBaseUriAll[sIndexBaseUriAll.Length - 1] = "DocumentLibrary";
            }
            // initialize array of selected base Uris
            string[] sSelectedBaseUris = new string[sIndexBaseUriAll.Length];
            // The array has the full length, and matches fill it from the front, so any slots left
            // over stay null and are skipped later.
            if ((string)Settings["searchscope"] != null)
            {
                // "searchscope" is a comma-separated list of base URIs, compared with the
                // candidates case-insensitively.
                string[] boSelectedBaseUris = ((string)Settings["searchscope"]).Split(',');

                iCounter = 0;
                foreach (string indexBaseUri in sIndexBaseUriAll.Where(indexBaseUri => boSelectedBaseUris.Any(selectedBaseUri => indexBaseUri.ToLower() == selectedBaseUri.ToLower())))
                {
                    sSelectedBaseUris[iCounter] = indexBaseUri;
                    iCounter++;
                }
                // if none of the selected base Uris matched then assign all
                if (iCounter == 0)
                {
                    // If the saved scope matches none of the current URIs, the search falls back
                    // to every known URI rather than to nothing.
                    sSelectedBaseUris = sIndexBaseUriAll;
                }
            }
            else
            {
                sSelectedBaseUris = sIndexBaseUriAll.Where(u => u.Equals(Globals.AddHTTP(PortalSettings.DefaultPortalAlias), StringComparison.InvariantCultureIgnoreCase) || u.Equals("DocumentLibrary")).ToArray();
            }
            // initialize array of base directories
            var arrIndexDirectories = new string[sSelectedBaseUris.Count()];
            // Each selected URI is mapped to the name of its index folder, ending in ".out". Null
            // slots from the scope matching are skipped.
            iCounter = 0;
            foreach (string sIndexBaseUri in sSelectedBaseUris.Where(sIndexBaseUri => sIndexBaseUri != null))
            {
                if (boEnableDL && sIndexBaseUri.ToLower() == "documentlibrary")
                {
                    // The "DocumentLibrary" entry is handled specially only when Document Library
                    // indexing is enabled; otherwise it is treated like a URL.
                    arrIndexDirectories[iCounter] = ((IndexFolder)new DocumentLibraryIndexFolder(sPhysicalIndexPath)).FolderPath() + ".out";
                }
                else
                {
                    // Base URIs without a scheme get the current request's scheme before the
                    // URL-based folder name is derived.
                    string sUri = ((!sIndexBaseUri.StartsWith("http://")) && (!sIndexBaseUri.StartsWith("https://"))) ? (Request.Url.Scheme + "://" + sIndexBaseUri) : sIndexBaseUri;
                    string sFolderPath = ((IndexFolder)new UrlIndexFolder(sPhysicalIndexPath, sUri)).FolderPath();

                    arrIndexDirectories[iCounter] = sFolderPath + ".out";
                }
                iCounter++;
            }

            // A missing index root means the crawler has not produced anything yet, so the
            // not-found message is shown.
            if (!Directory.Exists(sAbsoluteIndexPath))
            {
                lblErrorMessage.Visible = true;
                lblErrorMessage.Text = LocalizeString("NoIndexFound.Text");
                return;
            }
            // Collects the full on-disk paths of the matching index folders to open.
            var hitId = new ArrayList();
            //Get directory of index
            string[] sIndexDirectories = Directory.GetDirectories(sAbsoluteIndexPath, "*.out");
            // For each wanted folder, only the first folder on disk whose path ends with the
            // URL-decoded name (ignoring case) is taken.
            foreach (string sDirectory in arrIndexDirectories.Where(sDirectory => sDirectory != null))
            {
                foreach (string t in sIndexDirectories)
                {
                    if (t.ToLower().EndsWith(Server.UrlDecode(sDirectory).ToLower()))
                    {
                        // check if it is document library
                        hitId.Add(t);
                        // Both branches stop at the first match; this one also marks the Document
                        // Library index as present for RemoveHits.
                        if (t.ToLower().EndsWith("documentlibrary.out"))
                        {
                            boIsDocumentLibraryImplemented = true;
                            break;
                        }
                        break;
                    }
                }
            }

            // if no index found no results can be shown, no need to perform further actions
            if (hitId.Count == 0)
            {
                lblErrorMessage.Visible = true;
                lblErrorMessage.Text = LocalizeString("NoIndexFound.Text");
                return;
            }

            //Declare Array Searchable Index
            var ss = new Lucene.Net.Index.IndexReader[hitId.Count];
            // Opens each folder separately. One that fails is logged and leaves a null slot, so a
            // single bad index does not stop the search.
            int icounter = 0;
            foreach (string sIndex in hitId)
            {
                try
                {
                    Lucene.Net.Store.Directory dd = FSDirectory.Open(new System.IO.DirectoryInfo(sIndex));
                    ss[icounter] = Lucene.Net.Index.DirectoryReader.Open(dd);
                }
                catch (Exception ex)
                {
                    DorvatorLog.Error(ex);
                }
                icounter++;
            }
            // Drops the slots that failed to open. If none opened, the not-found message is shown
            // as before.
            ss = Array.FindAll(ss, s => s != null);
            if(ss.Length == 0)
            {
                lblErrorMessage.Visible = true;
                lblErrorMessage.Text = LocalizeString("NoIndexFound.Text");
                return;
            }
            //Create Search Class
            using var reader = new Lucene.Net.Index.MultiReader(ss);
            // The MultiReader, declared with using, joins all opened indexes so one searcher
            // covers them; it is disposed when Search returns by any path.
            var searcher = new IndexSearcher(reader);
            Query query;
            try
            {
                // The query is matched against the text, title and meta fields with the standard
                // analyzer of Lucene 4.8.
                var parser = new MultiFieldQueryParser(Version.LUCENE_48, new[] { "text", "title", "meta" }, new StandardAnalyzer(Version.LUCENE_48));
                query = parser.Parse(UserQuery);
            }
            catch (ParseException)
            {
                // Lucene query syntax errors, such as an unbalanced quote, give a friendly message
                // instead of an exception.
                lblErrorMessage.Visible = true;
                lblErrorMessage.Text = LocalizeString("InvalidQuerySyntax.Text");
                return;
            }

            //---
            //Result have 6 column: title, relevance, thumbnail, sample, path, target
            _results.Columns.Add("title", typeof (string));
            // The repeater binds to these column names, and every row fills all six.
            _results.Columns.Add("relevance", typeof (string));
            _results.Columns.Add("thumbnail", typeof(string));
            _results.Columns.Add("sample", typeof (string));
            _results.Columns.Add("path", typeof (string));
            _results.Columns.Add("target", typeof(string));

            // Stays null if the search throws, in which case no rows are added and
            // _totalResultCount stays 0.
            TopDocs hits = null;
            try
            {
                // Asks for every document in the combined index so filtering and paging can work
                // over the whole hit list. Math.Max keeps the count at least 1 for an empty index.
                hits = searcher.Search(query, Math.Max(1, searcher.IndexReader.MaxDoc));
            }
            catch (Exception ex)
            {
                DorvatorLog.Error(ex);
            }
            if (hits != null)
            {
                var ids = new ArrayList();
                // ids holds positions into hits.ScoreDocs in score order; RemoveHits removes
                // positions from it in place.
                for (int j = 0; j < hits.ScoreDocs.Length; j++)
                {
                    ids.Add(j);
                }
                RemoveHits(searcher, hits, ids, boIsDocumentLibraryImplemented, (_searchByRole == "Y"));
                //ids.Count is count after remove invalid hits
                _totalResultCount = ids.Count;
                // The start offset is worked out only after filtering, because its clamping
                // depends on _totalResultCount.
                _startAt = InitStartAt();
                // Last index, exclusive. With 45 filtered hits, start 40 and 10 per page, it is
                // min(45, 50) = 45, so rows 40–44 are built.
                int endAt = SmallerOf(_totalResultCount, _maxResults + _startAt);
                //Create highlighter
                var highlighter = new Highlighter(new SimpleHTMLFormatter(), new SimpleHTMLEncoder(), new QueryScorer(query));

                for (int index = _startAt; index < endAt; index++)
                {
                    // Goes through ids so that filtered-out hits are skipped while the score order
                    // is kept.
                    Document doc = searcher.Doc(hits.ScoreDocs[(int)ids[index]].Doc);
                    DataRow row = _results.NewRow();

                    // Titles are cut to _maxTitleLength characters before URL decoding, so the
                    // shown length can be shorter than the setting.
                    row["title"] = ((doc.Get("title").Length) > _maxTitleLength)
                                       ? HttpUtility.UrlDecode(doc.Get("title").Substring(0, _maxTitleLength))
                                       : HttpUtility.UrlDecode(doc.Get("title"));
                  
                        // The Lucene score is scaled by 1000 and rounded. A score of 0.4567 is
                        // shown as 457 after the localized label and a non-breaking space.
                        row["relevance"] = LocalizeString("Relevance.Text") + "&nbsp;" +
                                       Math.Round(hits.ScoreDocs[(int)ids[index]].Score * 1000);
                    
                        
                    try
                    {
                        // Built only to test whether the stored path is an absolute URI; on
                        // failure control goes to the catch below.
                        new Uri(doc.Get("path"));
                        row["path"] = doc.Get("path").Replace("'", "%27");
                        // An absolute URI with a non-HTTP scheme gets the request scheme put in
                        // front of the whole path.
                        if ((!doc.Get("path").ToLower().StartsWith("http://")) && (!doc.Get("path").ToLower().StartsWith("https://")))
                        {
                            row["path"] = Request.Url.Scheme + "://" + row["path"];
                        }
                    }
                    catch
                    {
                        try
                        {
                            // A relative path becomes absolute under the request scheme. A path
                            // that starts with http(s) but did not parse gets no link.
                            if ((!doc.Get("path").StartsWith("http://")) && (!doc.Get("path").StartsWith("https://")))
                            {
                                string path = Request.Url.Scheme + "://" + (doc.Get("path"));
                                var uri = new Uri(path);
                                row["path"] = uri.AbsoluteUri.Replace("'", "%27");
                            }
                            else
                            {
                                row["path"] = string.Empty;
                            }
                        }
                        catch
                        {
                            row["path"] = string.Empty;
                        }
                    }
                    // Escapes '&' because the path goes into HTML markup.
                    row["path"] = row["path"].ToString().Replace("&", "&amp;");
                    row["target"] = _target;
                    // Empty unless the document is a Document Library picture; any failure
                    // building the thumbnail is logged and leaves it empty.
                    row["thumbnail"] = string.Empty;
                    try
                    {
                        // Only Document Library entries carry a "folderid" field; the Library's
                        // own IsPicture decides whether a thumbnail applies.
                        if (doc.GetField("folderid") != null)
                        {
                            if (
                                (bool)DynaInvoke.InvokeMethod(DocumentLibraryAssemblyPath, "Security", "IsPicture",
                                                              doc.Get("title")))
                            {
                                object objDocumentLibraryInfoDocument =
                                    DynaInvoke.InvokeMethod(DocumentLibraryAssemblyPath, "DocumentLibraryController",
                                                            "SelectDocumentByDocumentName", doc.Get("title"),
                                                            int.Parse(doc.Get("folderid")));
                                // The thumbnail URL is built from the file-download path:
                                // everything before "FileDownloader/FileDownloaderPage.aspx" plus
                                // the thumbnail page with the URL-encoded document id, size
                                // 125×125. A path without that segment makes Substring throw, and
                                // the catch handles it.
                                row["thumbnail"] = (row["path"].ToString().Substring(0,
                                                                                     row["path"].ToString().IndexOf(
                                                                                         "FileDownloader/FileDownloaderPage.aspx")) +
                                                    "Thumbnails/GetThumbnailPage.aspx?did=" +
                                                    DynaInvoke.InvokeMethod(DocumentLibraryAssemblyPath, "Security",
                                                                            "URLEncode",
                                                                            DynaInvoke.GetProperty(
                                                                                DocumentLibraryAssemblyPath,
                                                                                "DocumentLibraryInfoDocument",
                                                                                objDocumentLibraryInfoDocument,
                                                                                "DocumentId").ToString()) + "") + "&width=125&height=125";
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        DorvatorLog.Error(ex);
                    }
                    //----
                    // If [Hide Fragment(s)], put '&nbsp;' to field sample
                    if (_hideFragments == "Y")
                    {
                        // A non-breaking space keeps the sample cell from being empty when
                        // fragments are turned off.
                        row["sample"] = "&nbsp;";
                    }
                    else
                    {
                        //---
                        // sTextData is obtained from field 'text' of index
                        string sTextData = doc.Get("text");
                        // Document Library entries without stored text fall back to their "meta"
                        // field for the sample.
                        if (string.IsNullOrEmpty(sTextData))
                        {
                            try
                            {
                                if (doc.GetField("folderid") != null && doc.Get("meta") != null)
                                {
                                    sTextData = doc.Get("meta");
                                }
                            }
                            catch (Exception ex)
                            {
                                DorvatorLog.Error(ex);
                            }
                        }
                        if (string.IsNullOrEmpty(sTextData))
                        {
                            sTextData = string.Empty;
                        }
                        //---
                        string fragment = string.Empty;
                        // Joins the highlighted fragments and marks text that was left out.
                        const string defaultFragSeparator = "...";
                        // The text is tokenized again with the same analyzer as the query, so the
                        // highlighter can find the query terms in it.
                        TokenStream ts = (new StandardAnalyzer(Version.LUCENE_48)).GetTokenStream("text", new System.IO.StringReader(sTextData));

                        try
                        {
                            // Returns up to _maxFragmentsNumber best-scoring passages with terms
                            // marked. A failure is logged and leaves the fragment empty, so the
                            // regex route below is used.
                            fragment = highlighter.GetBestFragments(ts, sTextData, _maxFragmentsNumber, defaultFragSeparator);
                        }
                        catch (Exception ex)
                        {
                            DorvatorLog.Error(ex);
                        }
                        // If fragment containing all highlighted terms are found
                        if (fragment != string.Empty)
                        {
                            // Turns the highlighter's <B> tags into <strong>.
                            fragment = fragment.Replace("<B>", "<strong>");
                            fragment = fragment.Replace("</B>", "</strong>");
                            row["sample"] = fragment;
                        }
                        else
                        {
                            // If fragment containing all highlighted terms are not found, fragment(s) are built
                            // with a different way: terms are highlighted one at the time instead of all together
                            try
                            {
                                // Removes the wildcard, fuzzy and boost operators so they do not
                                // reach the regex as literal characters.
                                string input = UserQuery;
                                input = input.Replace("*", "");
                                input = input.Replace("~", "");
                                input = input.Replace("^", "");
                                string[] words = input.Split(' ');
                                // Builds one alternative per space-separated word: the word at a
                                // word boundary followed by up to ten short word or whitespace
                                // runs. For "search crawler" this gives
                                // "(\bsearch(...){0,10})|(\bcrawler(...){0,10})"; Regex.Escape
                                // keeps words such as "c++" literal.
                                string f = words.Aggregate("", (current, t) => current + ("(\\b" + Regex.Escape(t) + "(.(\\w{0,50}\\w+|\\s+)){0,10})|"));
                                f = f.TrimEnd('|');
                                var regEx = new Regex(f, RegexOptions.IgnoreCase);
                                // Only the first match in the text is used.
                                Match match = regEx.Match(sTextData);
                                GroupCollection groups = match.Groups;
                                // Every non-empty group of that one match, group 0 (the whole
                                // match) included, is HTML-encoded and appended with "...".
                                foreach (Capture c in groups.Cast<Capture>().Where(c => c.Value != string.Empty))
                                {
                                    fragment += HttpUtility.HtmlEncode(c.Value) + "...";
                                }
                                // Removes the trailing "..." left by the loop.
                                fragment = fragment.TrimEnd('.');
                                fragment = fragment.Replace("<B>", "<strong>");
                                fragment = fragment.Replace("</B>", "</strong>");
                                row["sample"] = fragment;
                            }
                            catch
                            {
                                // Any regex or encoding failure leaves the sample empty rather
                                // than failing the row.
                                row["sample"] = string.Empty;
                            }
                        }
                    }

                    _results.Rows.Add(row);
                }
            }

            // Closes the combined reader and through it the per-folder readers.
            searcher.IndexReader.Dispose();

            _duration = DateTime.Now - dStart;

            // Bounds of the page as shown to the user. With start 40, 10 per page and 45 hits the
            // summary reads 41 to 45.
            _fromItem = _startAt + 1;
            _toItem = SmallerOf(_startAt + _maxResults, _totalResultCount);
        }

        #endregion

        #region Filter results

        /// <summary>
        /// Removes from oHitsIdsArray the hit positions the current user may not see. It applies
        /// Document Library folder security, page and file permission checks when role filtering is
        /// on and the user is not a superuser, and the "language" query filter. Each check can
        /// remove a hit and skip the rest for it; any exception in the security checks also removes
        /// it.
        /// </summary>
        private void RemoveHits(IndexSearcher searcher, TopDocs hits, IList oHitsIdsArray, bool filterResultsByDocumentLibrarySecurity, bool bFilterResultsByRole)
        {
            // Positions are gathered first and removed after the loop, so the indexes the for loop
            // walks are not shifted during iteration.
            var hitsToRemove = new ArrayList();
            // Cache of folder id to view permission, so each Document Library folder is checked
            // only once per search.
            var htFolderId = new Hashtable();
            var pac = new PortalAliasController();
            PortalAliasCollection pacPortal = pac.GetPortalAliasByPortalID(PortalId);
            // Pulls the tab id from either the query-string form "tabid=…" or the path form
            // "/tabid/…".
            var patternAddedPages = new Regex(@"tabid=(?<id>\d*[^&])|/tabid/(?<id>\d*[^/])", RegexOptions.Singleline | RegexOptions.IgnoreCase);

            // Pulls the control key, in query-string or path form, used below to tell edit pages
            // apart.
            var patternAddedPages2 = new Regex(@"ctl=(?<ctl>\w*[^&])|/ctl/(?<ctl>\w*[^/])", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            var tctl = new TabController();
            // Filled only when Document Library security applies, and read only inside that same
            // branch.
            IList<int> allowed = null;

            if (filterResultsByDocumentLibrarySecurity)
            {
                // Folder ids of the current portal, collected through the Document Library's
                // SelectFolderAll and the FolderId property of each folder.
                allowed = (((ArrayList)DynaInvoke.InvokeMethod(DocumentLibraryAssemblyPath, "DocumentLibraryController", "SelectFolderAll", false, PortalId)).Cast<object>().Select(folder => (int)DynaInvoke.GetProperty(DocumentLibraryAssemblyPath, "DocumentLibraryInfoFolder", folder, "FolderId")).ToList());
            }


            for (int index = 0; index < oHitsIdsArray.Count; index++)
            {
                var doc = searcher.Doc(hits.ScoreDocs[(int)oHitsIdsArray[index]].Doc);
                string path = doc.Get("path");

                // The portal alias this hit's URL belongs to, or null. The page check and the
                // language filter run only when it is found.
                PortalAliasInfo pai = GetPortalAliasInfoByUrl(path, pacPortal);

                // Filter absent role, restricted page, restricted HTML Document and restricted Document Library

                // check security of document library
                if (filterResultsByDocumentLibrarySecurity)
                {
                    try
                    {
                        string sFolderId = doc.Get("folderid");
                        if (!String.IsNullOrEmpty(sFolderId))
                        {
                            int iFolderId;
                            // A non-numeric id leaves 0, which is then tested against the allowed
                            // folders like any other id.
                            int.TryParse(sFolderId, out iFolderId);

                            // if folder id  belongs to another portal, you cannot see it
                            if (!allowed.Contains(iFolderId))
                            {
                                hitsToRemove.Add((int)oHitsIdsArray[index]);
                                continue;
                            }

                            // Looks the document up by file name, falling back to the title when
                            // the index has no "filename" field.
                            string sFileName = doc.Get("filename");
                            if (string.IsNullOrEmpty(sFileName))
                            {
                                sFileName = doc.Get("title");
                            }

                            object objDocumentLibraryInfoDocument = DynaInvoke.InvokeMethod(DocumentLibraryAssemblyPath, "DocumentLibraryController", "SelectDocumentByDocumentName", sFileName, iFolderId);
                            if (objDocumentLibraryInfoDocument != null)
                            {


                                // Cleared when the cached result for this folder already allows
                                // viewing.
                                bool boCheckSecurity = true;
                                // optimization, remember already checked folders
                                if (htFolderId[iFolderId] != null)
                                {
                                    if (!((bool)htFolderId[iFolderId]))
                                    {
                                        hitsToRemove.Add((int)oHitsIdsArray[index]);
                                        continue;
                                    }
                                    else
                                    {
                                        boCheckSecurity = false;
                                    }
                                }

                                if (boCheckSecurity) 
                                {
                                    // Loads the folder for the current user. A null result means
                                    // no access, and the hit is removed.
                                    object objDocumentLibraryInfoFolder = DynaInvoke.InvokeMethod(DocumentLibraryAssemblyPath, "DocumentLibraryController", "SelectFolder", iFolderId, UserId);
                                    if (objDocumentLibraryInfoFolder != null)
                                    {
                                        // The Library's Security properties are set to the current
                                        // user before GetUserFolderSecurity is called, which needs
                                        // them.
                                        DynaInvoke.SetProperty(DocumentLibraryAssemblyPath, "Security", "UserId", UserId);
                                        DynaInvoke.SetProperty(DocumentLibraryAssemblyPath, "Security", "UserIsSuperUser", UserInfo.IsSuperUser);
                                        DynaInvoke.SetProperty(DocumentLibraryAssemblyPath, "Security", "UserRoles", UserInfo.Roles);
                                        DynaInvoke.SetProperty(DocumentLibraryAssemblyPath, "Security", "UserIsAuthenticated", Request.IsAuthenticated);
                                        DynaInvoke.SetProperty(DocumentLibraryAssemblyPath, "Security", "UserAdministratorRoleName", PortalSettings.AdministratorRoleName);

                                        var docFolderSecurity = (Hashtable)DynaInvoke.InvokeMethod(DocumentLibraryAssemblyPath, "Security", "GetUserFolderSecurity", iFolderId);
                                        if (docFolderSecurity != null)
                                        {
                                            // The "view" result is cached for this folder whether
                                            // it allows or denies.
                                            htFolderId[iFolderId] = (bool)docFolderSecurity["view"];
                                            if (!(bool)docFolderSecurity["view"])
                                            {
                                                hitsToRemove.Add((int)oHitsIdsArray[index]);
                                                continue;
                                            }
                                        }
                                        else
                                        {
                                            // A missing security table counts as denied and is
                                            // cached that way too.
                                            htFolderId[iFolderId] = false;
                                            hitsToRemove.Add((int)oHitsIdsArray[index]);
                                            continue;
                                        }
                                    }
                                    else
                                    {
                                        hitsToRemove.Add((int)oHitsIdsArray[index]);
                                        continue;
                                    }
                                }
                            }
                            else
                            {
                                hitsToRemove.Add((int)oHitsIdsArray[index]);
                                continue;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure in the Document Library checks removes the hit.
                        DorvatorLog.Error(ex);
                        hitsToRemove.Add((int)oHitsIdsArray[index]);
                        continue;
                    }
                }

            // Superusers bypass all page and file permission checks.
            if (bFilterResultsByRole && !UserInfo.IsSuperUser)
                {
                    try
                    {
                        // check document folders and documents security
                        // if uploaded on multi portal link Documents of other portals
                        if (!path.StartsWith("http://") && !path.StartsWith("https://") && path.ToLower().Contains("portals/"))
                        {
                            // Relative paths under "portals/" are uploaded files; they are denied
                            // unless every step below proves the folder can be viewed.
                            bool boFolderDenied = true;
                            // Hits whose alias resolves to another portal, or to none, skip this
                            // file check.
                            PortalAliasInfo paiDoc = FindPortalAliasFromUrl(path);

                            if (paiDoc != null && paiDoc.PortalID == PortalId)
                            {
                                var pc = new PortalController();
                                PortalInfo pi = pc.GetPortal(paiDoc.PortalID);
                                if (pi != null)
                                {
                                    // The home directory must occur after position 0 in the path;
                                    // otherwise the folder stays denied.
                                    int iPortalIndPos = path.ToLower().IndexOf(pi.HomeDirectory.ToLower());
                                    if (iPortalIndPos > 0)
                                    {
                                        string sPortalNewPath = path.Substring(iPortalIndPos + pi.HomeDirectory.Length);
                                        // GetDirectoryName returns a leading backslash when the
                                        // part after the home directory starts with a separator,
                                        // which is stripped before the folder lookup.
                                        string sPortalNewDir = System.IO.Path.GetDirectoryName(sPortalNewPath);
                                        if (!string.IsNullOrEmpty(sPortalNewDir))
                                        {
                                            if (sPortalNewDir.StartsWith("\\"))
                                            {
                                                sPortalNewDir = sPortalNewDir.Substring(1);
                                            }

                                            // Visible only if the folder exists and
                                            // FolderPermissionController grants view permission.
                                            IFolderInfo folder = FolderManager.Instance.GetFolder(paiDoc.PortalID, sPortalNewDir);
                                            if (folder != null && FolderPermissionController.CanViewFolder(folder as FolderInfo))
                                            {
                                                boFolderDenied = false;
                                            }
                                        }
                                    }
                                }
                                if (boFolderDenied)
                                {
                                    hitsToRemove.Add((int)oHitsIdsArray[index]);
                                    continue;
                                }
                            }

                        }
                        // Page-level checks apply only to URLs that matched one of this portal's
                        // aliases.
                        if (pai != null)
                        {
                            // Stays −1 when the URL has no tab id.
                            int tabId = -1;
                            // The tab id is read from the URL after UrlRewriter.RewriteUrl.
                            // Because new Uri throws on a relative path, such a hit goes to the
                            // catch and is removed.
                            Match matches = patternAddedPages.Match(UrlRewriter.RewriteUrl(new Uri(path)));
                            

                            if (matches.Groups["id"] != null && !String.IsNullOrEmpty(matches.Groups["id"].Value))
                            {
                                tabId = int.Parse(matches.Groups["id"].Value);
                            }

                            // A URL with no tab id, or whose tab is not found, keeps the hit.
                            TabInfo ti = tctl.GetTab(tabId, PortalId, true);
                            if (ti != null)
                            {
                                if (TabPermissionController.CanViewPage(ti))
                                {
                                    var sCTLvalue = "";
                                    // The control key is matched on the stored path, not the
                                    // rewritten one.
                                    Match matches2 = patternAddedPages2.Match(path);
                                    if (matches2.Groups["ctl"] != null)
                                    {
                                        sCTLvalue = matches2.Groups["ctl"].Value;
                                    }

                                    // Pages opened with ctl=edit also need admin rights on the
                                    // tab.
                                    if (sCTLvalue.ToLower() == "edit" && !TabPermissionController.CanAdminPage(ti))
                                    {
                                        hitsToRemove.Add((int)oHitsIdsArray[index]);
                                        continue;
                                    }
                                }
                                else
                                {
                                    hitsToRemove.Add((int)oHitsIdsArray[index]);
                                    continue;
                                }
                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        DorvatorLog.Error(ex);
                        hitsToRemove.Add((int)oHitsIdsArray[index]);
                        continue;
                    }
                }

                // Filter by language
                if (pai != null && !String.IsNullOrEmpty(Request.QueryString["language"]))
                {
                    // Only applies when the request names a language; the comparison is exact and
                    // case-sensitive.
                    string requestLanguage = Request.QueryString["language"];
                    string urlLanguage = GetLanguageFromUrl(path);

                    if (requestLanguage != urlLanguage)
                    {
                        hitsToRemove.Add((int)oHitsIdsArray[index]);
                        continue;
                    }
                }
            }
            // ArrayList.Remove drops the first equal boxed value. Because the positions in the
            // list are unique, each stored position removes exactly its own hit.
            foreach (int iHitToRemove in hitsToRemove)
            {
                oHitsIdsArray.Remove(iHitToRemove);
            }
        }

        /// <summary>
        /// Returns the locale code whose key matches a dash-containing segment of the URL, or the
        /// portal's default language.
        /// </summary>
        private string GetLanguageFromUrl(string url)
        {
            var urlLanguageCode = string.Empty;

            var locales = LocaleController.Instance.GetLocales(PortalId);
            // With a single locale the URL carries no language segment, so the default is used.
            if (locales.Count > 1)
            {
                string[] urlParts = url.Split('/');

                // try url with culturecodepart
                foreach (var culturePart in urlParts.Where(culturePart => culturePart.IndexOf("-") > -1))
                {
                    // The break leaves only the inner loop, so when several segments match, the
                    // last one wins.
                    foreach (var locale in locales.Where(locale => locale.Key.ToLower().Equals(culturePart.ToLower())))
                    {
                        urlLanguageCode = locale.Value.Code;
                        break;
                    }
                }
            }

            if (string.IsNullOrEmpty(urlLanguageCode))
            {
                urlLanguageCode = PortalSettings.DefaultLanguage;
            }

            return urlLanguageCode;
        }

        /// <summary>
        /// The current url only contains the alias for the requested url. All Portals that are not requested, are no part
        /// of it and therefore the portal cannot be found. We need to remove segments of the url (because we do not know
        /// how many languages are defined) until we have successfully loked up the portal
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        private static PortalAliasInfo FindPortalAliasFromUrl(string url)
        {
            PortalAliasInfo pai;
            string workUrl = url;
            do
            {
                pai = PortalAliasController.GetPortalAliasInfo(workUrl);
                if (pai != null)
                {
                    break;
                }

                // Drops the last segment and tries again. "site/en/Portals/0/a.pdf" is tried as
                // "site/en/Portals/0", then "site/en/Portals" and so on.
                int lastIDX = workUrl.LastIndexOf('/');
                // When no slash is left past the first character, the string becomes empty and the
                // loop stops, returning null.
                workUrl = lastIDX > 1 ? workUrl.Substring(0, lastIDX) : "";
            }
            while (workUrl.Length > 0);

            return pai;
        }

        private static PortalAliasInfo GetPortalAliasInfoByUrl(string url, PortalAliasCollection portalAliasCollection)
        {
            // Starting at int.MinValue makes the first alias that matches the prefix win.
            int iLength = int.MinValue;
            PortalAliasInfo paiFound = null;

            var regAlias = new Regex(@"(?:&|\?)alias=(?<alias>[^&]+)", RegexOptions.Singleline | RegexOptions.IgnoreCase);

            foreach (PortalAliasInfo pai in portalAliasCollection.Values)
            {
                Match matches = regAlias.Match(url.ToLower());
                // The "alias" group always exists, so a URL without the parameter simply has an
                // empty value that does not equal a real alias.
                if (matches.Groups["alias"] != null && pai.HTTPAlias.ToLower() == matches.Groups["alias"].Value.ToLower())
                {
                    return pai;
                }
                if (url.ToLower().StartsWith("http://" + pai.HTTPAlias) || url.ToLower().StartsWith("https://" + pai.HTTPAlias))
                {
                    if (pai.HTTPAlias.Length > iLength)
                    {
                        iLength = pai.HTTPAlias.Length;
                        paiFound = pai;
                    }
                }
            }
            return paiFound;
        }

        #endregion



        #region UI Rendering

        private static int SmallerOf(int first, int second)
        {
            return (first < second) ? first : second;
        }

        /// <summary>
        /// Renders one paging item: a link to offset start when active, or the current page number
        /// as a highlighted label. Paging escapes the '&amp;' afterwards.
        /// </summary>
        private string PagingItemHtml(int start, int number, bool active)
        {
            if (active)
            {
                string sAddedString = string.Empty;
                // Keeps the user on the SearchResults control when paging, if the current request
                // used it.
                if (Request.QueryString["ctl"] != null && Request.QueryString["ctl"].ToLower() == "searchresults")
                {
                    sAddedString = "&ctl=SearchResults";
                }
                // Without friendly URLs the NavigateURL result is joined to the parameters with
                // '&'; with them, with '?'.
                if (!Host.UseFriendlyUrls)
                {
                    return string.Format("<a class=\"scrPage\" href=\"{0}&search={1}&scp={2}{3}\">{4}</a>",
                                         Globals.NavigateURL(TabId), Server.UrlEncode(UserQuery), start, sAddedString, number);
                }
                return string.Format("<a class=\"scrPage\" href=\"{0}?search={1}&scp={2}{3}\">{4}</a>",
                                         Globals.NavigateURL(TabId), Server.UrlEncode(UserQuery), start, sAddedString, number);
            }
            // The current page is shown as text, not as a link.
            return string.Format("<strong class=\"scrPage scrActive\">{0}</strong>", number);
        }
        #endregion

        #region General
        /// <summary>
        /// Reads the "scp" offset parameter. A missing, non-numeric or negative value gives 0, and
        /// an offset at or past the last hit snaps to the start of the last page.
        /// </summary>
        private int InitStartAt()
        {
            int iStartAt;
            if (!int.TryParse(Request.Params["scp"], NumberStyles.Integer, CultureInfo.InvariantCulture, out iStartAt))
            {
                return 0;
            }
            if (iStartAt < 0)
            {
                return 0;
            }
            // With 45 hits and 10 per page, scp=60 becomes 40, while scp=20 stays 20.
            return (iStartAt < (_totalResultCount - 1)) ? iStartAt : LastPageStartsAt;
        }

        private void DisplayResults()
        {
            // Nothing is rendered when OnLoad has hidden the container.
            if (!ContainerControl.Visible) return;
            if (_totalResultCount > 0)
            {
                // Binds the result and page-link repeaters; both run only when at least one
                // filtered hit exists.
                rptResults.DataBind();
                rptResultsNavigation.DataBind();

                // The summary format takes the first and last item numbers, the total, the
                // HTML-encoded query and the elapsed seconds rounded to two places.
                lblHeaderSummary.Text = string.Format(LocalizeString("SummaryResults.Text"), _fromItem, _toItem,
                                                      _totalResultCount, Server.HtmlEncode(UserQuery), Math.Round(_duration.TotalSeconds, 2));

            }
            else
            {
                // A null query (no search made) gets the no-search text; a real query with no
                // visible hits gets the no-results text, with the query HTML-encoded.
                lblMessage.Text = string.IsNullOrEmpty(UserQuery) ? LocalizeString("SummaryNoSearch.Text") : string.Format(LocalizeString("SummaryNoResults.Text"), Server.HtmlEncode(UserQuery));
                lblMessage.Visible = true;
            }
        }

        #endregion
    }
}
