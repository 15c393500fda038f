/*
 * Carries the inputs of one synchronization run: portal, module and folder ids, root path, user
 * details, an optional Windows token, the log folder and a lock object shared by every instance.
 */
using System;
using System.IO;

namespace DotNetNuke.Professional.DocumentLibrary
{
    public class SynchronizationParameter
    {
        public int PortalId { get; set; }
        /// <summary>
        /// int.MinValue means dl_AsyncSync is not reset when the run ends.
        /// </summary>
        public int TabModuleId { get; set; }
        public int ModuleId { get; set; }
        public bool RootFolderModePortal { get; set; }
        public string PortalRootFolder { get; set; }
        /// <summary>
        /// Set only in the constructor, to SharedLocker, so every instance gives Synchronization
        /// the same lock.
        /// </summary>
        public object Locker { get; internal set; }
        public int UserId { get; set; }
        public string UserName { get; set; }
        public string UserFullName { get; set; }
        public FileSystemInfo DirectoryInfo { get; set; }
        /// <summary>
        /// int.MinValue makes Sync use the portal's root folder.
        /// </summary>
        public int FolderId { get; set; }
        public IntPtr WindowsIdentityToken { get; set; }
        public bool SecureFiles { get; set; }
        public string LogsFolderPath { get; set; }

        private static readonly object SharedLocker = new object();

        public SynchronizationParameter()
        {
            Locker = SharedLocker;
        }
    }
}
