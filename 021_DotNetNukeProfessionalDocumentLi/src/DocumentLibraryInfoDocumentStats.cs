using System;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// A row of the document statistics and of the tracked documents lists.
    /// </summary>
    public class DocumentLibraryInfoDocumentStats
    {
        public int DocumentId { get; set; }
        public int FolderId { get; set; }
        public string FolderHierarchy { get; set; }
        public string DocumentName { get; set; }
        public string TabName { get; set; }
        public int Downloads { get; set; }
        public DateTime DocumentStatsTimestamp { get; set; }
        public string DORVATORUserName { get; set; }
        public string DORVATORUserFullName { get; set; }
    }
}
