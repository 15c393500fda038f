// Stand-in for the platform's file contract: a file in a folder of a portal.
using System;

namespace DotNetNuke.Services.FileSystem
{
    public partial interface IFileInfo
    {
        int FileId { get; }

        int PortalId { get; }

        string FileName { get; }

        string Folder { get; }

        int FolderId { get; }

        int FolderMappingID { get; }

        long Size { get; }

        DateTime LastModificationTime { get; }
    }
}
