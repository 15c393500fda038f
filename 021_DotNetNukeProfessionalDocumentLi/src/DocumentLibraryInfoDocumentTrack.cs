namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// A subscriber to change mails of a document, directly or through its folder.
    /// </summary>
    public class DocumentLibraryInfoDocumentTrack
    {
        public int FolderId { get; set; }
        public int PortalId { get; set; }
        public string DocumentName { get; set; }
        public string DORVATORUserEmail { get; set; }
    }
}
