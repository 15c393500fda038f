/*
 * Fetches each URI that a Spider hands out, then either indexes the response into Lucene or saves
 * it under the Spider's output folder, and feeds same-host links found in the text back to the
 * Spider. Process loops on ObtainWork. GetPage attaches optional forms-authentication cookies and
 * Windows credentials, then routes the response by content type to the Office, docx, PDF, HTML or
 * save paths. ProcessPage scans the returned text for links, and ProcessLink normalises and
 * filters each one before calling addURI. The current URI sits in m_uri, which GetPage, the index
 * and save methods and ProcessLink all read, so Process sets it before anything else runs.
 * Cookies, the first-request flag and the once-only page flags persist across every page this
 * instance handles.
 */
namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    using System;
    using System.IO;
    using System.Net;
    using System.Security.Cryptography.X509Certificates;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Threading;
    using System.Web;
    using System.Web.Security;

    using DotNetNuke.Instrumentation;
    using DotNetNuke.Professional.SearchCrawler.Pdf;

    using global::Lucene.Net.Documents;
    using global::Lucene.Net.Index;

    /// <summary>
    /// Keeps crawl state that lasts across pages: the cookie container, the two authentication
    /// cookies, the first-request timeout flag and the flags that let the terms, privacy, login and
    /// register pages through only once per instance.
    /// </summary>
    public class DocumentWorker
    {
        /// <summary>
        /// Name given to a saved page whose URL path ends in a slash: "/docs/" is saved as
        /// OutputPath plus "index.html".
        /// </summary>
        public const string IndexFile = "index.html";

        /// <summary>
        /// Comma-separated exclusion list as passed in. GetPage tests it with a substring Contains
        /// for ".pdf", so ".pdf" anywhere in the string disables PDF indexing.
        /// </summary>
        private readonly string m_excludedExtensions;

        /// <summary>
        /// Split on ',' without trimming, so entries may keep spaces. ProcessLink trims them when
        /// comparing whole extensions, and uses the raw text for linkclick substring tests.
        /// </summary>
        private readonly string[] m_excludedExtensionsArray;

        /// <summary>
        /// Receives every Lucene document built by IndexPdfDocument, IndexOfficeDocument and
        /// IndexHTML.
        /// </summary>
        private readonly IndexWriter m_indexWriter;

        private readonly Spider m_spider;

        /// <summary>
        /// When not empty, GetPage sends a forms-authentication cookie whose ticket names this user
        /// on every request.
        /// </summary>
        private readonly string m_userName;

        /// <summary>
        /// When true, GetPage adds Windows credentials to every request and, for a set portal, a
        /// status cookie.
        /// </summary>
        private readonly bool m_windowsAuthentication;

        private readonly string m_windowsDomain;

        private readonly string m_windowsPassword;

        /// <summary>
        /// An empty value makes GetPage use the process's default credentials instead of building a
        /// NetworkCredential from user, password and domain.
        /// </summary>
        private readonly string m_windowsUser;

        /// <summary>
        /// Created lazily by whichever cookie is built first, then shared by both cookies and
        /// attached to every later request, so cookies set by earlier responses are sent back too.
        /// </summary>
        private CookieContainer m_CookieContainer;

        /// <summary>
        /// Built once on the first request with a non-empty m_userName and reused afterwards. Its
        /// ticket runs 24 hours from that first request.
        /// </summary>
        private Cookie m_DORVATORCookie;

        /// <summary>
        /// This flag and the three below let the first login, privacy, register or terms link
        /// through to the Spider and drop every later one in this worker.
        /// </summary>
        private bool m_LoginSpidered;

        private bool m_PrivacySpidered;

        private bool m_RegisterSpidered;

        private bool m_TermsSpidered;

        /// <summary>
        /// Status cookie for Windows authentication, built once per worker when m_portalId is set.
        /// </summary>
        private Cookie m_WinCookie;

        /// <summary>
        /// True means text responses are indexed and other non-document types are skipped. False
        /// means text is saved as files and other non-document types are saved as binaries.
        /// </summary>
        private bool m_indexOnly;

        /// <summary>
        /// "Q" selects GetQuickResponse; any other value selects GetDeepResponse.
        /// </summary>
        private readonly string m_encodingMode = "Q";

        /// <summary>
        /// The first request of a worker gets a 50-second timeout and every later one gets 10
        /// seconds.
        /// </summary>
        private bool m_firstRequest = true;

        /// <summary>
        /// Int32.MinValue means no portal was given, and then GetPage adds no Windows status
        /// cookie.
        /// </summary>
        private readonly int m_portalId = Int32.MinValue;

        private Thread m_thread;

        /// <summary>
        /// URI currently being fetched, set by Process from ObtainWork. It is the base for
        /// resolving relative links and the "path" value stored in the index.
        /// </summary>
        private Uri m_uri;

        /// <summary>
        /// Leaves the exclusions, credentials, user name and index writer at their defaults; only
        /// the full constructor sets the fields that GetPage and ProcessLink read.
        /// </summary>
        public DocumentWorker(Spider spider)
        {
            m_spider = spider;
        }

        public DocumentWorker(Spider spider, bool indexOnly)
        {
            m_spider = spider;
            m_indexOnly = indexOnly;
        }

        /// <summary>
        /// excluded must not be null because it is split here. An empty userName turns off
        /// forms-cookie impersonation, and portalId Int32.MinValue turns off the Windows status
        /// cookie.
        /// </summary>
        public DocumentWorker(Spider spider, bool indexOnly, string encoding, string excluded, string userName, bool windowsAuthentication, string windowsDomain, string windowsUser, string windowsPassword, int portalId, IndexWriter iw)
        {
            m_spider = spider;
            m_indexOnly = indexOnly;
            m_encodingMode = encoding;
            m_excludedExtensions = excluded;
            m_excludedExtensionsArray = m_excludedExtensions.Split(',');
            m_userName = userName;
            m_windowsAuthentication = windowsAuthentication;
            m_windowsDomain = windowsDomain;
            m_windowsUser = windowsUser;
            m_windowsPassword = windowsPassword;
            m_indexWriter = iw;
            m_CookieContainer = null;
            m_DORVATORCookie = null;
            m_WinCookie = null;
            m_firstRequest = true;
            m_portalId = portalId;
        }

        public int Number { get; set; }

        public bool IndexOnly
        {
            get
            {
                return m_indexOnly;
            }

            set
            {
                m_indexOnly = value;
            }
        }

        /// <summary>
        /// MatchEvaluator for StripTags: turns a matched named entity such as "&amp;amp;" into
        /// "&amp;".
        /// </summary>
        private static string DecodeMatch(Match m)
        {
            var text = m.ToString();
            return HttpUtility.HtmlDecode(text);
        }

        /// <summary>
        /// Maps a URL to a flat path directly under OutputPath, keeping only the last path segment
        /// as the file name. Example with OutputPath "C:\out" and path "/Portals/0/report.pdf?v=2":
        /// the query is cut, the last '/' (10) is before the last '.' (17), so the name is
        /// "report.pdf" and the result is "C:\out\report.pdf".
        /// </summary>
        private string convertFilename(Uri uri, string sContentType, string sContentDisposition)
        {
            var FileName = m_spider.OutputPath;
            string fileFileName;
            var DirName = "";
            // Guarantees a separator so that the file name can simply be appended at the end.
            if (FileName[FileName.Length - 1] != '\\')
            {
                FileName = FileName + "\\";
            }

            var Path = uri.PathAndQuery;
            int Pos;
            string fileName;

            // linkclick.aspx downloads carry no useful path, so the name comes from the
            // content-disposition header or from the link= or fileticket= query value.
            if (Path.IndexOf("linkclick.aspx") >= 0)
            {
                if (sContentDisposition != null && sContentDisposition != "")
                {
                    // Takes everything after "filename=": for 'attachment; filename="a b.doc"'
                    // this gives '"a b.doc"', and the quotes are trimmed on the next lines.
                    fileName = sContentDisposition.Substring(sContentDisposition.IndexOf("filename="), sContentDisposition.Length - sContentDisposition.IndexOf("filename=")).Replace("filename=", "");
                    if (fileName != "")
                    {
                        DirName = fileName.Trim('"');
                    }
                }
                else
                {
                    // Placeholder name kept when no parameter is found or GetFileName throws on
                    // invalid path characters.
                    fileName = "(------)";
                    var pattern = "link=(?<description>[^&]+)|fileticket=(?<description>[^&]+)";
                    var reg_exp = new Regex(pattern, RegexOptions.IgnoreCase);
                    var m = reg_exp.Match(Path);
                    var g = m.Groups["description"];
                    if (g.Value != null && g.Value != "")
                    {
                        try
                        {
                            fileName = System.IO.Path.GetFileName(g.Value);
                        }
                        catch
                        {
                        }

                        DirName = fileName;
                    }
                    else
                    {
                        DirName = fileName;
                    }
                }
            }
            else
            {
                // The query string plays no part in the file name.
                Pos = Path.IndexOf("?");
                if (Pos != -1)
                {
                    Path = Path.Substring(0, Pos);
                }

                var posSplit = Path.LastIndexOf('/');
                var posExt = Path.LastIndexOf('.');
                // A last segment without a dot counts as a folder: "/About/Team" becomes
                // "/About/Team/index.html". This also happens when the path contains no dot at all
                // (posExt is -1).
                if (Path[Path.Length - 1] != '/' && posSplit > posExt)
                {
                    Path += "/index.html";
                }

                posSplit = Path.LastIndexOf('/');
                if (posSplit != -1)
                {
                    // Only the last segment is kept; the folder part is discarded and never
                    // recreated on disk.
                    DirName = Path.Substring(1 + posSplit);
                    Path = Path.Substring(0, 1 + posSplit);

                    if (DirName.Equals(string.Empty))
                    {
                        DirName = IndexFile;
                    }
                }
            }

            try
            {
                // Entities are decoded first, then the name is URL-encoded so that characters
                // unusable in file names are escaped, for example "a b.doc" becomes "a+b.doc".
                DirName = HttpUtility.HtmlDecode(DirName);
            }
            catch
            {
            }

            fileFileName = string.Empty;
            try
            {
                DirName = HttpUtility.UrlEncode(DirName);
                fileFileName = System.IO.Path.GetExtension(DirName);
            }
            catch
            {
            }

            // Without an extension, one is inferred from the content type, for example
            // "application/vnd.ms-excel" gives ".xls". SaveTextFile passes an empty type, so its
            // files get no extension. The msword test stands apart from the chain after it; only
            // it and the richtext test lowercase the type.
            if (fileFileName == "")
            {
                if (sContentType.ToLower().IndexOf("msword") >= 0)
                {
                    DirName = DirName + ".doc";
                }

                if (sContentType.ToLower().IndexOf("richtext") >= 0)
                {
                    DirName = DirName + ".rtf";
                }
                else
                {
                    if (sContentType.IndexOf("excel") >= 0)
                    {
                        DirName = DirName + ".xls";
                    }
                    else
                    {
                        if (sContentType.IndexOf("powerpoint") >= 0)
                        {
                            DirName = DirName + ".ppt";
                        }
                        else
                        {
                            if (sContentType.IndexOf("project") >= 0)
                            {
                                DirName = DirName + ".mpp";
                            }
                            else
                            {
                                if (sContentType.IndexOf("visio") >= 0)
                                {
                                    DirName = DirName + ".vsd";
                                }
                                else
                                {
                                    if (sContentType.IndexOf("text/plain") >= 0)
                                    {
                                        DirName = DirName + ".txt";
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Trims stray backslashes from both ends of the name so that it joins OutputPath
            // cleanly.
            FileName += DirName.Trim('\\');
            return FileName;
        }

        /// <summary>
        /// Copies the whole response body to the file named by convertFilename and returns that
        /// path, or "" when there is no output folder. File.Create overwrites an existing file of
        /// the same name. Errors are logged with the file name and rethrown to GetPage's catch.
        /// Both streams are closed in finally.
        /// </summary>
        private string SaveBinaryFile(WebResponse response)
        {
            Stream outStream = null;
            Stream inStream = null;
            var strFileName = "";

            try
            {
                var buffer = new byte[1024];

                if (m_spider.OutputPath == null)
                {
                    return "";
                }

                strFileName = convertFilename(response.ResponseUri, response.ContentType, response.Headers["content-disposition"]);

                outStream = File.Create(strFileName);

                inStream = response.GetResponseStream();

                int l;
                // Read returns 0 only at the end of the stream, so partial reads keep the loop
                // going and only the bytes actually read are written.
                do
                {
                    l = inStream.Read(buffer, 0, buffer.Length);
                    if (l > 0)
                    {
                        outStream.Write(buffer, 0, l);
                    }
                }
                while (l > 0);
            }
            catch (Exception ex)
            {
                m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - Save File Error: " + strFileName);
                throw ex;
            }
            finally
            {
                if (outStream != null)
                {
                    outStream.Close();
                }

                if (inStream != null)
                {
                    inStream.Close();
                }
            }

            return strFileName;
        }

        /// <summary>
        /// Saves a downloaded text page as a file named from m_uri. No content type is passed, so
        /// no extension is inferred.
        /// </summary>
        private void SaveTextFile(string buffer)
        {
            if (m_spider.OutputPath == null)
            {
                return;
            }

            var strFileName = convertFilename(m_uri, "", "");

            var oWriter = new StreamWriter(strFileName);
            oWriter.Write(buffer);
            oWriter.Close();
        }

        /// <summary>
        /// Indexes a saved PDF and always deletes the file afterwards, so the output folder holds
        /// documents only while they are being indexed. Does nothing when there is no output
        /// folder, which also covers the "" path that SaveBinaryFile returns in that case.
        /// </summary>
        private void IndexPdfDocument(string sFileName)
        {
            if (m_spider.OutputPath == null)
            {
                return;
            }

            org.pdfbox.pdmodel.PDDocument doc = null;
            org.pdfbox.util.PDFTextStripper stripper = null;
            try
            {
                var title = sFileName.Substring(sFileName.LastIndexOf("\\") + 1);
                try
                {
                    // Decoding twice undoes the UrlEncode from convertFilename and one more level
                    // of percent-encoding the name may already have carried: "a+b.pdf" becomes the
                    // title "a b.pdf".
                    title = HttpUtility.UrlDecode(HttpUtility.UrlDecode(title));
                }
                catch (Exception ex)
                {
                    DorvatorLog.Error(ex);
                }

                var doc2 = new Document();

                doc = org.pdfbox.pdmodel.PDDocument.load(sFileName);
                stripper = new org.pdfbox.util.PDFTextStripper();
                // The same four fields are written on every indexed document: "text" and "title"
                // analysed and stored, "path" stored unanalysed so that it matches whole, and
                // "meta" analysed but not stored.
                doc2.Add(new Field("text", stripper.getText(doc), Field.Store.YES, Field.Index.ANALYZED));
                doc2.Add(new Field("path", m_uri.AbsoluteUri, Field.Store.YES, Field.Index.NOT_ANALYZED));
                doc2.Add(new Field("title", title, Field.Store.YES, Field.Index.ANALYZED));
                doc2.Add(new Field("meta", string.Empty, Field.Store.NO, Field.Index.ANALYZED));
                m_indexWriter.AddDocument(doc2);
            }
            catch (Exception ex)
            {
                m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - Error indexing PDF document: " + ex.Message);
            }
            finally
            {
                if (doc != null)
                {
                    doc.close();
                    doc = null;
                }

                if (stripper != null)
                {
                    // The stripper holds nothing to release; only the PDF document needs close.
                    stripper = null;
                }

                try
                {
                    // Runs whether or not indexing succeeded; a failed delete is only logged.
                    File.Delete(sFileName);
                }
                catch (Exception ex)
                {
                    DorvatorLog.Error(ex);
                }
            }
        }

        /// <summary>
        /// sType "" extracts text through FilterReader and "docx" through DocxToText. Any other
        /// value adds a document with no text field. The file is deleted in finally just as for
        /// PDFs.
        /// </summary>
        private void IndexOfficeDocument(string sFileName, string sType)
        {
            if (m_spider.OutputPath == null)
            {
                return;
            }

            // open the file
            TextReader tr = null;
            try
            {
                var title = sFileName.Substring(sFileName.LastIndexOf("\\") + 1);
                try
                {
                    title = HttpUtility.UrlDecode(HttpUtility.UrlDecode(title));
                }
                catch (Exception ex)
                {
                    DorvatorLog.Error(ex);
                }

                var doc2 = new Document();
                if (sType == string.Empty)
                {
                    tr = new FilterReader(sFileName);
                    doc2.Add(new Field("text", tr.ReadToEnd(), Field.Store.YES, Field.Index.ANALYZED));
                }
                else if (sType == "docx")
                {
                    // read content from new fileformat docx
                    var docx = new DocxToText(sFileName);
                    var text = docx.ExtractText();
                    doc2.Add(new Field("text", text, Field.Store.YES, Field.Index.ANALYZED));
                }

                doc2.Add(new Field("path", m_uri.AbsoluteUri, Field.Store.YES, Field.Index.NOT_ANALYZED));
                doc2.Add(new Field("title", title, Field.Store.YES, Field.Index.ANALYZED));
                doc2.Add(new Field("meta", string.Empty, Field.Store.NO, Field.Index.ANALYZED));

                m_indexWriter.AddDocument(doc2);
            }
            catch (Exception ex)
            {
                m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - Error indexing Office document: " + ex.Message);
            }
            finally
            {
                if (tr != null)
                {
                    tr.Close();
                    tr = null;
                }

                try
                {
                    File.Delete(sFileName);
                }
                catch (Exception ex)
                {
                    DorvatorLog.Error(ex);
                }
            }
        }

        /// <summary>
        /// A page is indexed when it carries the dnncrawler "doindex" meta tag or lacks a robots
        /// "noindex" tag, so doindex overrides noindex. The title comes from the first title
        /// element and meta from the description or keywords tag.
        /// </summary>
        private void IndexHTML(string HTML)
        {
            if (m_spider.OutputPath == null)
            {
                return;
            }

            try
            {
                // parse document using text only parser
                if (IsDorvatorMustIndex(HTML) || IsIndexeableIndex(HTML))
                {
                    var doc2 = new Document();

                    var text = StripTags(HTML);
                    doc2.Add(new Field("text", text, Field.Store.YES, Field.Index.ANALYZED));
                    doc2.Add(new Field("path", m_uri.AbsoluteUri, Field.Store.YES, Field.Index.NOT_ANALYZED));
                    doc2.Add(new Field("title", GetTitleTag(HTML), Field.Store.YES, Field.Index.ANALYZED));
                    doc2.Add(new Field("meta", GetMetaTags(HTML), Field.Store.NO, Field.Index.ANALYZED));

                    m_indexWriter.AddDocument(doc2);
                }
                else
                {
                    m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - Skipped previous URI as it was flagged as not indexable.");
                }
            }
            catch (Exception ex)
            {
                m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - Error indexing HTML document: " + ex.Message);
            }
        }

        /// <summary>
        /// Returns false when the regex matches, because the whole match (group 0) is then
        /// non-empty. On a failed match every group is empty and it returns true. Singleline lets
        /// ".*" span lines, so the tag can sit anywhere in the page.
        /// </summary>
        private bool IsIndexeableIndex(string sPageText)
        {
            var pattern = "<META.*\\s+name=\"robots\"\\s+content=\"\\w*\\W*(?<match>noindex)\\W*\\w*\"\\s*.*>";
            var reg_exp = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            var m = reg_exp.Match(sPageText);
            foreach (Group g in m.Groups)
            {
                if (g.Value != null && g.Value != "")
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Same structure as IsIndexeableIndex, but a match returns true.
        /// </summary>
        private bool IsDorvatorMustIndex(string sPageText)
        {
            var pattern = "<META.*\\s+name=\"dnncrawler\"\\s+content=\"\\w*\\W*(?<match>doindex)\\W*\\w*\"\\s*.*>";
            var reg_exp = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            var m = reg_exp.Match(sPageText);
            foreach (Group g in m.Groups)
            {
                if (g.Value != null && g.Value != "")
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns the inner text of the first title element, which can be empty. When no title
        /// element exists it returns "|------|".
        /// </summary>
        internal static string GetTitleTag(string sPageText)
        {
            var pattern = "<title>(?<title>(.|\n)*?)</title>";
            var reg_exp = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            var matches = reg_exp.Matches(sPageText);

            // Report on each match.
            if (matches != null && matches.Count > 0)
            {
                var m = matches[0];
                var g = m.Groups["title"];
                if (g.Value != null)
                {
                    return g.Value;
                }
                
                return "|------|";
            }
            
            return "|------|";
        }

        /// <summary>
        /// Joins every group of the first match, each followed by a space: the whole matched tag
        /// text (group 0) and then the captured content. With no match this yields two spaces.
        /// </summary>
        internal static string GetMetaTags(string pageText)
        {
            var pattern = "<META.*\\s+name=\"description\"\\s+content=\"(?<description>[^\"]+)\"\\s*.*>|<META.*\\s+name=\"keywords\"\\s+content=\"(?<description>[^\"]+)\"\\s*.*>";
            var reg_exp = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            var m = reg_exp.Match(pageText);
            string Header = string.Empty;
            foreach (Group g in m.Groups)
            {
                Header = Header + g.Value + " ";
            }

            return Header;
        }

        /// <summary>
        /// The order matters. Script and style blocks go first so their code is never seen as text.
        /// Sub tags are removed while their text is kept. Comments go before tag stripping so that
        /// tags inside them are not read as markup.
        /// </summary>
        internal static string StripTags(string strPage)
        {
            var pattern = string.Empty;
            Regex reg_exp = null;

            // remove <script> blocks
            pattern = "<script\\b[^>]*>.*?</script>|<style\\b[^>]*>.*?</style>";
            reg_exp = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            strPage = reg_exp.Replace(strPage, " ");

            // remove <sub> text
            pattern = "<sub\\b[^>]*>|</sub\\b[^>]*>";
            reg_exp = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            strPage = reg_exp.Replace(strPage, string.Empty);

            // remove <!-- --> blocks
            pattern = "<!--(.|\\s)*?-->";
            reg_exp = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            strPage = reg_exp.Replace(strPage, string.Empty);

            // strip tags
            var oRem = new RemoveHTMLTagsAuxClass(strPage);
            // Tag removal runs on its own thread with a 5-second limit. On timeout the thread is
            // aborted and a plain regex replaces each tag with a space instead.
            var HtmlCleanupThread = new Thread(oRem.RemoveHtml);
            HtmlCleanupThread.Start();
            if (HtmlCleanupThread.Join(5000))
            {
                strPage = oRem.HTML;
            }
            else
            {
                try
                {
                    HtmlCleanupThread.Abort();
                }
                catch (Exception ex)
                {
                    DorvatorLog.Error(ex);
                }

                pattern = "<[^>]*>";
                reg_exp = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
                strPage = reg_exp.Replace(strPage, " ");
            }

            // convert '&nbsp' to ' '
            pattern = "&nbsp;";
            reg_exp = new Regex(pattern, RegexOptions.IgnoreCase);
            strPage = reg_exp.Replace(strPage, " ");

            // remove unnecesany space
            pattern = @"\s{2,}";
            reg_exp = new Regex(pattern, RegexOptions.IgnoreCase);
            strPage = reg_exp.Replace(strPage, " ");

            // convert '&XXXX;' to 'X'
            pattern = @"&[a-zA-Z]{2,6};";
            reg_exp = new Regex(pattern, RegexOptions.IgnoreCase);
            strPage = reg_exp.Replace(strPage, new MatchEvaluator(DecodeMatch));

            return strPage;
        }

        /// <summary>
        /// Fetches m_uri and dispatches on the content type. Any exception is caught here and
        /// returns null, which makes Process skip link scanning. The response is always closed in
        /// finally.
        /// </summary>
        private string GetPage()
        {
            WebResponse webresponse = null;
            var sResponse = "";

            try
            {
                var oWebRequest = (HttpWebRequest)WebRequest.Create(m_uri);
                // The callback is added to the process-wide ServicePointManager, so it applies to
                // every later HTTPS request.
                if (m_uri.Scheme.ToLower().Equals("https"))
                {
                    var oTrust = new TrustAllCertificatePolicy();
                    ServicePointManager.ServerCertificateValidationCallback += oTrust.OnValidationCallback;
                }
               
                if (m_windowsAuthentication)
                {
                    try
                    {
                        // Once authenticated, AssociateRequestAuthentication to PortalID and Status
                        if (m_portalId != Int32.MinValue)
                        {
                            if (m_WinCookie == null)
                            {
                                var sStatus = "WinProcess";
                                // With portal 3 the cookie is named "authentication.status.3". Its
                                // encrypted ticket carries "WinProcess" as user data and expires
                                // 24 hours after creation.
                                var sKey = "authentication.status." + m_portalId;
                                var oAuthTicket = new FormsAuthenticationTicket(1, sKey, DateTime.Now, DateTime.Now.AddHours(24), false, sStatus);
                                var sTicket = FormsAuthentication.Encrypt(oAuthTicket);

                                var oCookie = new Cookie(sKey, sTicket);
                                oCookie.Domain = m_uri.Host;
                                m_WinCookie = oCookie;
                                if (m_CookieContainer == null)
                                {
                                    m_CookieContainer = new CookieContainer();
                                }

                                m_CookieContainer.Add(m_WinCookie);
                            }

                            oWebRequest.CookieContainer = m_CookieContainer;
                        }
                    }
                    catch (Exception ex)
                    {
                        m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - Win Authentication Error: " + ex.Message);
                    }

                    if (m_windowsUser == string.Empty)
                    {
                        // DefaultCredentials is the identity the crawler process runs under.
                        oWebRequest.Credentials = CredentialCache.DefaultCredentials;
                    }
                    else
                    {
                        var myNetworkCredential = new NetworkCredential(m_windowsUser, m_windowsPassword, m_windowsDomain);

                        var myCredentialCache = new CredentialCache();
                        // One credential is registered under each authentication scheme so that
                        // whichever one the server offers can be answered.
                        myCredentialCache.Add(m_uri, "Digest", myNetworkCredential);
                        myCredentialCache.Add(m_uri, "Negotiate", myNetworkCredential);
                        myCredentialCache.Add(m_uri, "Kerberos", myNetworkCredential);
                        myCredentialCache.Add(m_uri, "NTLM", myNetworkCredential);
                        myCredentialCache.Add(m_uri, "Basic", myNetworkCredential);

                        oWebRequest.Credentials = myCredentialCache;
                    }
                }

                if (m_userName != string.Empty)
                {
                    try
                    {
                        if (m_DORVATORCookie == null)
                        {
                            var oAuthTicket = new FormsAuthenticationTicket(1, m_userName, DateTime.Now, DateTime.Now.AddHours(24), false, "SearchSpider");
                            var sTicket = FormsAuthentication.Encrypt(oAuthTicket);

                            // Named with FormsCookieName so the site reads it as its own
                            // forms-authentication cookie for m_userName, with "SearchSpider" as
                            // ticket user data.
                            var oCookie = new Cookie(FormsAuthentication.FormsCookieName, sTicket);
                            oCookie.Domain = m_uri.Host;
                            m_DORVATORCookie = oCookie;
                            if (m_CookieContainer == null)
                            {
                                m_CookieContainer = new CookieContainer();
                            }

                            m_CookieContainer.Add(m_DORVATORCookie);
                        }

                        oWebRequest.CookieContainer = m_CookieContainer;
                    }
                    catch (Exception ex)
                    {
                        m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - DORVATOR Impersonation Error: " + ex.Message);
                    }
                }

                oWebRequest.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0;)";
                oWebRequest.Method = "GET";
                // Only the first request gets the longer timeout; after it the flag stays false
                // for the rest of this worker's run.
                if (m_firstRequest)
                {
                    oWebRequest.Timeout = 50000;
                    m_firstRequest = false;
                }
                else
                {
                    oWebRequest.Timeout = 10000;
                }

                webresponse = oWebRequest.GetResponse();

                // Branch order matters: text/plain is claimed here by the Office filter before the
                // text/ branch further down, and docx has its own branch after this one. Each
                // document branch saves the body, indexes the file and deletes it, and leaves
                // sResponse empty.
                if (webresponse.ContentType.ToLower().IndexOf("msword") >= 0 || webresponse.ContentType.ToLower().IndexOf("excel") >= 0 || webresponse.ContentType.ToLower().IndexOf("powerpoint") >= 0 || webresponse.ContentType.ToLower().IndexOf("project") >= 0 || webresponse.ContentType.ToLower().IndexOf("visio") >= 0 || webresponse.ContentType.ToLower().StartsWith("text/plain"))
                {
                    IndexOfficeDocument(SaveBinaryFile(webresponse), string.Empty);
                }
                else if (webresponse.ContentType.ToLower().IndexOf("application/vnd.openxmlformats-officedocument.wordprocessingml.document") >= 0)
                {
                    IndexOfficeDocument(SaveBinaryFile(webresponse), "docx");
                }
                else if (webresponse.ContentType.ToLower().IndexOf("pdf") >= 0)
                {
                    // Substring test on the raw exclusion string, so ".pdf" anywhere in it skips
                    // PDFs.
                    if (!m_excludedExtensions.Contains(".pdf"))
                    {
                        IndexPdfDocument(SaveBinaryFile(webresponse));
                    }
                }
                else if (webresponse.ContentType.ToLower().IndexOf("application/octet-stream") >= 0)
                {
                    // document management content-type
                    // header: application/octet-stream; content-disposition = attachment: filename ""dir/filename.xls""
                    var sHeadContent = webresponse.Headers["content-disposition"];
                    var sFileName = string.Empty;
                    if (sHeadContent != null)
                    {
                        // Skips the 9 characters of "filename=": 'attachment; filename="q.xls"'
                        // gives '"q.xls"', and the quotes are trimmed below.
                        sFileName = sHeadContent.Substring(sHeadContent.IndexOf("filename=") + 9, sHeadContent.Length - sHeadContent.IndexOf("filename=")-9);
                    }

                    if (sFileName.StartsWith("\"") && sFileName.EndsWith("\""))
                    {
                        sFileName = sFileName.TrimStart('"').TrimEnd('"');
                    }

                    // Encoded the same way convertFilename encodes names, so the extension is
                    // judged as it will be saved. Without a header the name is "", no branch runs
                    // and the body is discarded.
                    sFileName = HttpUtility.UrlEncode(sFileName);
                    if (System.IO.Path.GetExtension(sFileName) != "")
                    {
                        if (Path.GetExtension(sFileName).ToLower()==".doc" || Path.GetExtension(sFileName).ToLower()==".rtf" || Path.GetExtension(sFileName).ToLower()==".txt" || Path.GetExtension(sFileName).ToLower()==".xlsx" || Path.GetExtension(sFileName).ToLower()==".xls" || Path.GetExtension(sFileName).ToLower()==".pptx" || Path.GetExtension(sFileName).ToLower()==".ppt" || Path.GetExtension(sFileName).ToLower()==".mpp")
                        {
                            IndexOfficeDocument(SaveBinaryFile(webresponse), string.Empty);
                        }
                        else if (Path.GetExtension(sFileName).ToLower() == ".docx")
                        {
                            IndexOfficeDocument(SaveBinaryFile(webresponse), "docx");
                        }
                        else if (Path.GetExtension(sFileName).ToLower() == ".pdf" && !m_excludedExtensions.Contains(".pdf"))
                        {
                            IndexPdfDocument(SaveBinaryFile(webresponse));
                        }
                    }
                }
                else if (webresponse.ContentType.ToLower().StartsWith("text/") == false)
                {
                    // currently it will only index HTML links and text/* link types
                    if (m_indexOnly == false)
                    {
                        SaveBinaryFile(webresponse);
                    }
                    else
                    {
                        m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - Skipped previous URI as its ContentType is unindexable: " + webresponse.ContentType);
                    }
                }
                else if (m_indexOnly)
                {
                    if (m_encodingMode == "Q")
                    {
                        sResponse = GetQuickResponse(webresponse);
                    }
                    else
                    {
                        sResponse = GetDeepResponse(webresponse);
                    }

                    IndexHTML(sResponse);
                }
                else
                {
                    // In save mode the body is read the same way and saved, and GetPage returns it
                    // so that its links are followed.
                    sResponse = m_encodingMode == "Q" ? GetQuickResponse(webresponse) : GetDeepResponse(webresponse);
                    SaveTextFile(sResponse);
                }
            }
            catch (Exception ex)
            {
                // An error status (such as 404) brings its response on the exception, and it holds
                // the connection the same way until it is closed.
                var webException = ex as WebException;
                if (webException != null && webException.Response != null)
                {
                    webException.Response.Close();
                }

                m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - An error occurred while downloading the previous URI: " + ex.Message);
                return null;
            }
            finally
            {
                if (webresponse != null)
                {
                    webresponse.Close();
                }
            }

            // Only the HTML and text branches fill sResponse. Every document branch returns "",
            // which ProcessPage scans for links and finds none.
            return sResponse;
        }

        // create unicode filestream
        private string GetDeepResponse(WebResponse oWebResponse)
        {
            string CharSet = null;
            string ContentType = null;
            Stream oStream = null;
            MemoryStream target = null;
            StreamReader reader = null;
            var bufferString = string.Empty;
            Encoding encode = null;

            try
            {
                oStream = oWebResponse.GetResponseStream();

                // Read the stream into a memory stream
                target = new MemoryStream();
                var olddata = new byte[8192];
                var bytesRead = oStream.Read(olddata, 0, olddata.Length);
                while (bytesRead > 0)
                {
                    target.Write(olddata, 0, bytesRead);
                    bytesRead = oStream.Read(olddata, 0, olddata.Length);
                }

                // Reading the beginning of the stream with another streamreader to look at the <META>-tag and content-type header
                // Seek back to beginning...
                target.Seek(0, SeekOrigin.Begin);
                reader = new StreamReader(target, Encoding.ASCII);
                bufferString = reader.ReadToEnd();

                ContentType = oWebResponse.Headers["content-type"];
                if (ContentType != null)
                {
                    // Takes the characters after "charset=" up to a quote: "text/html;
                    // charset=utf-8" yields "utf-8".
                    var pattern = "charset=\\\"?(?<description>[^\\\"]+)\\s*";
                    var reg_exp = new Regex(pattern, RegexOptions.IgnoreCase);
                    var m = reg_exp.Match(ContentType);
                    var g = m.Groups["description"];
                    CharSet = g.Value;
                }

                // When the header names no charset, the body is searched the same way, so '<meta
                // charset="utf-8">' gives "utf-8" because the optional quote is skipped before
                // capture.
                if (CharSet == null || CharSet == string.Empty)
                {
                    if (bufferString != null || bufferString != string.Empty)
                    {
                        var pattern = "charset=\\\"?(?<description>[^\\\"]+)\\s*";
                        var reg_exp = new Regex(pattern, RegexOptions.IgnoreCase);
                        var m = reg_exp.Match(bufferString);
                        var g = m.Groups["description"];
                        CharSet = g.Value;
                    }
                }

                // With no charset, or a name GetEncoding rejects, the body is decoded as
                // iso-8859-1.
                if (CharSet == null || CharSet == string.Empty)
                {
                    // ISO - 8859 - 1 --> Latin alphabet No. 1
                    encode = Encoding.GetEncoding("iso-8859-1");
                }
                else
                {
                    // Encode with the specified encoding...
                    try
                    {
                        encode = Encoding.GetEncoding(CharSet);
                    }
                    catch
                    {
                        encode = Encoding.GetEncoding("iso-8859-1");
                    }
                }

                // The memory stream is rewound so that the second reader decodes the full body
                // from the start.
                target.Seek(0, SeekOrigin.Begin);
                reader = new StreamReader(target, encode);
                bufferString = reader.ReadToEnd();
            }
            finally
            {
                if (oStream != null)
                {
                    oStream.Close();
                }

                if (target != null)
                {
                    target.Close();
                }

                if (reader != null)
                {
                    reader.Close();
                }
            }

            return bufferString;
        }

        // Create stream
        private string GetQuickResponse(WebResponse oWebResponse)
        {
            string CharSet = null;
            string ContentType = null;

            Stream oStream = null;
            StreamReader reader = null;
            var bufferString = string.Empty;

            Encoding encode = null;

            try
            {
                ContentType = oWebResponse.Headers["content-type"];
                if (ContentType != null)
                {
                    var pattern = "charset=\\\"?(?<description>[^\\\"]+)\\s*";
                    var reg_exp = new Regex(pattern, RegexOptions.IgnoreCase);
                    var m = reg_exp.Match(ContentType);
                    var g = m.Groups["description"];
                    CharSet = g.Value;
                }

                if (CharSet == null || CharSet == string.Empty)
                {
                    // ISO - 8859 - 1 --> Latin alphabet No. 1
                    encode = Encoding.GetEncoding("iso-8859-1");
                }
                else
                {
                    try
                    {
                        encode = Encoding.GetEncoding(CharSet);
                    }
                    catch
                    {
                        encode = Encoding.GetEncoding("iso-8859-1");
                    }
                }

                oStream = oWebResponse.GetResponseStream();

                reader = new StreamReader(oStream, encode);

                bufferString = reader.ReadToEnd();
            }
            finally
            {
                if (oStream != null)
                {
                    oStream.Close();
                }

                if (reader != null)
                {
                    reader.Close();
                }
            }

            return bufferString;
        }

        /// <summary>
        /// Turns one raw link into an absolute URI and hands it to the Spider unless a rule drops
        /// it. Links using javascript:, an unparsable form, another scheme or another host are
        /// dropped. linkclick.aspx links need a link= or fileticket= value, and excluded extensions
        /// are dropped. Terms, privacy, login and register pages pass once each, while logoff and
        /// webresource.axd pages never pass.
        /// </summary>
        private void ProcessLink(string link)
        {
            Uri uri;
            var bUrlIndexeable = true;

            var sLink = link;

            sLink = sLink.Replace("'", "%27");

            // HTML-escaped ampersands and JSON-style "\/" slashes are undone before URL decoding,
            // and the fragment is cut, so "/a.aspx#top" and "/a.aspx" end up as the same URI.
            sLink = sLink.Replace("&amp;", "&");

            sLink = sLink.Replace("\\/", "/");

            sLink = HttpUtility.UrlDecode(sLink);

            if (sLink.IndexOf("#") >= 0)
            {
                sLink = sLink.Substring(0, sLink.IndexOf("#"));
            }

            if (sLink.IndexOf("?") == 0)
            {
                int Pos;
                Pos = m_uri.AbsoluteUri.IndexOf("?");
                if (Pos >= 0)
                {
                    sLink = m_uri.AbsoluteUri.Substring(0, Pos).Trim('/') + sLink.Trim('/');
                }
                else
                {
                    sLink = m_uri.AbsoluteUri.Trim('/') + sLink.Trim('/');
                }
            }

            if (sLink.IndexOf("javascript:") == 0)
            {
                return;
            }

            try
            {
                // Relative links resolve against the page being processed, so "../b.aspx" depends
                // on m_uri's folder.
                uri = new Uri(m_uri, sLink);
            }
            catch (UriFormatException)
            {
                m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - Invalid URI: " + HttpUtility.HtmlEncode(sLink));

                return;
            }

            // don't process 'link' types
            if (uri.Scheme.ToLower().Equals("http") == false && uri.Scheme.ToLower().Equals("https") == false)
            {
                return;
            }

            // if the host is not the same then return
            if (!uri.Host.ToLower().Equals(m_uri.Host.ToLower()) && !uri.Host.Replace("www.", string.Empty).ToLower().Equals(m_uri.Host.ToLower()))
            {
                return;
            }

            string sLowUrl;
                        sLowUrl = uri.AbsoluteUri.ToLower();
            if (sLowUrl.IndexOf("linkclick.aspx") >= 0)
            {
                var pattern = "link=(?<description>[^&]+)|fileticket=(?<description>[^&]+)";
                var reg_exp = new Regex(pattern, RegexOptions.IgnoreCase);
                var m = reg_exp.Match(sLowUrl);
                var g = m.Groups["description"];
                if (g.Value != null && g.Value != string.Empty)
                {
                    // Will throw exception if not valid Uri
                    try
                    {
                        // An absolute URI pointing at another host is dropped. A relative value or
                        // a file ticket throws here and goes on to the catch.
                        var uriTmp = new Uri(g.Value);
                        if (!uriTmp.Host.ToLower().Equals(m_uri.Host.ToLower()))
                        {
                            return;
                        }
                    }
                    catch
                    {
                        // verify with link instead of sLink
                        try
                        {
                            m = reg_exp.Match(link);
                            g = m.Groups["description"];
                            if (g.Value != null && g.Value != string.Empty)
                            {
                                // Swaps the lowercased parameter in sLowUrl for the text matched
                                // in the original link, so the queued URI keeps the parameter's
                                // original case and encoding.
                                var sLinkEnc = reg_exp.Replace(sLowUrl, m.Captures[0].ToString());
                                uri = new Uri(sLinkEnc);
                            }
                        }
                        catch
                        {
                        }
                    }
                }
                else
                {
                    return;
                }

                // Substring test against the whole lowercased URL. Blank entries are ignored
                // because IndexOf("") returns 0 and would otherwise exclude every link.
                for (var i = 0; i < m_excludedExtensionsArray.Length; i++)
                {
                    // check to see if the URL contains the excluded extension
                    if (sLowUrl.IndexOf(m_excludedExtensionsArray[i]) >= 0)
                    {
                        if (m_excludedExtensionsArray[i].Trim() != string.Empty)
                        {
                            bUrlIndexeable = false;
                            break;
                        }
                    }
                }
            }
            else if (sLowUrl.IndexOf("/ctl/terms/") >= 0 || sLowUrl.IndexOf("ctl=terms") >= 0 || sLowUrl.IndexOf("terms.aspx") >= 0)
            {
                // The once-only flags are per worker, so each worker can still queue one copy of
                // these pages.
                if (m_TermsSpidered)
                {
                    bUrlIndexeable = false;
                }
                else
                {
                    m_TermsSpidered = true;
                }
            }
            else if (sLowUrl.IndexOf("/ctl/privacy/") >= 0 || sLowUrl.IndexOf("ctl=privacy") >= 0 || sLowUrl.IndexOf("privacy.aspx") >= 0)
            {
                if (m_PrivacySpidered)
                {
                    bUrlIndexeable = false;
                }
                else
                {
                    m_PrivacySpidered = true;
                }
            }
            else if (sLowUrl.IndexOf("/ctl/login/") >= 0 || sLowUrl.IndexOf("ctl=login") >= 0 || sLowUrl.IndexOf("login.aspx") >= 0)
            {
                if (m_LoginSpidered)
                {
                    bUrlIndexeable = false;
                }
                else
                {
                    m_LoginSpidered = true;
                }
            }
            else if (sLowUrl.IndexOf("/ctl/register/") >= 0 || sLowUrl.IndexOf("ctl=register") >= 0 || sLowUrl.IndexOf("register.aspx") >= 0)
            {
                if (m_RegisterSpidered)
                {
                    bUrlIndexeable = false;
                }
                else
                {
                    m_RegisterSpidered = true;
                }
            }
            else if (uri.AbsolutePath.ToLower().EndsWith("logoff.aspx"))
            {
                // do not spider logoff pages
                bUrlIndexeable = false;
            }
            else if (sLowUrl.IndexOf("webresource.axd?") >= 0)
            {
                // do not spider dorvator internal pages
                bUrlIndexeable = false;
            }
            else
            {
                var pos = sLowUrl.LastIndexOf(".");
                var sExt = string.Empty;
                if (pos > 0)
                {
                    sExt = sLowUrl.Substring(pos, sLowUrl.Length - pos);
                    if (sExt.Contains("?"))
                    {
                        sExt = sExt.Substring(0, sExt.IndexOf("?"));
                    }

                    // check to see if the extension is one of the excluded extensions
                    if (Array.Exists(m_excludedExtensionsArray, e => e.Trim() == sExt))
                    {
                        bUrlIndexeable = false;
                    }
                }
            }

            if (bUrlIndexeable)
            {
                m_spider.addURI(uri, m_portalId);
            }
        }

        /// <summary>
        /// Scans a fetched page for link targets and passes each non-empty one to ProcessLink. A
        /// robots "nofollow" meta tag suppresses all of them. Comments and nofollow anchors are
        /// removed first so their links are never seen.
        /// </summary>
        private void ProcessPage(string sPage)
        {
            Group g;

            sPage = removeNoFollowLinks(sPage);

            if (IsIndexeableLink(sPage))
            {
                // matches any href
                var sPattern = "\\bhref\\s*=\\W*?([\"'\\W])(?<url>.*?)\\1|\\burl\\s*=\\W*?([\"'\\W])(?<url>.*?)\\2|url:([\\\\'\"\\W]*)(?<url>[^\\\\]*?)\\3";
                var reg_exp = new Regex(sPattern, RegexOptions.IgnoreCase);
                var matches = reg_exp.Matches(sPage);

                // Report on each match.
                foreach (Match match in matches)
                {
                    g = match.Groups["url"];
                    if (g.Value != null && g.Value != string.Empty)
                    {
                        ProcessLink(g.Value);
                    }
                }
            }
        }

        /// <summary>
        /// Replaces comments containing no hyphen, and opening anchor tags with rel=nofollow, by a
        /// space. The anchor text stays but its href is gone. A regex failure is logged and the
        /// page is returned as far as it got.
        /// </summary>
        private string removeNoFollowLinks(string sPage)
        {
            var pattern = string.Empty;
            Regex reg_exp = null;
            try
            {
                pattern = "<!--[^\\-]+-->";
                reg_exp = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
                sPage = reg_exp.Replace(sPage, " ");

                pattern = "<a\\s+[^<>]*?\\s+rel=[\"\\']?\\bnofollow\\b[\"\\']?[^<>]*>";
                reg_exp = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
                sPage = reg_exp.Replace(sPage, " ");
            }
            catch (Exception ex)
            {
                m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - Error on inactive links:" + ex);
            }

            return sPage;
        }

        /// <summary>
        /// Unlike the noindex check it runs without Singleline, so ".*" stops at line ends and the
        /// robots meta tag must sit on one line to be found.
        /// </summary>
        private bool IsIndexeableLink(string sPageText)
        {
            var pattern = "<META.*\\s+name=\"robots\"\\s+content=\"\\w*\\W*(?<match>nofollow)\\W*\\w*\"\\s*.*>";
            var reg_exp = new Regex(pattern, RegexOptions.IgnoreCase);
            var m = reg_exp.Match(sPageText);
            foreach (Group g in m.Groups)
            {
                if (g.Value != null && g.Value != string.Empty)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Runs until the Spider's shared Quit flag is set. A null from ObtainWork sets Quit, which
        /// stops the other workers too. WorkerBegin and WorkerEnd bracket each page so the Spider
        /// can track busy workers. GetPage handles its own failures, so an exception reaching the
        /// catch comes from the other calls; it ends this worker's bracket and stops the crawl.
        /// </summary>
        public void Process()
        {
            try
            {
                while (!m_spider.Quit)
                {
                    m_uri = m_spider.ObtainWork();

                    if (m_uri != null)
                    {
                        // mark a thread as busy
                        m_spider.SpiderDone.WorkerBegin();

                        // grab a document
                        var sPage = GetPage();

                        // process the document
                        if (sPage != null)
                        {
                            ProcessPage(sPage);
                        }

                        // mark thread as done
                        m_spider.SpiderDone.WorkerEnd();
                    }
                    else
                    {
                        m_spider.Quit = true;
                    }
                }
            }
            catch (Exception ex)
            {
                if (m_spider != null)
                {
                    m_spider.SpiderDone.WorkerEnd();
                    m_spider.Quit = true;
                }

                m_spider.ReportTo.ScheduleHistoryItem.AddLogNote("SearchCrawler - General error: " + ex);
            }
        }

        /// <summary>
        /// Starts Process on a new thread and joins it, so start returns only after this worker has
        /// finished.
        /// </summary>
        public void start()
        {
            var ts = new ThreadStart(Process);

            m_thread = new Thread(ts);

            m_thread.Start();
            m_thread.Join();
        }

        public class TrustAllCertificatePolicy
        {
            /// <summary>
            /// Accepts a server certificate only when there are no SSL policy errors; a certificate
            /// with any error fails validation.
            /// </summary>
            public bool OnValidationCallback(object sender, X509Certificate cert, X509Chain chain, System.Net.Security.SslPolicyErrors errors)
            {
                return errors == System.Net.Security.SslPolicyErrors.None;
            }
        }
   }
}
