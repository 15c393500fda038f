namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// The index of the Document Library's documents.
    /// </summary>
    public class DocumentLibraryIndexFolder : IndexFolder
    {
        public DocumentLibraryIndexFolder(string indexPath) : base(indexPath)
        {
        }

        protected override string FolderName
        {
            get { return "DocumentLibrary"; }
        }
    }
}
