// Stand-in for the platform's file manager: the portal's files (Files table); the folder provider
// of the file's folder mapping keeps the content.
using System.IO;
using System.Web;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Services.FileSystem
{
    public partial class FileManager
    {
        private const string FileSelect = "SELECT f.*, fo.FolderMappingID FROM Files f JOIN Folders fo ON fo.FolderID = f.FolderID ";
        private static readonly FileManager instance = new FileManager();

        public static FileManager Instance
        {
            get { return instance; }
        }

        /// <summary>
        /// This stub adds the file whatever its extension, unlike DotNetNuke, which throws when the
        /// extension is not on the host's whitelist.
        /// </summary>
        public virtual IFileInfo AddFile(IFolderInfo folder, string fileName, Stream fileContent)
        {
            FolderProvider provider = FolderManager.GetProvider(folder);
            provider.AddFile(folder, fileName, fileContent);
            IFileInfo file = GetFile(folder, fileName);
            long size = provider.GetFileSize(file);
            if (file.FileId > 0)
            {
                DataProvider.Instance().Execute("UPDATE Files SET Size = @p1, LastModificationTime = NOW() WHERE FileId = @p0", file.FileId, size);
            }
            else
            {
                DataProvider.Instance().Execute(
                    "INSERT INTO Files (PortalId, FileName, Extension, Size, ContentType, Folder, FolderID, UniqueId, VersionGuid, LastModificationTime, CreatedOnDate) " +
                    "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, UUID(), UUID(), NOW(), NOW())",
                    folder.PortalID, fileName, Path.GetExtension(fileName).TrimStart('.'), size, MimeMapping.GetMimeMapping(fileName), folder.FolderPath, folder.FolderID);
            }
            return GetFile(folder, fileName);
        }

        /// <summary>The file's row, or (for a file the provider holds but no row names yet) a file of that folder.</summary>
        public virtual IFileInfo GetFile(IFolderInfo folder, string fileName)
        {
            // Where no row matches, this stub returns a FileInfo with FileId -1 instead of null as
            // DotNetNuke does, and AddFile relies on that -1 to choose INSERT over UPDATE.
            return CBO.FillObject<FileInfo>(DataProvider.Instance().Query(FileSelect + "WHERE f.FolderID = @p0 AND f.FileName = @p1", folder.FolderID, fileName))
                   ?? new FileInfo {FileId = -1, PortalId = folder.PortalID, FileName = fileName, Folder = folder.FolderPath, FolderId = folder.FolderID, FolderMappingID = folder.FolderMappingID};
        }

        public virtual bool FileExists(IFolderInfo folder, string fileName)
        {
            return FolderManager.GetProvider(folder).FileExists(folder, fileName);
        }

        public virtual Stream GetFileContent(IFileInfo file)
        {
            return GetProvider(file).GetFileStream(file);
        }

        public virtual string GetUrl(IFileInfo file)
        {
            return GetProvider(file).GetFileUrl(file);
        }

        public virtual IFileInfo RenameFile(IFileInfo file, string newFileName)
        {
            GetProvider(file).RenameFile(file, newFileName);
            DataProvider.Instance().Execute("UPDATE Files SET FileName = @p1, Extension = @p2 WHERE FileId = @p0", file.FileId, newFileName, Path.GetExtension(newFileName).TrimStart('.'));
            return GetFile(FolderManager.Instance.GetFolder(file.FolderId), newFileName);
        }

        public virtual void DeleteFile(IFileInfo file)
        {
            GetProvider(file).DeleteFile(file);
            DataProvider.Instance().Execute("DELETE FROM Files WHERE FileId = @p0", file.FileId);
        }

        private static FolderProvider GetProvider(IFileInfo file)
        {
            return FolderManager.GetProvider(FolderMappingController.Instance.GetFolderMapping(file.FolderMappingID));
        }
    }
}
