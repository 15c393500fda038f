namespace DotNetNuke.Professional.DocumentLibrary
{
    using System;
    using System.Collections;

    /// <summary>
    /// FileUploader output parameters container class
    /// </summary>
    public class FileUploaderExecutedEventArgs : EventArgs
    {
        #region Public Fields

        /// <summary>
        /// Id of last uploaded document
        /// </summary>
        public int DocumentId = -1;

        /// <summary>
        /// List of uploaded documents ids
        /// </summary>
        public ArrayList DocumentIds;

        /// <summary>
        /// Indicates whether the folder is moderated or not.
        /// </summary>
        public bool IsFolderModerated;

        /// <summary>
        /// Indicates whether the document is to be shown in document details view 
        /// in document library 
        /// </summary>
        public bool ShowDocumentProperties;

        /// <summary>
        /// Javascript to be executed at end of all uploads
        /// </summary>
        public string JavaScript = "";

        #endregion
    }
}
