// Stand-in for the platform's folder manager: the portal's folders (Folders table); the folder
// provider of each folder's mapping keeps the folder itself.
using System.Collections.Generic;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Services.FileSystem
{
    public partial class FolderManager
    {
        private static readonly FolderManager instance = new FolderManager();

        public static FolderManager Instance
        {
            get { return instance; }
        }

        public virtual IFolderInfo GetFolder(int folderId)
        {
            return CBO.FillObject<FolderInfo>(DataProvider.Instance().Query("SELECT * FROM Folders WHERE FolderID = @p0", folderId));
        }

        public virtual IFolderInfo GetFolder(int portalId, string folderPath)
        {
            return CBO.FillObject<FolderInfo>(DataProvider.Instance().Query("SELECT * FROM Folders WHERE PortalID = @p0 AND FolderPath = @p1 ORDER BY FolderID LIMIT 1",
                                                                          portalId, PathUtils.Instance.FormatFolderPath(folderPath)));
        }

        public virtual IEnumerable<IFolderInfo> GetFolders(int portalId)
        {
            return CBO.FillCollection<FolderInfo>(DataProvider.Instance().Query("SELECT * FROM Folders WHERE PortalID = @p0 ORDER BY FolderPath", portalId));
        }

        /// <summary>The subfolders that the folder's provider holds (each gets a Folders row of the same mapping).</summary>
        public virtual IEnumerable<IFolderInfo> GetFolders(IFolderInfo parentFolder)
        {
            FolderMappingInfo mapping = FolderMappingController.Instance.GetFolderMapping(parentFolder.FolderMappingID);
            // This stub lists subfolders from the folder provider and adds a Folders row for each
            // one it lacks, unlike DotNetNuke, which reads the subfolders from its Folders
            // records.
            return GetProvider(mapping).GetSubFolders(parentFolder.FolderPath, mapping)
                .Select(path => GetFolder(parentFolder.PortalID, path) ?? AddFolderRow(parentFolder.PortalID, path, mapping.FolderMappingID, parentFolder.FolderID))
                .ToList();
        }

        public virtual IFolderInfo AddFolder(FolderMappingInfo folderMapping, string folderPath)
        {
            folderPath = PathUtils.Instance.FormatFolderPath(folderPath);
            GetProvider(folderMapping).AddFolder(folderPath, folderMapping);
            IFolderInfo parent = GetFolder(folderMapping.PortalID, ParentPath(folderPath));
            // When the folder already exists, this stub returns the existing row, unlike
            // DotNetNuke, which throws a FolderAlreadyExistsException.
            return GetFolder(folderMapping.PortalID, folderPath) ?? AddFolderRow(folderMapping.PortalID, folderPath, folderMapping.FolderMappingID, parent == null ? (int?) null : parent.FolderID);
        }

        /// <summary>Deletes the folder's files, its subfolders, then the folder.</summary>
        public virtual void DeleteFolder(IFolderInfo folder)
        {
            foreach (IFolderInfo subFolder in GetFolders(folder))
            {
                DeleteFolder(subFolder);
            }
            foreach (string fileName in GetProvider(folder).GetFiles(folder))
            {
                FileManager.Instance.DeleteFile(FileManager.Instance.GetFile(folder, fileName));
            }
            GetProvider(folder).DeleteFolder(folder);
            DataProvider.Instance().Execute("DELETE FROM Files WHERE FolderID = @p0", folder.FolderID);
            DataProvider.Instance().Execute("DELETE FROM Folders WHERE FolderID = @p0", folder.FolderID);
        }

        /// <summary>Renames the folder; its files and subfolders move with it.</summary>
        public virtual void RenameFolder(IFolderInfo folder, string newFolderName)
        {
            string oldPath = folder.FolderPath;
            string newPath = PathUtils.Instance.FormatFolderPath(ParentPath(oldPath) + newFolderName);
            GetProvider(folder).RenameFolder(folder, newFolderName);
            DataProvider.Instance().Execute(
                "UPDATE Folders SET FolderPath = CONCAT(@p2, SUBSTRING(FolderPath, CHAR_LENGTH(@p1) + 1)), LastUpdated = NOW() WHERE PortalID = @p0 AND LEFT(FolderPath, CHAR_LENGTH(@p1)) = @p1",
                folder.PortalID, oldPath, newPath);
            DataProvider.Instance().Execute(
                "UPDATE Files SET Folder = CONCAT(@p2, SUBSTRING(Folder, CHAR_LENGTH(@p1) + 1)) WHERE PortalId = @p0 AND LEFT(Folder, CHAR_LENGTH(@p1)) = @p1",
                folder.PortalID, oldPath, newPath);
        }

        internal static FolderProvider GetProvider(IFolderInfo folder)
        {
            return GetProvider(FolderMappingController.Instance.GetFolderMapping(folder.FolderMappingID));
        }

        internal static FolderProvider GetProvider(FolderMappingInfo mapping)
        {
            return FolderProvider.Instance(mapping.FolderProviderType);
        }

        internal static string ParentPath(string folderPath)
        {
            string path = folderPath.TrimEnd('/');
            return path.Substring(0, path.LastIndexOf('/') + 1);
        }

        private IFolderInfo AddFolderRow(int portalId, string folderPath, int folderMappingId, int? parentId)
        {
            int id = DataProvider.Instance().Execute(
                "INSERT INTO Folders (PortalID, FolderPath, FolderMappingID, ParentID, LastUpdated, UniqueId, VersionGuid) VALUES (@p0, @p1, @p2, @p3, NOW(), UUID(), UUID())",
                portalId, folderPath, folderMappingId, parentId);
            return GetFolder(id);
        }
    }
}
