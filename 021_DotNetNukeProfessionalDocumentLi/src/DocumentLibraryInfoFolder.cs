namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// A folder row of the library (dl_Folder), filled by CBO.
    /// </summary>
    public class DocumentLibraryInfoFolder
    {
        public int FolderId { get; set; }
        public string FolderName { get; set; }
        public string FolderPath { get; set; }
        public int FolderLevel { get; set; }
        public bool FolderDirectViewOnly { get; set; }
        public string FolderDirectKey { get; set; }
        public bool FolderTrackOn { get; set; }
        public int PortalId { get; set; }
    }
}
