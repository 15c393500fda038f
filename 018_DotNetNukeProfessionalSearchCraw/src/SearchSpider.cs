/*
 * Runs as a scheduled job that builds Lucene search indexes in three passes: files under
 * configured portal directories, each active crawl URL through a Spider, and, when enabled, the
 * Document Library files of every portal. DoWork hands the work to SpiderThread on a separate
 * thread and waits for it. SpiderThread reads every setting from the schedule history item, builds
 * the list of excluded extensions, and opens an IndexWriter in create mode for each target unless
 * a write.lock file is already there. Per-file helpers choose a text extractor by extension and
 * add a Lucene document with text, path, title and meta fields. After a writer is disposed and its
 * pass succeeded, the index is verified and copied into a sibling folder whose name ends in
 * ".out"; progress and errors go to the schedule log as HTML notes.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Text;
using System.Threading;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Security.Cryptography;
using System.Web;

using Lucene.Net.Analysis;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Documents;
using Lucene.Net.Index;
using Lucene.Net.Store;
using Lucene.Net.Search;

using DotNetNuke.Services.Scheduling;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security.Roles;
using DotNetNuke.Common;
using DotNetNuke.Professional.DocumentLibrary;
using DotNetNuke.Services.Exceptions;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
	/// -----------------------------------------------------------------------------
	/// Project			 : Search Spider
	/// Class			 : SearchSpider
	///
	/// -----------------------------------------------------------------------------
	/// <summary>
	/// A Service to call a search spider to index the web site with a search engine
	/// </summary>
	/// -----------------------------------------------------------------------------
	public class SearchSpider : SchedulerClient
	{
        #region Private Instance Fields

        /// <summary>
        /// Captures the value of an alias query parameter, for example
        /// "page.aspx?tab=1&amp;alias=site.example" yields "site.example"; the capture stops at the
        /// next ampersand and the parameter may follow either "?" or "&amp;".
        /// </summary>
        private const string AliasRegexPattern = "(?:&|\\?)alias=(?<alias>[^&]+)";

        /// <summary>
        /// Spider for the URL being crawled at the moment; SpiderThread replaces it with a new
        /// instance for each active URL.
        /// </summary>
        private Spider _spider;

        /// <summary>
        /// Cache behind PortalAliases; stays null until the first lookup.
        /// </summary>
        private ICollection _portalAliases;

        /// <summary>
        /// Loads the portal alias table on first access and keeps it for the life of this instance,
        /// so GetPortalId reads the table at most once per run however many URLs are crawled.
        /// </summary>
        private ICollection PortalAliases
        {
            get
            {
                if (_portalAliases == null)
                {
                    var aliasController = new PortalAliasController();
                    _portalAliases = aliasController.GetPortalAliases().Values;
                }
                return _portalAliases;
            }
        }

        #endregion

        #region Constructor
        /// <summary>
        /// The scheduler passes its history item; settings are read from it and log notes are
        /// written to it for the whole run.
        /// </summary>
        public SearchSpider(ScheduleHistoryItem objScheduleHistoryItem)
        {
            ScheduleHistoryItem = objScheduleHistoryItem;
        }

        #endregion

        #region Private Methods

        /// -----------------------------------------------------------------------------
        /// <summary>
        /// DoWork runs when the Scheduled Event has been triggered by the scheduler.
        /// </summary>
        /// -----------------------------------------------------------------------------
        public override void DoWork()
        {
            // Success is set once SpiderStart returns. Everything inside SpiderThread runs within
            // its own catch blocks, so this catch only sees failures raised on the scheduler's
            // thread, such as in Progressing or while starting the worker thread.
            try
            {
                //notification that the event is progressing
                Progressing();

                SpiderStart();

                ScheduleHistoryItem.Succeeded = true;

                RecordLog("SearchCrawler - Success");
            }
            catch (Exception exc)
            {
                ScheduleHistoryItem.Succeeded = false;

                //notification that we have errored
                RecordException("SearchCrawler - Error", exc);
                // The scheduler base class is told of the failure before the exception is written
                // to the portal exception log.
                Errored(ref exc);

                // log the exception
                Exceptions.LogException(exc);
            }
        }

        /// <summary>
        /// Starts SpiderThread on a new thread and joins it at once, so DoWork blocks until all
        /// three indexing passes have finished.
        /// </summary>
        private void SpiderStart()
        {
            // Start threaded Spidering.
            ThreadStart start = SpiderThread;
            Thread next = new Thread(start);
            next.Start();
            next.Join();
        }

        private void SpiderThread()
        {
            // Shared success flag for the URL and Document Library passes; it is reset to true for
            // each URL and again inside IndexDL, and decides whether a disposed writer's index is
            // copied.
            bool bIndexSuccess = true;

            try
            {
                // IndexThreads must hold an integer; an absent or non-numeric value throws here,
                // and the outer catch ends the run before any pass starts.
                int iterations = int.Parse(ScheduleHistoryItem.GetSetting("IndexThreads"));

                string indexPath = ScheduleHistoryItem.GetSetting("IndexPath");
                string sIndexEncodingMode = ScheduleHistoryItem.GetSetting("IndexEncodingMode");
                string sIndexPdfExtension = ScheduleHistoryItem.GetSetting("IndexPdfExtension");
                string sIndexMSExtensions = ScheduleHistoryItem.GetSetting("IndexMSExtensions");
                string sIndexExcludedExtensions = ScheduleHistoryItem.GetSetting("IndexExcludedExtensions");
                string sIndexBaseDirectories = ScheduleHistoryItem.GetSetting("IndexBaseDirectories");
                string sIndexBaseDirectoriesRootUrl = ScheduleHistoryItem.GetSetting("IndexBaseDirectoriesRootUrl");
                // IndexEnableDL counts as false when empty, while AutoAddAlias on the next line
                // counts as true when empty; any non-empty value that is not a boolean throws and
                // ends the run.
                bool bIndexEnableDL = !String.IsNullOrEmpty(ScheduleHistoryItem.GetSetting("IndexEnableDL")) && bool.Parse(ScheduleHistoryItem.GetSetting("IndexEnableDL"));
                bool bAutoAddAlias = String.IsNullOrEmpty(ScheduleHistoryItem.GetSetting("AutoAddAlias")) || bool.Parse(ScheduleHistoryItem.GetSetting("AutoAddAlias"));

                // Office or PDF extraction is only allowed when the process has ASP.NET hosting
                // permission; without it the reason is logged and the run stops before any pass,
                // the directory pass included.
                if (!String.IsNullOrEmpty(sIndexMSExtensions) || !String.IsNullOrEmpty(sIndexPdfExtension))
                {
                    if (!DotNetNuke.Framework.SecurityPolicy.HasAspNetHostingPermission())
                    {
                        RecordLog("Search Crawler requires Full Trust in IIS for MS Office / Pdf indexing. Either provide Full Trust or disable indexing of these files in Search Crawler Admin.");
                        Exceptions.LogException(new BasePortalException(
                            "Search Crawler requires Full Trust in IIS for MS Office / Pdf indexing. Either provide Full Trust or disable indexing of these files in Search Crawler Admin."));
                        return;
                    }
                }

                // One analyzer is shared by the directory writers and the URL writers; IndexDL
                // creates its own.
                StandardAnalyzer analyzer = new StandardAnalyzer(Lucene.Net.Util.LuceneVersion.LUCENE_48);
                // Exclusion list for directory files: the configured exclusions, the Office and
                // PDF types that are not enabled, and a fixed set of style, image and media types.
                string sIndexExcludedExtensionsOnUrl = SetProcessableExtensions(sIndexExcludedExtensions, sIndexMSExtensions, sIndexPdfExtension);

                #region Directory

                try
                {
                    if (!String.IsNullOrEmpty(sIndexBaseDirectories))
                    {
                        // All base directories come from one setting string, split by
                        // EscapedString.Seperate.
                        IEnumerable<string> arrDirectories = EscapedString.Seperate(sIndexBaseDirectories);

                        foreach (string sDirectory in arrDirectories)
                        {
                            bool bIndexSa = false;
                            string indexPathSa = String.Empty;
                            IndexWriter oIndexWriter = null;
                            // Only paths containing "portals" in any case are indexed; other
                            // entries are skipped without a log note.
                            if (sDirectory.ToLower().IndexOf("portals") < 0) continue;
                            try
                            {
                                // Keeps the path from the "portals" segment onward, e.g.
                                // "D:\web\Portals\0\files" gives "Portals\0\files", so urlBase
                                // below becomes RootUrl + "/Portals/0/files".
                                string directory = sDirectory.Substring(sDirectory.ToLower().IndexOf("portals"), sDirectory.Length - sDirectory.ToLower().IndexOf("portals"));
                                indexPathSa = new DirectoryIndexFolder(indexPath, directory, sIndexBaseDirectoriesRootUrl).FolderPath();
                                string urlBase = sIndexBaseDirectoriesRootUrl + "/" + directory.Replace("\\", "/");
                                string limitPath = Path.Combine(indexPathSa, "write.lock");

                                // A write.lock file means another writer still holds this folder,
                                // so the directory is skipped instead of waiting or deleting the
                                // lock.
                                if (File.Exists(limitPath))
                                {
                                    RecordLog(String.Format("Lock file already present. It appears that another instance of crawler is running. Skipping...If this message persists, please delete file manually: {0} ", limitPath));
                                    continue;
                                }

                                var directoryInfo = FSDirectory.Open(new DirectoryInfo(indexPathSa));
                                // OpenMode.CREATE replaces any index already in the folder, so
                                // every run rebuilds it from scratch; the writer waits up to 10000
                                // ms for the Lucene write lock and writes separate files rather
                                // than compound files.
                                oIndexWriter = new IndexWriter(directoryInfo, new IndexWriterConfig(Lucene.Net.Util.LuceneVersion.LUCENE_48, analyzer) { OpenMode = OpenMode.CREATE, WriteLockTimeout = 10000, UseCompoundFile = false });

                                RecordLog(String.Format("SearchCrawler - Start Indexing of Directory {0}", sDirectory));
                                GetDocuments(sDirectory, urlBase, sIndexExcludedExtensionsOnUrl, oIndexWriter);

                                // Set only after the whole tree was walked; errors on single files
                                // are caught inside the per-file helpers and do not clear it.
                                bIndexSa = true;
                            }
                            catch (TypeInitializationException ex)
                            {
                                RecordException("SearchCrawler - Configuration Error - Lucene.Net does not have sufficient rights to create an Indexer. Full trust needs to be granted in the web.config file", ex);
                                // A type-initialization failure ends all of SpiderThread, so the
                                // URL and Document Library passes do not run; the finally block
                                // still disposes the writer but skips the copy because bIndexSa is
                                // false.
                                return;
                            }
                            finally
                            {
                                // Dispose commits the documents and releases the lock; it must
                                // come before IndexProcessDirectory, which opens, checks and
                                // copies the finished index.
                                if (oIndexWriter != null)
                                {
                                    oIndexWriter.Dispose();

                                    if (bIndexSa)
                                    {
                                        IndexProcessDirectory(indexPathSa);
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any other error abandons the remaining directories, but the URL pass below
                    // still runs.
                    RecordException("SearchCrawler - Error generating directory index", ex);
                }
                #endregion

                #region Url
                var controller = new SearchSpiderSettingsController();
                // Adds each portal's default alias, prefixed by Globals.AddHTTP, to the stored
                // crawl list unless an entry equal to it ignoring case already exists; portals
                // without a default alias are passed over.
                if (bAutoAddAlias)
                {
                    IEnumerable<SearchSpiderSettingsInfoUrl> existUrls = controller.SelectUrl().Cast<SearchSpiderSettingsInfoUrl>();
                    IEnumerable<PortalInfo> portals = new PortalController().GetPortals().Cast<PortalInfo>();

                    foreach (PortalInfo portal in portals)
                    {
                        var portalSettings = new PortalSettings(portal.PortalID);

                        if (!String.IsNullOrEmpty(portalSettings.DefaultPortalAlias))
                        {
                            // True when no stored URL matches, i.e. the alias is new and must be
                            // added.
                            var contain = existUrls.All(u => !u.Url.Equals(Globals.AddHTTP(portalSettings.DefaultPortalAlias), StringComparison.InvariantCultureIgnoreCase));

                            if (contain)
                            {
                                controller.AddUrl(Globals.AddHTTP(portalSettings.DefaultPortalAlias));
                            }
                        }
                    }
                }

                // Same exclusion rules as the directory pass, computed again for the site crawl.
                var sIndexExcludedExtensionsOnSite = SetProcessableExtensions(sIndexExcludedExtensions, sIndexMSExtensions, sIndexPdfExtension);
                // The URL list is read again so that aliases added just above are crawled in this
                // same run.
                foreach (SearchSpiderSettingsInfoUrl oSetting in controller.SelectUrl())
                {
                    // Inactive entries only get a log note.
                    if (!oSetting.UrlActive)
                    {
                        ScheduleHistoryItem.AddLogNote(String.Format("SearchCrawler - Skipped Spidering of Site {0} <br/>", oSetting.Url));
                    }
                    else
                    {
                        // Cleared at the start of each site so a failure on one site does not
                        // block the copy for the next.
                        bIndexSuccess = true;
                        var uri = new Uri(oSetting.Url);
                        // Each URL gets a fresh spider writing to its own index folder derived
                        // from the URI, so sites never share an index.
                        _spider = new Spider
                        {
                            IndexOnly = true,
                            ReportTo = this,
                            OutputPath = new UrlIndexFolder(indexPath, uri).FolderPath()
                        };

                        IndexWriter oIndexWriter = null;
                        try
                        {
                            try
                            {
                                // A type-initialization failure here ends SpiderThread entirely,
                                // including the remaining URLs and the Document Library pass.
                                oIndexWriter = CreateIndexWriter(analyzer, _spider.OutputPath);
                            }
                            catch (TypeInitializationException ex)
                            {
                                RecordException("SearchCrawler - Configuration Error - Lucene.Net does not have sufficient rights to create an Indexer. Full trust needs to be granted in the web.config file", ex);
                                return;
                            }

                            // Null means CreateIndexWriter found a lock file; the site is skipped
                            // and the finally block has nothing to dispose.
                            if (oIndexWriter == null)
                            {
                                continue;
                            }

                            AddStartIndexUrlLogNote(oSetting.Url, oSetting.UrlDORVATORUser);

                            // Passes start URL, sitemap, thread count, encoding mode, exclusions,
                            // credentials and the portal id resolved from the URL; the stored
                            // Windows password is decrypted only when one is set, otherwise an
                            // empty string is passed.
                            _spider.Start(new Uri(oSetting.Url), oSetting.UrlSitemap, iterations, sIndexEncodingMode, sIndexExcludedExtensionsOnSite,
                                oSetting.UrlDORVATORUser, oSetting.UrlWinAuthentication, oSetting.UrlWinDomain, oSetting.UrlWinUser, String.IsNullOrEmpty(oSetting.UrlWinPassword) ? "" : Decrypt(oSetting.UrlWinPassword),
                                GetPortalId(oSetting.Url), oIndexWriter);
                        }
                        catch (Exception ex)
                        {
                            // A failed crawl still disposes the writer but skips IndexProcess, so
                            // the earlier ".out" copy for this site stays as it was.
                            bIndexSuccess = false;
                            RecordException("SearchCrawler - Error generating url index", ex);
                        }
                        finally
                        {
                            if (oIndexWriter != null)
                            {
                                oIndexWriter.Dispose();

                                if (bIndexSuccess)
                                {
                                    // The copy is made only after Dispose has committed the index.
                                    IndexProcess(oSetting.Url);
                                }
                            }
                        }
                    }
                }
                #endregion

                #region Document Library
                // The Document Library writer is passed by reference so this finally block can
                // dispose the writer IndexDL created, even when IndexDL throws after opening it.
                if (bIndexEnableDL)
                {
                    // Unlike the other passes, this list leaves out the fixed image and media
                    // types, so such library files reach the metadata-only branch in IndexDL.
                    string sIndexExcludedExtensionsDL = SetDLProcessableExtensions(sIndexExcludedExtensions, sIndexMSExtensions, sIndexPdfExtension);
                    IndexWriter oDLIndexWriter = null;
                    // One index folder for the whole library across all portals.
                    string sOutputPath = new DocumentLibraryIndexFolder(indexPath).FolderPath();
                    try
                    {
                        IndexDL(sIndexBaseDirectoriesRootUrl, ref bIndexSuccess, sIndexExcludedExtensionsDL, ref oDLIndexWriter, sOutputPath);
                    }
                    catch (TypeInitializationException ex)
                    {
                        RecordException("SearchCrawler - Configuration Error - Lucene.Net does not have sufficient rights to create an Indexer. Full trust needs to be granted in the web.config file", ex);
                        return;
                    }
                    finally
                    {
                        if (oDLIndexWriter != null)
                        {
                            oDLIndexWriter.Dispose();

                            if (bIndexSuccess)
                            {
                                // Verifies the library index and copies it to its ".out" folder,
                                // the same way as the directory indexes.
                                IndexProcessDirectory(sOutputPath);
                            }
                        }
                    }
                }
                #endregion
            }
            catch (Exception ex)
            {
                // Catches setting errors and anything a pass does not handle itself; the error is
                // logged and not rethrown, so DoWork still marks the run as succeeded.
                RecordException("SearchCrawler - Error", ex);
            }
        }

        /// <summary>
        /// Returns null instead of throwing when write.lock exists, so callers must test for null;
        /// otherwise opens the folder with the same create-mode options as the other passes.
        /// </summary>
        private IndexWriter CreateIndexWriter(Analyzer analyzer, string path)
        {
            string limitPath = Path.Combine(path, "write.lock");

            if (File.Exists(limitPath))
            {
                RecordLog(String.Format("Lock file already present. It appears that another instance of crawler is running. Skipping...If this message persists, please delete file manually: {0} ", limitPath));
                return null;
            }
            var directoryInfo = FSDirectory.Open(new DirectoryInfo(path));
            var indexWriter = new IndexWriter(directoryInfo, new IndexWriterConfig(Lucene.Net.Util.LuceneVersion.LUCENE_48, analyzer) { OpenMode = OpenMode.CREATE, WriteLockTimeout = 10000, UseCompoundFile = false });
            return indexWriter;
        }

        private int GetPortalId(string url)
        {
            int matchLength = Int32.MinValue;
            int portalId = Int32.MinValue;

            var regex = new Regex(AliasRegexPattern, RegexOptions.Singleline | RegexOptions.IgnoreCase);

            foreach (PortalAliasInfo alias in PortalAliases)
            {
                Match match = regex.Match(url.ToLower());
                // An explicit alias match ends the loop immediately, even if a longer prefix match
                // was found on an earlier alias.
                if (match.Groups["alias"] != null && alias.HTTPAlias.ToLower() == match.Groups["alias"].Value.ToLower())
                {
                    portalId = alias.PortalID;
                    break;
                }
                if (url.ToLower().StartsWith("http://" + alias.HTTPAlias) || url.ToLower().StartsWith("https://" + alias.HTTPAlias))
                {
                    // Strictly greater, so among equally long aliases the first one in the table
                    // is kept.
                    if (alias.HTTPAlias.Length > matchLength)
                    {
                        matchLength = alias.HTTPAlias.Length;
                        portalId = alias.PortalID;
                    }
                }
            }
            return portalId;
        }

        /// <summary>
        /// An empty user name gives the shorter note; the note already carries its own &lt;br/&gt;
        /// and so bypasses RecordLog.
        /// </summary>
        private void AddStartIndexUrlLogNote(string url, string userName)
        {
            ScheduleHistoryItem.AddLogNote(userName != "" ? 
                String.Format("SearchCrawler - Start Indexing of Site {0} with User '{1}' <br/>", url, userName) : 
                String.Format("SearchCrawler - Start Indexing of Site {0} <br/>", url));
        }

        /// <summary>
        /// Builds the Document Library index: checks the lock file, opens a create-mode writer with
        /// its own analyzer and hands it back by reference, sets bIndexSuccess to true, then walks
        /// the library of every portal. A lock file makes it return with no writer, so the caller
        /// neither disposes nor copies.
        /// </summary>
        private void IndexDL(string sIndexBaseDirectoriesRootUrl, ref bool bIndexSuccess, string sIndexExcludedExtensionsDL,
                               ref IndexWriter oDLIndexWriter, string sOutputPath)
        {
            var analyzer = new StandardAnalyzer(Lucene.Net.Util.LuceneVersion.LUCENE_48);

            string limitPath = Path.Combine(sOutputPath, "write.lock");

            if (File.Exists(limitPath))
            {
                RecordLog(String.Format("Lock file already present. It appears that another instance of crawler is running. Skipping...If this message persists, please delete file manually: {0} ", limitPath));
                return;
            }
            var directoryInfo = FSDirectory.Open(new DirectoryInfo(sOutputPath));
            oDLIndexWriter = new IndexWriter(directoryInfo, new IndexWriterConfig(Lucene.Net.Util.LuceneVersion.LUCENE_48, analyzer) { OpenMode = OpenMode.CREATE, WriteLockTimeout = 10000, UseCompoundFile = false });
            RecordLog("SearchCrawler - Start Indexing of DocumentLibrary");

            bIndexSuccess = true;
            var oDLController = new DocumentLibraryController();
            var oIntegrationController = new DLIntegrationController();
            var oPortalController = new PortalController();
            string sOutputUrl;

            var oPortalAliasController = new PortalAliasController();
            ArrayList arrPortals = oPortalController.GetPortals();
            // Returning here leaves an open writer for the caller to dispose and copy, which gives
            // an empty index.
            if (arrPortals == null) return;
            foreach (PortalInfo oPortalInfo in arrPortals)
            {
                DocumentLibraryInfoFolder oDLRootFolderInfo = oDLController.SelectFolderRoot(oPortalInfo.PortalID);
                if (oDLRootFolderInfo != null)
                {
                    // Every document below the portal's root library folder, at all depths.
                    ArrayList arDLDocumentInfo = oIntegrationController.SelectDocumentByFolderIDAllLevels(oDLRootFolderInfo.FolderId);
                    if (arDLDocumentInfo != null)
                    {
                        sOutputUrl = "http://" + ((PortalAliasInfo)oPortalAliasController.GetPortalAliasArrayByPortalID(oPortalInfo.PortalID)[0]).HTTPAlias;
                        foreach (DocumentLibraryInfoDocument oDLInfo in arDLDocumentInfo)
                        {
                            // Documents without a name are skipped; Path.GetExtension returns an
                            // empty string for a name without a dot, which falls to the default
                            // branch.
                            if (oDLInfo.DocumentName == null) continue;
                            string sDocumentExulsions = Path.GetExtension(oDLInfo.DocumentName);
                            if (sDocumentExulsions == null) continue;
                            sDocumentExulsions = sDocumentExulsions.ToLower();
                            // The lowercased extension must equal a trimmed list entry exactly.
                            if (IsExtensionExcluded(sIndexExcludedExtensionsDL, sDocumentExulsions)) continue;
                            // Same dispatch as the directory walk, except that unknown types get a
                            // metadata-only document instead of being read as text; ".docx" goes
                            // to DocxToText and the other Office types to FilterReader.
                            switch (sDocumentExulsions)
                            {
                                case ".pdf":
                                    IndexDLPdfDocument(oDLInfo, sOutputUrl, oDLIndexWriter, oPortalInfo.PortalID);
                                    break;
                                case ".doc":
                                case ".dot":
                                case ".rtf":
                                case ".csv":
                                case ".xlt":
                                case ".xls":
                                case ".xlsx":
                                case ".ppt":
                                case ".pptx":
                                    IndexDLOfficeDocument(oDLInfo, sOutputUrl, oDLIndexWriter, "", oPortalInfo.PortalID);
                                    break;
                                case ".docx":
                                    IndexDLOfficeDocument(oDLInfo, sOutputUrl, oDLIndexWriter, "docx", oPortalInfo.PortalID);
                                    break;
                                case ".htm":
                                case ".html":
                                    IndexDLHtmlDocument(oDLInfo, sOutputUrl, oDLIndexWriter, oPortalInfo.PortalID);
                                    break;
                                case ".txt":
                                    IndexDLTextDocument(oDLInfo, sOutputUrl, oDLIndexWriter, oPortalInfo.PortalID);
                                    break;
                                default:
                                    IndexDLDocument(oDLInfo, sOutputUrl, oDLIndexWriter, oPortalInfo.PortalID);
                                    break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds the exclusion list for the directory and URL passes. E.g. exclusions ".zip", MS
        /// setting ".doc,.docx" and empty PDF setting give
        /// ".zip,.xls,.xlsx,.ppt,.pptx,.vsd,.vsdx,.mpp,.mppx,.pdf,.css,.swf," and so on through
        /// ".flv,". The enabled test is a substring search, so ".docx" in the MS setting also
        /// counts ".doc" as enabled.
        /// </summary>
        private static string SetProcessableExtensions(string sIndexExcludedExtensions, string sIndexMSExtensions, string sIndexPdfExtension)
        {
            //--Set internal extensions handling
            var msExtensions = new ArrayList();
            var cmsExtensions = new ArrayList();

            //Managed in MS Office type plus Html type
            msExtensions.Add(".doc");
            msExtensions.Add(".docx");
            msExtensions.Add(".xls");
            msExtensions.Add(".xlsx");
            msExtensions.Add(".ppt");
            msExtensions.Add(".pptx");
            msExtensions.Add(".vsd");
            msExtensions.Add(".vsdx");
            msExtensions.Add(".mpp");
            msExtensions.Add(".mppx");

            //Managed in Text type
            cmsExtensions.Add(".css");
            cmsExtensions.Add(".swf");
            cmsExtensions.Add(".gif");
            cmsExtensions.Add(".jpg");
            cmsExtensions.Add(".jpeg");
            cmsExtensions.Add(".png");
            cmsExtensions.Add(".bmp");
            cmsExtensions.Add(".tif");
            cmsExtensions.Add(".rss");
            cmsExtensions.Add(".mpg");
            cmsExtensions.Add(".avi");
            cmsExtensions.Add(".mp3");
            cmsExtensions.Add(".mp4");
            cmsExtensions.Add(".flv");
            //----------------------------
            if (sIndexExcludedExtensions != string.Empty && !sIndexExcludedExtensions.LastIndexOf(",").Equals(sIndexExcludedExtensions.Length))
            {
                sIndexExcludedExtensions += ",";
            }
            foreach (object ext in msExtensions)
            {
                // Office types not named in the MS setting are excluded.
                if (sIndexMSExtensions.IndexOf(ext.ToString()) < 0)
                {
                    //--Adding only excluded extensions
                    sIndexExcludedExtensions += ext + ",";
                }
            }
            // ".pdf" is excluded unless the PDF setting contains it.
            if (sIndexPdfExtension.IndexOf(".pdf") < 0)
            {
                //--Adding only excluded extensions
                sIndexExcludedExtensions += ".pdf,";
            }
            // Media and style types are appended unless already listed, so they are always
            // excluded from these two passes.
            foreach (object ext in cmsExtensions)
            {
                if (!IsExtensionExcluded(sIndexExcludedExtensions, ext.ToString()))
                {
                    //--Adding only excluded extensions
                    sIndexExcludedExtensions += ext + ",";
                }
            }
            return sIndexExcludedExtensions;
        }

        /// <summary>
        /// Splits on commas, trims each item and compares exactly, e.g. ".zip, .pdf," with ".pdf"
        /// is true; the empty item after a trailing comma never equals a real extension.
        /// </summary>
        private static bool IsExtensionExcluded(string sExcludedExtensions, string sExtension)
        {
            return sExcludedExtensions.Split(',').Any(e => e.Trim().Equals(sExtension));
        }

        /// <summary>
        /// Same Office and PDF rules as SetProcessableExtensions, without the fixed media list.
        /// </summary>
        private static string SetDLProcessableExtensions(string sIndexExcludedExtensions, string sIndexMSExtensions, string sIndexPdfExtension)
        {
            //--Set internal extensions handling
            var msExtensions = new ArrayList { ".doc", ".docx", ".xls", ".xlsx", ".ppt", ".pptx", ".vsd", ".vsdx", ".mpp", ".mppx" };

            if (sIndexExcludedExtensions != string.Empty && !sIndexExcludedExtensions.LastIndexOf(",").Equals(sIndexExcludedExtensions.Length))
            {
                sIndexExcludedExtensions += ",";
            }
            foreach (object ext in msExtensions)
            {
                if (sIndexMSExtensions.IndexOf(ext.ToString()) < 0)
                {
                    //--Adding only excluded extensions
                    sIndexExcludedExtensions += ext + ",";
                }
            }
            if (sIndexPdfExtension.IndexOf(".pdf") < 0)
            {
                //--Adding only excluded extensions
                sIndexExcludedExtensions += ".pdf,";
            }
            return sIndexExcludedExtensions;
        }

        #endregion

        #region Public Methods
        /// <summary>
        /// Public logging hooks that write to the schedule log; this one HTML-encodes the text
        /// because log notes are rendered as HTML.
        /// </summary>
        public void SetLastURL(string str)
        {
            RecordLog(HttpUtility.HtmlEncode(str));
        }

        public void SetElapsedTime(string str)
        {
            RecordLog(str);
        }

        public void SetProcessedCount(string str)
        {
            // Adds a line break after the count.
            RecordLog(str + "\r\n");
        }

        /// <summary>
        /// Opening a DirectoryReader first throws if the folder holds no readable index; CheckIndex
        /// then inspects every segment, and if it is not clean the checker rewrites the index
        /// without the segments it could not read, losing their documents. The result is then
        /// copied to the ".out" folder; errors are logged and stop the copy.
        /// </summary>
        private void IndexProcessDirectory(string sIndexPath)
        {
            string sIndexPathIn;
            string sIndexPathOut;
            try
            {
                sIndexPathIn = sIndexPath;
                sIndexPathOut = sIndexPath + ".out";

                var directoryInfo = FSDirectory.Open(new DirectoryInfo(sIndexPathIn));
                DirectoryReader.Open(directoryInfo).Dispose();
                CheckIndex checker = new CheckIndex(directoryInfo);
                CheckIndex.Status status = checker.DoCheckIndex();
                if (!status.Clean)
                {
                    checker.FixIndex(status);
                }
                IndexCopy(sIndexPathIn, sIndexPathOut);


            }
            catch (Exception ex)
            {
                RecordException("SearchCrawler - Error generating index", ex);
            }

        }

        /// <summary>
        /// Rebuilds the URL index folder from the IndexPath setting and the URL and copies it only
        /// when IndexExists reports a usable index; no integrity check is run here.
        /// </summary>
        private void IndexProcess(string indexBaseUri)
        {
            try
            {
                string indexPath = ScheduleHistoryItem.GetSetting("IndexPath");
                string sIndexPathIn = new UrlIndexFolder(indexPath, indexBaseUri).FolderPath();
                string sIndexPathOut = sIndexPathIn + ".out";

                if (IndexExists(sIndexPathIn))
                {
                    IndexCopy(sIndexPathIn, sIndexPathOut);
                }
            }
            catch (Exception ex)
            {
                RecordException("SearchCrawler - Error generating index", ex);
            }
        }

        /// <summary>
        /// False when the index cannot be opened or the folder holds at most one file; the "Index
        /// Exists" note is written only when true.
        /// </summary>
        private bool IndexExists(string sIndexPathIn)
        {
            try
            {
                var directoryInfo = FSDirectory.Open(new DirectoryInfo(sIndexPathIn));
                DirectoryReader.Open(directoryInfo).Dispose();
                if (System.IO.Directory.GetFiles(sIndexPathIn).Length <= 1)
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }
            RecordLog("SearchCrawler - Index Exists");
            return true;
        }

        /// <summary>
        /// Empties the ".out" folder of its files, leaving subfolders, or creates it, then copies
        /// each top-level file over. A file that cannot be deleted is logged and left for the
        /// overwriting copy to replace.
        /// </summary>
        private void IndexCopy(string sIndexPathIn, string sIndexPathOut)
        {
            if (System.IO.Directory.Exists(sIndexPathOut))
            {
                foreach (string arch in System.IO.Directory.GetFiles(sIndexPathOut))
                {
                    try
                    {
                        File.Delete(arch);
                    }
                    catch (Exception ex)
                    {
                        DotNetNuke.Instrumentation.DorvatorLog.Error(ex);
                    }
                }
            }
            else
            {
                System.IO.Directory.CreateDirectory(sIndexPathOut);
            }

            foreach (string arch in System.IO.Directory.GetFiles(sIndexPathIn))
            {
                // The substring keeps the leading separator, e.g. "C:\idx\a\_0.cfs" gives
                // "\_0.cfs", which is appended directly to the output folder path.
                File.Copy(arch,
                    sIndexPathOut + arch.Substring(arch.LastIndexOf(Path.DirectorySeparatorChar), arch.Length - arch.LastIndexOf(Path.DirectorySeparatorChar)),
                    true);
            }
            RecordLog("SearchCrawler - Index Copied");
        }

        /// <summary>
        /// Reverses the stored encryption of a password: Base64 decode, TripleDES in ECB mode with
        /// PKCS7 padding and a key from the ASCII bytes of the string literal, then UTF-8 text. Bad
        /// Base64 or padding throws, which the URL pass records as a failed crawl.
        /// </summary>
        public string Decrypt(string cipherString)
        {
            byte[] inputArray = Convert.FromBase64String(cipherString);
            var tripleDes = new TripleDESCryptoServiceProvider
            {
                Key = new ASCIIEncoding().GetBytes("123456789012345678901234"),
                Mode = CipherMode.ECB,
                Padding = PaddingMode.PKCS7
            };

            ICryptoTransform cryptoTransform = tripleDes.CreateDecryptor();
            byte[] resultArray = cryptoTransform.TransformFinalBlock(inputArray, 0, inputArray.Length);
            // Releases the key material held by the provider.
            tripleDes.Clear();
            return Encoding.UTF8.GetString(resultArray);
        }

        /// <summary>
        /// Wraps the start path in a DirectoryInfo and hands it, with the same writer, to the
        /// recursive walk.
        /// </summary>
        private void GetDocuments(string sInputPath, string sUrl, string sExcludedExtensions, IndexWriter oIndexWriter)
        {
            IndexWriter oIndexWriterJustForCall = oIndexWriter;
            FileSystemInfo oFileSystemInfo = new DirectoryInfo(sInputPath);

            GetDocumentsRecursive(oFileSystemInfo, sUrl, sExcludedExtensions, oIndexWriterJustForCall);
        }

        /// <summary>
        /// Depth-first walk that adds each subfolder name to the URL, e.g. base
        /// ".../Portals/0/files", subfolder "reports" and file "a.pdf" give the path field
        /// ".../Portals/0/files/reports/a.pdf". A folder that cannot be listed throws out of the
        /// whole walk.
        /// </summary>
        private void GetDocumentsRecursive(FileSystemInfo oFileParentSystemInfo, string sUrl, string sExcludedExtensions, IndexWriter oIndexWriter)
        {
            var oDirectoryInfo = new DirectoryInfo(oFileParentSystemInfo.FullName);
            foreach (FileSystemInfo oFileSystemInfo in oDirectoryInfo.GetFileSystemInfos())
            {
                // The attribute bit test separates folders from files.
                if ((oFileSystemInfo.Attributes & FileAttributes.Directory) > 0)
                {
                    string sNewURL = sUrl + "/" + oFileSystemInfo.Name.Replace("\\", "/");
                    GetDocumentsRecursive(oFileSystemInfo, sNewURL, sExcludedExtensions, oIndexWriter);
                }
                else
                {
                    string sExtension = oFileSystemInfo.Extension.ToLower();
                    // Excluded types are skipped before any file is opened.
                    if (IsExtensionExcluded(sExcludedExtensions, sExtension)) continue;
                    string sFileFullName = oFileSystemInfo.FullName;
                    switch (sExtension)
                    {
                        case ".pdf":
                            IndexPdfDocument(sFileFullName, sUrl, oIndexWriter);
                            break;
                        case ".doc":
                        case ".dot":
                        case ".rtf":
                        case ".csv":
                        case ".xlt":
                        case ".xls":
                        case ".xlsx":
                        case ".ppt":
                        case ".pptx":
                            IndexOfficeDocument(sFileFullName, sUrl, oIndexWriter, "");
                            break;
                        case ".docx":
                            IndexOfficeDocument(sFileFullName, sUrl, oIndexWriter, "docx");
                            break;
                        case ".htm":
                        case ".html":
                            IndexHtmlDocument(sFileFullName, sUrl, oIndexWriter);
                            break;
                        case ".txt":
                            IndexTextDocument(sFileFullName, sUrl, oIndexWriter);
                            break;
                        // Any type not listed above is read as UTF-8 text, so every type that
                        // should not be read this way must be in the exclusion list.
                        default:
                            IndexTextDocument(sFileFullName, sUrl, oIndexWriter);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Loads the PDF with PDFBox, takes the title from the document information or falls back
        /// to the file name, and extracts the text with PDFTextStripper. Errors are logged per file
        /// so the walk goes on, and the document is closed in every case.
        /// </summary>
        private void IndexPdfDocument(string filePath, string sUrl, IndexWriter oIndexWriter)
		{
			org.pdfbox.pdmodel.PDDocument oPDDocument = null;

			try
			{
                oPDDocument = org.pdfbox.pdmodel.PDDocument.load(filePath);

			    org.pdfbox.pdmodel.PDDocumentInformation oPdDocumentInformation = oPDDocument.getDocumentInformation();

				string title = oPdDocumentInformation.getTitle();
				string fileName = Path.GetFileName(filePath);

                if (String.IsNullOrEmpty(title))
                {
                    title = fileName;
                }

				var oPdfTextStripper = new org.pdfbox.util.PDFTextStripper();

				var oLuceneDocument = new Document();
				oLuceneDocument.Add(new Field("text", oPdfTextStripper.getText(oPDDocument), Field.Store.YES, Field.Index.ANALYZED));
				oLuceneDocument.Add(new Field("path", sUrl + "/" + fileName, Field.Store.YES, Field.Index.NOT_ANALYZED));
				oLuceneDocument.Add(new Field("title", title, Field.Store.YES, Field.Index.ANALYZED));
				// An empty, unstored meta field keeps the same field set as HTML documents.
				oLuceneDocument.Add(new Field("meta", "", Field.Store.NO, Field.Index.ANALYZED));
				oIndexWriter.AddDocument(oLuceneDocument);
				SetLastURL(fileName);
			}
			catch (Exception ex)
			{
				RecordException("SearchCrawler - Error indexing PDF document. " + filePath, ex);
			}
			finally
			{
                if (oPDDocument != null)
                {
                    oPDDocument.close();
                }
			}
		}

        /// <summary>
        /// Picks the extractor by sType: an empty type uses FilterReader, "docx" uses DocxToText,
        /// and any other value adds no text field. The title is always the file name.
        /// </summary>
        private void IndexOfficeDocument(string sFileFullName, string sUrl, IndexWriter oIndexWriter, string sType)
        {
            TextReader oFilterReader = null;

            try
            {
                // File name after the last directory separator.
                string fileName = sFileFullName.Substring(sFileFullName.LastIndexOf(Path.DirectorySeparatorChar) + 1);
                var oDocument = new Document();
                if (sType == string.Empty)
                {
                    oFilterReader = new FilterReader(sFileFullName);
                    oDocument.Add(new Field("text", oFilterReader.ReadToEnd(), Field.Store.YES, Field.Index.ANALYZED));
                }
                else if (sType == "docx")
                {
                    var docxToText = new DocxToText(sFileFullName);
                    string textFromDoc = docxToText.ExtractText();
                    oDocument.Add(new Field("text", textFromDoc, Field.Store.YES, Field.Index.ANALYZED));
                }
                oDocument.Add(new Field("path", sUrl + "/" + fileName, Field.Store.YES, Field.Index.NOT_ANALYZED));
                oDocument.Add(new Field("title", fileName, Field.Store.YES, Field.Index.ANALYZED));
                oDocument.Add(new Field("meta", "", Field.Store.NO, Field.Index.ANALYZED));
                oIndexWriter.AddDocument(oDocument);
                SetLastURL(fileName);
            }
            catch (Exception ex)
            {
                RecordException("SearchCrawler - Error indexing Office document. " + sFileFullName, ex);
            }
            finally
            {
                if (oFilterReader != null)
                    oFilterReader.Close();
            }
        }

        /// <summary>
        /// Reads the whole file as UTF-8; the title is the file name.
        /// </summary>
        private void IndexTextDocument(string sFileFullName, string sUrl, IndexWriter oIndexWriter)
        {
            StreamReader oStreamReader = null;

            try
            {
                oStreamReader = new StreamReader(sFileFullName, Encoding.UTF8);
                string fileName = sFileFullName.Substring(sFileFullName.LastIndexOf(Path.DirectorySeparatorChar) + 1);
                var oDocument = new Document();
                oDocument.Add(new Field("text", oStreamReader.ReadToEnd(), Field.Store.YES, Field.Index.ANALYZED));
                oDocument.Add(new Field("path", sUrl + "/" + fileName, Field.Store.YES, Field.Index.NOT_ANALYZED));
                oDocument.Add(new Field("title", fileName, Field.Store.YES, Field.Index.ANALYZED));
                oDocument.Add(new Field("meta", "", Field.Store.NO, Field.Index.ANALYZED));
                oIndexWriter.AddDocument(oDocument);
                SetLastURL(fileName);
            }
            catch (Exception ex)
            {
                RecordException("SearchCrawler - Error indexing text document. " + sFileFullName, ex);
            }
            finally
            {
                if (oStreamReader != null)
                    oStreamReader.Close();
            }
        }

        /// <summary>
        /// The body text has its tags stripped, the title comes from the &lt;title&gt; element, and
        /// meta holds the description or keywords meta tag text.
        /// </summary>
        private void IndexHtmlDocument(string sFileFullName, string sUrl, IndexWriter oIndexWriter)
        {
            StreamReader oStreamReader = null;

            try
            {
                oStreamReader = new StreamReader(sFileFullName, Encoding.UTF8);

                string sFileText = oStreamReader.ReadToEnd();
                string fileName = sFileFullName.Substring(sFileFullName.LastIndexOf(Path.DirectorySeparatorChar) + 1);
                var oDocument = new Document();
                string strBody = StripTags(sFileText);

                oDocument.Add(new Field("text", strBody, Field.Store.YES, Field.Index.ANALYZED));
                oDocument.Add(new Field("path", sUrl + "/" + fileName, Field.Store.YES, Field.Index.NOT_ANALYZED));
                oDocument.Add(new Field("title", GetTitleTag(sFileText), Field.Store.YES, Field.Index.ANALYZED));
                oDocument.Add(new Field("meta", GetMetaTags(sFileText), Field.Store.NO, Field.Index.ANALYZED));
                oIndexWriter.AddDocument(oDocument);
                SetLastURL(fileName);
            }
            catch (Exception ex)
            {
                RecordException("SearchCrawler - Error indexing HTML document. " + sFileFullName, ex);
            }
            finally
            {
                if (oStreamReader != null)
                    oStreamReader.Close();
            }
        }

        /// <summary>
        /// Library files are stored under an internal name, so the physical path is the folder path
        /// plus "\" plus that name, while the title uses the user-facing name and the path field
        /// points to the library's download page with portal and document ids. If the folder is not
        /// found nothing is indexed and nothing is logged.
        /// </summary>
        private void IndexDLTextDocument(DocumentLibraryInfoDocument oInfo, string sOutputUrl, IndexWriter oDLIndexWriter, int iPortalId)
        {
            StreamReader oStreamReader = null;
            DocumentLibraryController oController = new DocumentLibraryController();

            try
            {
                DocumentLibraryInfoFolder oFolderInfo = oController.SelectFolder(oInfo.FolderId, -1);
                if (oFolderInfo != null)
                {
                    string sFileName = oInfo.DocumentName;
                    string sFileFullName = oFolderInfo.FolderPath + "\\" + oInfo.DocumentNameInternal;

                    oStreamReader = new StreamReader(sFileFullName, Encoding.UTF8);
                    var oDocument = new Document();
                    oDocument.Add(new Field("text", oStreamReader.ReadToEnd(), Field.Store.YES, Field.Index.ANALYZED));
                    oDocument.Add(new Field("path", sOutputUrl + "/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?pid=" + iPortalId + "&ift=1&did=" + oInfo.DocumentId, Field.Store.YES, Field.Index.NOT_ANALYZED));
                    oDocument.Add(new Field("title", sFileName, Field.Store.YES, Field.Index.ANALYZED));
                    oDocument.Add(new Field("meta", oInfo.DocumentDescription, Field.Store.NO, Field.Index.ANALYZED));
                    // The folder id is stored unanalysed so it can be matched exactly.
                    oDocument.Add(new Field("folderid", oInfo.FolderId.ToString(), Field.Store.YES, Field.Index.NOT_ANALYZED));
                    oDLIndexWriter.AddDocument(oDocument);
                    SetLastURL(sFileName);
                }
            }
            catch (Exception ex)
            {
                RecordException("SearchCrawler - Error indexing text document. " + oInfo.DocumentName, ex);
            }
            finally
            {
                if (oStreamReader != null)
                    oStreamReader.Close();
            }
        }

        /// <summary>
        /// Same layout as IndexDLTextDocument with tags stripped from the body; the title is the
        /// library name, not the page's &lt;title&gt;.
        /// </summary>
        private void IndexDLHtmlDocument(DocumentLibraryInfoDocument oInfo, string sOutputUrl, IndexWriter oDLIndexWriter, int iPortalId)
        {
            StreamReader oStreamReader = null;
            DocumentLibraryController oController = new DocumentLibraryController();

            try
            {
                DocumentLibraryInfoFolder oFolderInfo = oController.SelectFolder(oInfo.FolderId, -1);
                if (oFolderInfo != null)
                {
                    string sFileName = oInfo.DocumentName;
                    string sFileFullName = oFolderInfo.FolderPath + "\\" + oInfo.DocumentNameInternal;

                    oStreamReader = new StreamReader(sFileFullName, Encoding.UTF8);

                    string sFileText = oStreamReader.ReadToEnd();
                    var oDocument = new Document();
                    string strBody = StripTags(sFileText);

                    oDocument.Add(new Field("text", strBody, Field.Store.YES, Field.Index.ANALYZED));
                    oDocument.Add(new Field("path", sOutputUrl + "/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?pid=" + iPortalId + "&ift=1&did=" + oInfo.DocumentId, Field.Store.YES, Field.Index.NOT_ANALYZED));
                    oDocument.Add(new Field("title", sFileName, Field.Store.YES, Field.Index.ANALYZED));
                    oDocument.Add(new Field("meta", oInfo.DocumentDescription, Field.Store.NO, Field.Index.ANALYZED));
                    oDocument.Add(new Field("folderid", oInfo.FolderId.ToString(), Field.Store.YES, Field.Index.NOT_ANALYZED));
                    oDLIndexWriter.AddDocument(oDocument);
                    SetLastURL(sFileName);
                }
            }
            catch (Exception ex)
            {
                RecordException("SearchCrawler - Error indexing HTML document. " + oInfo.DocumentName, ex);
            }
            finally
            {
                if (oStreamReader != null)
                    oStreamReader.Close();
            }
        }

        /// <summary>
        /// A FilterReader failure is swallowed, so the document is still added with path, title,
        /// meta and folder id but no text field, and stays findable by name and description.
        /// </summary>
        private void IndexDLOfficeDocument(DocumentLibraryInfoDocument oInfo, string sOutputUrl, IndexWriter oDLIndexWriter, string sType, int iPortalId)
        {
            TextReader oFilterReader = null;
            DocumentLibraryController oController = new DocumentLibraryController();

            try
            {
                DocumentLibraryInfoFolder oFolderInfo = oController.SelectFolder(oInfo.FolderId, -1);
                if (oFolderInfo != null)
                {
                    string sFileName = oInfo.DocumentName;
                    string sFileFullName = oFolderInfo.FolderPath + "\\" + oInfo.DocumentNameInternal;
                    var oDocument = new Document();
                    if (sType == string.Empty)
                    {
                        try
                        {
                            oFilterReader = new FilterReader(sFileFullName);
                            oDocument.Add(new Field("text", oFilterReader.ReadToEnd(), Field.Store.YES, Field.Index.ANALYZED));
                        }
                        catch { }
                    }
                    else if (sType == "docx")
                    {
                        var docxToText = new DocxToText(sFileFullName);
                        string textFromDoc = docxToText.ExtractText();
                        oDocument.Add(new Field("text", textFromDoc, Field.Store.YES, Field.Index.ANALYZED));
                    }
                    oDocument.Add(new Field("path", sOutputUrl + "/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?pid=" + iPortalId + "&ift=1&did=" + oInfo.DocumentId, Field.Store.YES, Field.Index.NOT_ANALYZED));
                    oDocument.Add(new Field("title", sFileName, Field.Store.YES, Field.Index.ANALYZED));
                    oDocument.Add(new Field("meta", oInfo.DocumentDescription, Field.Store.NO, Field.Index.ANALYZED));
                    oDocument.Add(new Field("folderid", oInfo.FolderId.ToString(), Field.Store.YES, Field.Index.NOT_ANALYZED));
                    oDLIndexWriter.AddDocument(oDocument);
                    SetLastURL(sFileName);
                }
            }
            catch (Exception ex)
            {
                RecordException("SearchCrawler - Error indexing Office document. " + oInfo.DocumentName, ex);
            }
            finally
            {
                if (oFilterReader != null)
                    oFilterReader.Close();
            }
        }

        /// <summary>
        /// Uses Path.Combine for the physical path, takes the title from the PDF information or the
        /// library name, and adds an extra unanalysed filename field.
        /// </summary>
        private void IndexDLPdfDocument(DocumentLibraryInfoDocument oInfo, string outputUrl, IndexWriter indexWriter, int portalId)
        {
            org.pdfbox.pdmodel.PDDocument pdDocument = null;

            try
            {
                var oController = new DocumentLibraryController();
                DocumentLibraryInfoFolder oFolderInfo = oController.SelectFolder(oInfo.FolderId, -1);
                if (oFolderInfo != null)
                {
                    string fileName = oInfo.DocumentName;
                    string filePath = Path.Combine(oFolderInfo.FolderPath, oInfo.DocumentNameInternal);
                    pdDocument = org.pdfbox.pdmodel.PDDocument.load(filePath);

                    org.pdfbox.pdmodel.PDDocumentInformation pdDocumentInformation = pdDocument.getDocumentInformation();

                    string title = pdDocumentInformation.getTitle();

                    if (String.IsNullOrEmpty(title))
                    {
                        title = fileName;
                    }

                    var oPdfTextStripper = new org.pdfbox.util.PDFTextStripper();

                    var oDocument = new Document();
                    oDocument.Add(new Field("text", oPdfTextStripper.getText(pdDocument), Field.Store.YES, Field.Index.ANALYZED));
                    oDocument.Add(new Field("path", outputUrl + "/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?pid=" + portalId + "&ift=1&did=" + oInfo.DocumentId, Field.Store.YES, Field.Index.NOT_ANALYZED));
                    oDocument.Add(new Field("title", title, Field.Store.YES, Field.Index.ANALYZED));
                    oDocument.Add(new Field("meta", oInfo.DocumentDescription, Field.Store.NO, Field.Index.ANALYZED));
                    oDocument.Add(new Field("folderid", oInfo.FolderId.ToString(), Field.Store.YES, Field.Index.NOT_ANALYZED));
                    oDocument.Add(new Field("filename", fileName, Field.Store.YES, Field.Index.NOT_ANALYZED));
                    indexWriter.AddDocument(oDocument);
                    SetLastURL(fileName);
                }
            }
            catch (Exception ex)
            {
                RecordException("SearchCrawler - Error indexing PDF document. " + oInfo.DocumentName, ex);
            }
            finally
            {
                if (pdDocument != null)
                {
                    pdDocument.close();
                }
            }
        }

        /// <summary>
        /// Metadata-only entry with empty text, for types no extractor handles; unlike the other
        /// helpers its meta field is stored. No file is opened, so no finally block is needed.
        /// </summary>
        private void IndexDLDocument(DocumentLibraryInfoDocument oInfo, string sOutputUrl, IndexWriter oDLIndexWriter, int iPortalId)
        {
            var oController = new DocumentLibraryController();

            try
            {
                DocumentLibraryInfoFolder oFolderInfo = oController.SelectFolder(oInfo.FolderId, -1);
                if (oFolderInfo != null)
                {
                    string sFileName = oInfo.DocumentName;
                    var oDocument = new Document();
                    oDocument.Add(new Field("text", "", Field.Store.YES, Field.Index.ANALYZED));
                    oDocument.Add(new Field("path", sOutputUrl + "/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?pid=" + iPortalId + "&ift=1&did=" + oInfo.DocumentId, Field.Store.YES, Field.Index.NOT_ANALYZED));
                    oDocument.Add(new Field("title", sFileName, Field.Store.YES, Field.Index.ANALYZED));
                    oDocument.Add(new Field("meta", oInfo.DocumentDescription, Field.Store.YES, Field.Index.ANALYZED));
                    oDocument.Add(new Field("folderid", oInfo.FolderId.ToString(), Field.Store.YES, Field.Index.NOT_ANALYZED));
                    oDLIndexWriter.AddDocument(oDocument);
                    SetLastURL(sFileName);
                }
            }
            catch (Exception ex)
            {
                RecordException("SearchCrawler - Error indexing document. " + oInfo.DocumentName, ex);
            }
        }

        /// <summary>
        /// Returns the raw content of the first title element, with whitespace and entities as they
        /// are; the lazy match stops at the first closing tag. When no title exists a fixed
        /// placeholder string is returned, so the field is never empty.
        /// </summary>
        internal static string GetTitleTag(string sPageText)
        {
            var oRegEx = new Regex("<title>(?<title>(.|\n)*?)</title>",
                                   RegexOptions.IgnoreCase | RegexOptions.Singleline);
            MatchCollection oMatchCollection = oRegEx.Matches(sPageText);
            if (oMatchCollection.Count > 0)
            {
                Match oMatch = oMatchCollection[0];
                Group oGroup = oMatch.Groups["title"];
                return oGroup.Value;
            }
            return "|------|";
        }

        /// <summary>
        /// Matches the first meta tag with a description or keywords name. Aggregate joins every
        /// group, group 0 included, so the result is the whole matched tag text and then the
        /// captured content, each followed by a space: &lt;META name="description"
        /// content="News"&gt; gives the tag plus " News ". With no match the result is two spaces.
        /// </summary>
        internal static string GetMetaTags(string pageText)
        {
            var oRegEx = new Regex(
                    "<META.*\\s+name=\"description\"\\s+content=\"(?<description>[^\"]+)\"\\s*.*>|<META.*\\s+name=\"keywords\"\\s+content=\"(?<description>[^\"]+)\"\\s*.*>",
                    RegexOptions.IgnoreCase | RegexOptions.Singleline);
            Match oMatch = oRegEx.Match(pageText);
            return oMatch.Groups.Cast<Group>().Aggregate("", (current, oGroup) => current + oGroup.Value + " ");
        }

        /// <summary>
        /// Match evaluator for StripTags that turns a named entity into its character, e.g.
        /// "&amp;amp;" into "&amp;".
        /// </summary>
        private static string DecodeMatch(Match m)
        {
            string t = m.ToString();
            return HttpUtility.HtmlDecode(t);
        }

        /// <summary>
        /// Order matters: script and style blocks go first with their content, then all other tags
        /// become spaces, then "&amp;nbsp;", then runs of whitespace collapse, and named entities
        /// are decoded last so a decoded "&lt;" is not taken as a tag. E.g.
        /// "&lt;p&gt;A&amp;nbsp;&amp;amp;B&lt;/p&gt;" becomes " A &amp;B ". Numeric entities are
        /// left as they are.
        /// </summary>
        internal static string StripTags(string strPage)
        {
            string strRegEx;
            Regex oRegEx;

            strRegEx = @"<script\b[^>]*>.*?</script>|<style\b[^>]*>.*?</style>";
            oRegEx = new Regex(strRegEx, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            strPage = oRegEx.Replace(strPage, " ");

            strRegEx = @"<[^>]*>";
            oRegEx = new Regex(strRegEx, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            strPage = oRegEx.Replace(strPage, " ");

            strRegEx = @"&nbsp;";
            oRegEx = new Regex(strRegEx, RegexOptions.IgnoreCase);
            strPage = oRegEx.Replace(strPage, " ");

            strRegEx = @"\s{2,}";
            oRegEx = new Regex(strRegEx, RegexOptions.IgnoreCase);
            strPage = oRegEx.Replace(strPage, " ");

            strRegEx = @"&[a-zA-Z]{2,6};";
            oRegEx = new Regex(strRegEx, RegexOptions.IgnoreCase);
            strPage = oRegEx.Replace(strPage, DecodeMatch);

            return strPage;
        }

        /// <summary>
        /// Logs "message, Error: exception text" to the schedule log and writes the original
        /// exception, wrapped, to the portal exception log.
        /// </summary>
        private void RecordException(string message, Exception exception)
        {
            string msg = String.Format("{0}, Error: {1}", message, exception.Message);
            RecordLog(msg);
            Exceptions.LogException(new BasePortalException(msg, exception));
        }

        /// <summary>
        /// Every note ends with " &lt;br/&gt;" because the schedule log is shown as HTML.
        /// </summary>
        private void RecordLog(string message)
        {
            ScheduleHistoryItem.AddLogNote(message + " <br/>");
        }

        #endregion
    }
}
