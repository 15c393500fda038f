using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Web.Configuration;
using DotNetNuke.ComponentModel;
using DotNetNuke.Entities.Controllers;
using DotNetNuke.Entities.Users;
using DotNetNuke.Professional.SearchCrawler.SearchSpider.Components;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// Shares one work queue among the worker threads. Every access to the queue and to both
    /// duplicate tables is under lock(this), and Monitor.Wait/Pulse on that same lock hands work to
    /// idle workers.
    /// </summary>
    public class Spider {
        readonly Done m_done = new Done( );
        Hashtable m_already;
        Hashtable m_alreadyDORVATOR;
        Uri m_base;
        bool m_indexOnly;
        bool m_quit;
        SearchSpider m_spiderSchedulerClient;
        long m_startTime;
        int m_urlCount;
        Queue m_workload;

        /// <summary>
        /// Initializes a new instance of the <see cref="Spider"/> class.
        /// </summary>
        public Spider( ) {
            reset( );
        }

        /// <summary>
        /// Gets or sets the base URI.
        /// </summary>
        /// <value>The base URI.</value>
        public Uri BaseURI {
            get { return m_base; }
            set { m_base = value; }
        }

        /// <summary>
        /// Gets or sets the output path.
        /// </summary>
        /// <value>The output path.</value>
        public string OutputPath { get; set; }

        /// <summary>
        /// Gets or sets the report to.
        /// </summary>
        /// <value>The report to.</value>
        public SearchSpider ReportTo {
            get { return m_spiderSchedulerClient; }
            set { m_spiderSchedulerClient = value; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="Spider"/> is quit.
        /// </summary>
        /// <value><c>true</c> if quit; otherwise, <c>false</c>.</value>
        public bool Quit {
            get { return m_quit; }
            set { m_quit = value; }
        }

        /// <summary>
        /// Gets the spider done.
        /// </summary>
        /// <value>The spider done.</value>
        public Done SpiderDone {
            get { return m_done; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [index only].
        /// </summary>
        /// <value><c>true</c> if [index only]; otherwise, <c>false</c>.</value>
        public bool IndexOnly {
            get { return m_indexOnly; }
            set { m_indexOnly = value; }
        }

        /// <summary>
        /// Resets the spider to default values.
        /// </summary>
        public void reset( ) {
            // Clears the duplicate tables so that URLs from an earlier crawl can be queued again.
            // Start does not call this, so one instance keeps its history across Start calls
            // unless reset is called.
            m_already = new Hashtable( );
            m_alreadyDORVATOR = new Hashtable( );
            m_DuplicatePatterns = new SearchSpiderDuplicatePatterns().GetDuplicatePatterns();
            m_workload = new Queue( );
            m_quit = false;
        }
        ArrayList m_DuplicatePatterns;

        /// <summary>
        /// Adds the URI to the list of URIs to visit (if not already in it).
        /// </summary>
        /// <param name="uri">Root URI</param>
        /// <param name="iPortalId">portal ID</param>
        public void addURI(Uri uri, int iPortalId) {
            lock (this) {
                Uri rewrittenUri = null;

                // Int32.MinValue means there is no portal, so the friendly-URL rewrite is skipped.
                if (iPortalId != Int32.MinValue) {
                    //Test for FriendlyUrls being on and rewrite the url
                    string useFriendlyUrls = HostController.Instance.GetSettingsDictionary()["UseFriendlyUrls"];
                    if ( !String.IsNullOrEmpty(useFriendlyUrls) && useFriendlyUrls == "Y" )
                    {
                        rewrittenUri = new Uri(UrlRewriter.RewriteUrl(uri));
                    }
                }


                //Normalize url
                string newURL = rewrittenUri != null ? rewrittenUri.AbsoluteUri.ToLower() : uri.AbsoluteUri.ToLower();
                if (newURL.Substring(8).IndexOf("//") >= 0) {
                    const string pattern = @"//+";
                    Regex xx = new Regex(pattern, RegexOptions.IgnoreCase);
                    string newURL2 = newURL.Substring(0, 8) + xx.Replace(newURL.Substring(8), "/");
                    if (newURL2 != newURL) {
                        newURL = newURL2;
                        // The duplicate key is the lowercased, possibly rewritten form, but the
                        // queued Uri is only replaced when slashes were collapsed.
                        uri = new Uri(newURL);
                    }
                }

                //check if URL has already been queued
                if (!m_already.Contains(newURL)) {
                    // The URL is marked before the pattern check, so a URL rejected by the keys
                    // below is never considered again.
                    m_already[newURL] = Status.STATUS_QUEUED;

                    //Check if the url matches any of the Duplicate key patterns
                    bool isAlreadyQueuedByKeys = true;
                    if (m_DuplicatePatterns != null) {

                        // Keys from all patterns are joined into one string. An empty group still
                        // adds a comma so that positions stay distinct, for example "5,,".
                        string DuplicateKeys = "";
                        foreach (string pattern in m_DuplicatePatterns) {
                            Regex regex = new Regex(pattern, RegexOptions.IgnoreCase);
                            Match match;

                            //handle stupid linkclick.aspx?tabid case which would otherwise break the matching pattern
                            if (newURL.IndexOf("linkclick.aspx") >= 0) {                             
                                // Removes "tabid" from linkclick.aspx URLs before matching.
                                string tmpNewUrl = newURL.Replace("tabid", "");
                                match = regex.Match(tmpNewUrl);
                            }
                            else {
                                match = regex.Match(newURL);
                            }

                            //get the capturing groups defined in Duplicate Patterns Xml file
                            //each group represents a querystring key that we must look for
                            if ( match.Groups.Count > 1) {
                                for (int i = 1; i < match.Groups.Count; i++) {
                                    Group g = match.Groups[i];
                                    if (!String.IsNullOrEmpty(g.Value)) {
                                        DuplicateKeys += g.Value + ",";
                                    }
                                    else {
                                        DuplicateKeys += ",";
                                    }
                                }
                            }
                        }
                        // If no pattern captured anything, the key string stays empty and the URL
                        // is enqueued without a key check.
                        if (DuplicateKeys != "") {
                            if (!m_alreadyDORVATOR.Contains(DuplicateKeys)) {
                                m_alreadyDORVATOR[DuplicateKeys] = Status.STATUS_QUEUED;
                            }
                            else {
                                isAlreadyQueuedByKeys = false;
                            }
                        }
                    }

                    //add URL to queue                    
                    if (isAlreadyQueuedByKeys) {
                        m_workload.Enqueue(uri);                        
                    }
                }

                // Pulses even when nothing was enqueued, which wakes a worker that is waiting in
                // ObtainWork.
                Monitor.Pulse(this);
            }
        }

        /// <summary>
        /// Obtains the work.
        /// </summary>
        /// <returns></returns>
        public Uri ObtainWork( ) {
            lock (this) {
                if (m_workload.Count < 1) {
                    // 50,000,000 ticks is 5 seconds. The worker waits only once, and if the queue
                    // is still empty it returns null and stops.
                    Monitor.Wait(this, new TimeSpan(50000000));
                    if (m_workload.Count < 1) {
                        // Passes the wake-up on so that another waiting worker also rechecks the
                        // queue.
                        Monitor.Pulse(this);
                        //We'll return null so that the thread can stop itself
                        return null;
                    }
                }

                Uri uri = (Uri) m_workload.Dequeue( );

                if (m_spiderSchedulerClient != null) {
                    // The counter only advances while ReportTo is set.
                    m_spiderSchedulerClient.SetLastURL(m_urlCount++ + " " + uri);
                }
                return uri;
            }
        }

        /// <summary>
        /// Default Values to connect with.
        /// </summary>
        /// <param name="encoding">Default Encoding.</param>
        /// <param name="userName">User Name (expects DomainName\\UserName)</param>
        public void Start(Uri baseUri, string sitemapUrl, int threads, string encoding, string excluded, string userName, bool windowsAuthentication, string windowsDomain, string windowsUser, string windowsPassword, int portalId, Lucene.Net.Index.IndexWriter iw) {
            m_quit = false;
            m_base = baseUri;

            // Initial URLs are queued before any worker starts, so the first ObtainWork calls find
            // work.
            AddInitialUris(baseUri, sitemapUrl, portalId);

            m_startTime = DateTime.Now.Ticks;
            m_done.Reset( );
            for (int i = 1; i <= threads; i++) {

                //Creating the worker object and passing the indexWriter to it
                DocumentWorker worker = new DocumentWorker( this, m_indexOnly, encoding, excluded, userName, windowsAuthentication, windowsDomain, windowsUser, windowsPassword, portalId, iw) { Number = i };
                worker.start( );
            }
            // Blocks the caller until the workers signal through m_done.
            m_done.WaitBegin( );
            m_done.WaitDone( );
        }

        private void AddInitialUris(Uri baseUri, string sitemapUrl, int portalId)
        {
            // Only an empty string skips the sitemap. A sitemap that is not valid also falls back
            // to the base URI.
            if (sitemapUrl == "")
            {
                addURI(baseUri, portalId);
                return;
            }

            var helper = new SitemapHelper(sitemapUrl);
            if (helper.IsValid)
            {
                foreach (string url in helper.Urls)
                {
                    Uri uri;
                    if (Uri.TryCreate(baseUri, url, out uri) && uri.IsAbsoluteUri)
                    {
                        addURI(uri, portalId);
                    }
                }
            }
            else
            {
                addURI(baseUri, portalId);
            }
        }

        enum Status {
            STATUS_FAILED = 0,
            STATUS_SUCCESS = 1,
            STATUS_QUEUED = 2
        }
    }
}
