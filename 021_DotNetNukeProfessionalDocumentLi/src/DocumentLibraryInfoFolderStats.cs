/*
 * A plain property bag: one folder's view count with its hierarchy and tab names, a timestamp, and
 * the user's name and full name.
 */
using System;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// A row of the folder statistics.
    /// </summary>
    public class DocumentLibraryInfoFolderStats
    {
        public int FolderId { get; set; }
        public string FolderHierarchy { get; set; }
        public string TabName { get; set; }
        public int Views { get; set; }
        public DateTime FolderStatsTimestamp { get; set; }
        public string DORVATORUserName { get; set; }
        public string DORVATORUserFullName { get; set; }
    }
}
