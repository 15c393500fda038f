namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// The index of a portal directory ("Portals\0\..."), named as UrlIndexFolder names the
    /// directory's URL under the root URL (a portal alias).
    /// </summary>
    public class DirectoryIndexFolder : IndexFolder
    {
        private readonly string _directory;
        private readonly string _rootUrl;

        public DirectoryIndexFolder(string indexPath, string directory, string rootUrl) : base(indexPath)
        {
            _directory = directory;
            _rootUrl = rootUrl;
        }

        protected override string FolderName
        {
            get { return ToFolderName(_rootUrl + "/" + _directory.Replace("\\", "/")); }
        }
    }
}
