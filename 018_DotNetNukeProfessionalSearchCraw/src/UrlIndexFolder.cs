using System;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// The index of a crawled site or of a portal directory's URL: named after host, port and path.
    /// </summary>
    public class UrlIndexFolder : IndexFolder
    {
        private readonly Uri _uri;

        public UrlIndexFolder(string indexPath, Uri uri) : base(indexPath)
        {
            _uri = uri;
        }

        public UrlIndexFolder(string indexPath, string url) : this(indexPath, new Uri(url))
        {
        }

        protected override string FolderName
        {
            get { return ToFolderName(_uri.Authority + _uri.AbsolutePath); }
        }
    }
}
