// Stand-in for the platform's file (Files table joined with its folder).
using System;

namespace DotNetNuke.Services.FileSystem
{
    [Serializable]
    public partial class FileInfo : IFileInfo
    {
        public int FileId { get; set; }

        public int PortalId { get; set; }

        public string FileName { get; set; }

        public string Folder { get; set; }

        public int FolderId { get; set; }

        public int FolderMappingID { get; set; }

        public long Size { get; set; }

        public DateTime LastModificationTime { get; set; }
    }
}
