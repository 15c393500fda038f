// Stand-in for the platform's folder provider: where a folder mapping keeps its folders and files.
// The provider type of a mapping is looked up in web.config (dotnetnuke/folder providers).
using System;
using System.Collections.Generic;
using System.IO;
using DotNetNuke.Framework.Providers;

namespace DotNetNuke.Services.FileSystem
{
    public abstract partial class FolderProvider
    {
        /// <summary>
        /// This stub builds a new provider from the folder provider configuration on every call,
        /// where the platform gets registered providers from its component factory.
        /// </summary>
        public static FolderProvider Instance(string friendlyName)
        {
            var provider = (Provider) ProviderConfiguration.GetProviderConfiguration("folder").Providers[friendlyName];
            if (provider == null)
            {
                throw new InvalidOperationException("No folder provider is configured under the name " + friendlyName + ".");
            }
            return (FolderProvider) Activator.CreateInstance(Type.GetType(provider.Type, true, true));
        }

        public abstract void AddFile(IFolderInfo folder, string fileName, Stream content);
        public abstract void AddFolder(string folderPath, FolderMappingInfo folderMapping);
        public abstract void DeleteFile(IFileInfo file);
        public abstract void DeleteFolder(IFolderInfo folder);
        public abstract bool FileExists(IFolderInfo folder, string fileName);
        public abstract bool FolderExists(string folderPath, FolderMappingInfo folderMapping);
        public abstract FileAttributes? GetFileAttributes(IFileInfo file);
        public abstract string[] GetFiles(IFolderInfo folder);
        public abstract long GetFileSize(IFileInfo file);
        public abstract Stream GetFileStream(IFileInfo file);
        public abstract Stream GetFileStream(IFolderInfo folder, string fileName);
        public abstract string GetFileUrl(IFileInfo file);
        public abstract string GetFolderProviderIconPath();
        public abstract DateTime GetLastModificationTime(IFileInfo file);
        public abstract IEnumerable<string> GetSubFolders(string folderPath, FolderMappingInfo folderMapping);
        public abstract bool IsInSync(IFileInfo file);
        public abstract void RenameFile(IFileInfo file, string newFileName);
        public abstract void RenameFolder(IFolderInfo folder, string newFolderName);
        public abstract void SetFileAttributes(IFileInfo file, FileAttributes fileAttributes);
        public abstract bool SupportsFileAttributes();
        public abstract void UpdateFile(IFileInfo file, Stream content);
        public abstract void UpdateFile(IFolderInfo folder, string fileName, Stream content);
    }
}
