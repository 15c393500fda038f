/*
 * Carries a document row for the library's lists and panes and has no logic. Besides the raw dates
 * it holds preformatted date strings. It records both an uploading and a modifying user, each with
 * id, name and full name. DocumentModerateStatus uses the status enum nested in Security.
 */
using System;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// A document, a version of it or a moderated copy (dl_Document, dl_DocumentVersion, dl_DocumentModerate), filled by CBO.
    /// </summary>
    public class DocumentLibraryInfoDocument
    {
        public int DocumentId { get; set; }
        public int DocumentVersionId { get; set; }
        public int DocumentModerateId { get; set; }
        public Security.DocumentModerateStatus DocumentModerateStatus { get; set; }
        public int FolderId { get; set; }
        public string DocumentName { get; set; }
        public string DocumentNameInternal { get; set; }
        public string DocumentDescription { get; set; }
        /// <summary>
        /// A long, so file sizes beyond the int range fit.
        /// </summary>
        public long DocumentSize { get; set; }
        public DateTime DocumentDate_Uploaded { get; set; }
        public DateTime DocumentDate_Modified { get; set; }
        public DateTime DocumentDate_Expiration { get; set; }
        public string DocumentDate_UploadedFormatted { get; set; }
        public string DocumentDate_ModifiedFormatted { get; set; }
        public int DORVATORUserId_Uploaded { get; set; }
        public string DORVATORUserName_Uploaded { get; set; }
        public string DORVATORUserFullName_Uploaded { get; set; }
        public int DORVATORUserId_Modified { get; set; }
        public string DORVATORUserName_Modified { get; set; }
        public string DORVATORUserFullName_Modified { get; set; }
        public bool DocumentTrackOn { get; set; }
        public bool DocumentVersionsExist { get; set; }
        public string FolderName { get; set; }
    }
}
