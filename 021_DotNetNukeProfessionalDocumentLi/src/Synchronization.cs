/*
 * Brings the document library database in line with a folder tree on disk and writes the steps as
 * an HTML log page. SyncThread takes the lock shared by all parameters, may impersonate a Windows
 * identity, and sets the dl_AsyncSync tab-module setting to true while Sync runs. Sync sets static
 * Security options and then writes a log header. The disk-to-database pass inserts missing folders
 * and documents and moves files to their internal names. The database-to-disk pass deletes records
 * whose folder or file is gone, hidden or system. A footer legend closes the log. Every log line
 * goes through SyncLog, which starts a new file on the first write of each instance.
 */
using System;
using System.IO;
using System.Text;
using System.Collections;
using System.Security.Principal;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Entities.Modules;
using System.Linq;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// Each instance handles one run. Its _bSyncLogChecked flag is per instance, so a new instance
    /// starts a new log file for its portal.
    /// </summary>
    public class Synchronization
    {
        public SynchronizationParameter Parameter { get; internal set; }

        public Synchronization(SynchronizationParameter parameter)
        {
            Parameter = parameter;
        }

        /// <summary>
        /// Runs the whole synchronization while holding Parameter.Locker. Every
        /// SynchronizationParameter shares that object, so two runs in one process never overlap.
        /// </summary>
        public void SyncThread()
        {
            lock(Parameter.Locker)
            {
                WindowsImpersonationContext oWindowsImpersonationContext = null;
                // A token is wrapped in a WindowsIdentity only when Null.IsNull reports it as set.
                // Without one, the run uses the current process identity.
                if (!Common.Utilities.Null.IsNull(Parameter.WindowsIdentityToken))
                {
                    try
                    {
                        WindowsIdentity oWindowsIdentity = new WindowsIdentity(Parameter.WindowsIdentityToken);
                        // IIS_WPG idetity don't have impersonation account information
						if (!oWindowsIdentity.IsSystem)
							oWindowsImpersonationContext = oWindowsIdentity.Impersonate();
                    }
                    catch (Exception exc)
                    {
                        // If impersonation fails, the error is logged and the run continues under
                        // the current identity.
                        Exceptions.LogException(exc);
                    }
                }
                ModuleController oModuleController = new ModuleController ();
                // dl_AsyncSync is "true" for the duration of the run. If writing the setting
                // fails, the error is logged and the sync still goes ahead.
                try { oModuleController.UpdateTabModuleSetting(Parameter.TabModuleId, "dl_AsyncSync", "true"); }
                    catch (Exception ex) { Exceptions.LogException(ex); }
                try
                {
                    // Errors from Sync are logged and swallowed, so the finally block still
                    // restores the identity and the flag.
                    try { Sync(); }
                    catch (Exception exc) { Exceptions.LogException(exc); }
                }
                finally
                {
                    if (oWindowsImpersonationContext != null)
                    {
                        // The identity is undone before the flag is reset, so that setting update
                        // runs under the original identity.
                        try { oWindowsImpersonationContext.Undo(); }
                        catch (Exception exc) { Instrumentation.DorvatorLog.Error(exc); }
                    }
                    // int.MinValue marks a run with no tab module, and then the flag is not reset.
                    if (Parameter.TabModuleId != int.MinValue)
                    {
                        try { oModuleController.UpdateTabModuleSetting(Parameter.TabModuleId, "dl_AsyncSync", "false"); }
                            catch (Exception exc) { Exceptions.LogException(exc); }
                    }
                }
            }
        }

        private void Sync()
        {
            // The Security path helpers read these static settings during both passes. The lock in
            // SyncThread stops another run from changing them partway through.
            Security.SecureFiles = Parameter.SecureFiles;
            Security.PortalRootFolder = Parameter.PortalRootFolder;

            if (Parameter.DirectoryInfo != null)
            {
                int iFolderId = Parameter.FolderId;
                // int.MinValue means no start folder was chosen, so the portal's root folder
                // record is used.
                if (iFolderId == int.MinValue) 
                {
                    DocumentLibraryController oController = new DocumentLibraryController();
                    iFolderId = oController.SelectFolderRoot(Parameter.PortalId).FolderId;
                }
                WriteLogHeader("Synchronization Log");
                // Disk-to-database runs before database-to-disk. If the second pass throws, the
                // exception leaves Sync and the footer is not written.
                SyncDiskDatabase(Parameter.DirectoryInfo, iFolderId);
                SyncDatabaseDisk();
                WriteLogFooter();
            }
            else 
            {
                // With no directory, only this header is logged, and writing it also resets the
                // log file.
                WriteLogHeader("Invalid Folder - No Synchronization Log Generated");
            }
        }

        private const string RowOpen = "<div style='font: bold 9px Arial'>";
        /// <summary>
        /// Closes both the span opened by the current level's prefix and the row's div.
        /// </summary>
        private const string RowClose = "</span></div>";
        private const string FolderDeleteHtml = "<img src='../images/FolderDelete.png'>&nbsp;";
        private const string FileDeleteHtml = "<img src='../images/FileDelete.png'>&nbsp;";

        /// <summary>
        /// Seeds the link string for the root: "1," when the root holds at least two entries, which
        /// draws a continuing line, otherwise "0,".
        /// </summary>
        private void SyncDiskDatabase(FileSystemInfo oFileParentSystemInfo, int iFolderParentId) 
        {
            try
            {
                DirectoryInfo oDirectory = new DirectoryInfo(oFileParentSystemInfo.FullName);
                string sLinks = "0,";
                if (oDirectory.GetFileSystemInfos().Length >= 2) sLinks = "1,";
                SyncDiskDatabase(oFileParentSystemInfo, iFolderParentId, 0, sLinks);
            }
            finally
            {
                // FolderRebuild runs even when the walk throws.
                DocumentLibraryController oController = new DocumentLibraryController();
                oController.FolderRebuild(Parameter.PortalId);
            }
        }

        /// <summary>
        /// Walks one directory. It logs each visible entry with a tree prefix, inserts folders and
        /// documents missing from the database under iFolderParentId, and recurses into subfolders
        /// at iLevel + 1. sLinks holds one "0" or "1" per level, each followed by a comma, and "1"
        /// draws a vertical line at that level.
        /// </summary>
        private void SyncDiskDatabase(FileSystemInfo oFileParentSystemInfo, int iFolderParentId, int iLevel, string sLinks)
        {
            DocumentLibraryController oController = new DocumentLibraryController();
            try
            {
                // image marging
                string sImageMargin = "<div style='font: bold 9px Arial;padding-left: " + (iLevel*10) + "px'>";

                // build draw structure like:
                // first level: '<img src="line.png">&nbsp;Web'
                // seconds and more: 
                //          1. '<img src="blank.png"><img src="line.png">&nbsp;directory name
                //          2. '<img src="blank.png"><img src="lineang.png">&nbsp;directory name
                //          3. '<img src="blank.png"><img src="line.png"><img src="line.png">&nbsp;directory name
                //          3. '<img src="blank.png"><img src="line.png"><img src="lineang.png">&nbsp;directory name
                int iChildCount = 0;
                bool bChildLevel = false;
                // Example: sLinks "1,0,1," at iLevel 2 gives line, blank, lineints for sImage and
                // line, blank, lineang for sLastImage, the corner used for the last entry.
                string[] asLinks = sLinks.TrimEnd(',').Split(',');
                string sImage = RowOpen;
                string sLastImage = sImage;
                for (int i = 0; i < asLinks.Length; i++)
                {
                    if (asLinks[i] == "1" && i == iLevel) 
                    {
                        bChildLevel = true;
                        sImage += "<span><img src='../images/lineints.png'></span>";
                        sLastImage += "<span><img src='../images/lineang.png'></span>";
                    }
                    else if (i == iLevel) 
                    {
                        // With "0" at the current level, both prefixes end in a corner. The span
                        // is left open here and RowClose closes it.
                        sImage += "<span><img src='../images/lineang.png'>";
                        sLastImage = sImage;
                    }
                    else if (asLinks[i] == "1") 
                    {
                        sImage += "<span><img src='../images/line.png'></span>";
                        sLastImage = sImage;
                    }
                    else
                    {
                        sImage += "<span><img src='../images/blank.png'></span>";
                        sLastImage = sImage;
                    }
                }

                // Only the top call logs the root path. Deeper directories appear as entries of
                // their parent.
                if (iLevel == 0) SyncLog(sImageMargin + "<img src='../images/Folder.png'>&nbsp;" + oFileParentSystemInfo.FullName + "</div>");

                // Sync Disk to Database
                ArrayList aoFoldersDb = oController.SelectFolderChildren1Level(iFolderParentId);
                // The database children of this folder are loaded once and matched against the
                // disk entries below.
                ArrayList aoDocumentDb = oController.SelectDocumentByFolderId(iFolderParentId);

                DirectoryInfo oDirectory = new DirectoryInfo(oFileParentSystemInfo.FullName);
                // iTotal counts every entry, including those the filter below passes over.
                int iCount = 0, iTotal = oDirectory.GetFileSystemInfos().Length;
                foreach (System.IO.FileSystemInfo oFileSystemInfo in oDirectory.GetFileSystemInfos())
                {
                    if (((int)oFileSystemInfo.Attributes & (int)FileAttributes.Hidden) <= 0
                            && ((int)oFileSystemInfo.Attributes & (int)FileAttributes.System) <= 0 // not hidden/system
                            && !(oFileSystemInfo is DirectoryInfo && oFileSystemInfo.Name.StartsWith("_dl"))) // nor the library's own _dlModerate/_dlVersioning/_dlThumbnail
                    {
                        iCount++;
                        // Once iCount reaches iTotal, the last-entry prefix is used, and only when
                        // the current level's flag is "1".
                        if (bChildLevel && iCount == iTotal) sImage = sLastImage;
                        if (((int)oFileSystemInfo.Attributes & (int)FileAttributes.Directory) > 0)
                        {
                            int iFolderId;
                            // Folders are matched by full path, ignoring case and surrounding
                            // spaces on the disk path. SingleOrDefault throws if two records
                            // match, and the outer catch then logs the error and drops the rest of
                            // this directory.
                            var oFolderDb = aoFoldersDb.Cast<DocumentLibraryInfoFolder>().SingleOrDefault(f => f.FolderPath.ToLowerInvariant() == oFileSystemInfo.FullName.Trim().ToLowerInvariant());
                            if (oFolderDb != null)
                            {
                                iFolderId = oFolderDb.FolderId;
                                SyncLog(sImage + "<img src='../images/Folder.png'>&nbsp;" + oFileSystemInfo.Name + RowClose);
                            }
                            else
                            {
                                // A folder missing from the database gets a new record, and the
                                // returned id becomes the parent for the recursion.
                                iFolderId = oController.InsertFolder(iFolderParentId, oFileSystemInfo.Name.Trim(), oFileSystemInfo.FullName, true, false, "", Parameter.PortalId);
                                SyncLog(sImage + "<img src='../images/FolderAdd.png'>&nbsp;" + oFileSystemInfo.Name + RowClose);
                            }
                            iChildCount++;

                            // update link
                            DirectoryInfo oParent = new DirectoryInfo(oFileSystemInfo.FullName).Parent;
                            int iParentDirs = oParent.GetDirectories().Length;
                            int iParentFiles = oParent.GetFiles().Length;
                            // When this directory has no files and every subdirectory has now been
                            // seen, the current level's flag becomes "0". The subtree of this last
                            // folder is then drawn with a blank instead of a continuing line at
                            // this level.
                            if (iParentFiles == 0 && iParentDirs == iChildCount)
                            {
                                // no more childs
                                asLinks[asLinks.Length - 1] = "0";
                                sLinks = string.Join(",", asLinks);
                                sLinks += ",";
                            }

                            string sNewLinks = sLinks;
                            try
                            {
                                DirectoryInfo oDirectorycheck = new DirectoryInfo(oFileSystemInfo.FullName);
                                // The child's own flag is "1" when it holds at least two entries.
                                // If listing it fails, no flag is appended for its level.
                                if (oDirectorycheck.GetFileSystemInfos().Length >= 2) sNewLinks += "1,"; else sNewLinks += "0,";
                            }
                            catch { }

                            SyncDiskDatabase(oFileSystemInfo, iFolderId, iLevel + 1, sNewLinks);
                        }
                        else
                        {
                            bool binSQL = false;
                            bool renameDocument = false;

                            // Documents are matched, ignoring case, by the internal form of the
                            // disk name or by the raw name. FirstOrDefault is used because several
                            // records may share a name.
                            var docDb = aoDocumentDb.Cast<DocumentLibraryInfoDocument>().FirstOrDefault(d => d.DocumentNameInternal.ToLowerInvariant() == Security.GetFileNameInternal(oFileSystemInfo.Name.Trim()).ToLowerInvariant()
                                    || d.DocumentNameInternal.ToLowerInvariant() == oFileSystemInfo.Name.Trim().ToLowerInvariant());
                            
                            if (docDb != null)
                            {
                                // the unique(folderId, name) constraint has been removed. so multiple document with the same name are allowed in the same folder.
                                // first find the document in FileSystem; if it doesn't exist then we need to rename it
                                if (File.Exists(Security.GetFileNameInternal(oFileSystemInfo.FullName)) && oFileSystemInfo.FullName != Security.GetFileNameInternal(oFileSystemInfo.FullName))
                                    renameDocument = true;
                                else
                                {
                                    // binSQL marks a file already recorded under its current name.
                                    // It is logged as unchanged and skipped below.
                                    binSQL = true;
                                    SyncLog(sImage + "<img src='../images/File.png'>&nbsp;" + oFileSystemInfo.Name + RowClose);
                                }
                            }
                            try
                            {
                                if (!binSQL)
                                {
                                    string sFileName = Security.GetFileName(oFileSystemInfo.Name);
                                    string sExtension = Path.GetExtension(sFileName).ToLower().Trim(new char[] { '.' });
                                    // A file whose extension is not allowed for Parameter.ModuleId
                                    // is skipped without a log row.
                                    if (FileExtensionValidator.IsFileExtensionValid(Parameter.ModuleId, sExtension))
                                    {
                                        string sFileNameInternal = Security.GetFileNameInternal(sFileName);
                                        if (renameDocument)
                                        {
                                            // In the rename branch the file is only moved, and no
                                            // new record is inserted.
                                            string sSQLFilePath = Security.GetFileNameInternal(oFileSystemInfo.FullName);
                                            if (sSQLFilePath.ToLower() != oFileSystemInfo.FullName)
                                            {
                                                // file name changed, make a lower document name
                                                // file could be be unaccessible because another process is reading it, first try to move file
                                                try { File.Move(oFileSystemInfo.FullName, sSQLFilePath); }
                                                catch (Exception exc) { Exceptions.LogException(exc); }
                                            }
                                        }
                                        else
                                        {
                                            // If the move fails, the error is logged and the
                                            // record is still inserted under the internal name.
                                            string sDiskFilePath = Security.GetFileNameInternal(oFileSystemInfo.FullName);
                                            if (sDiskFilePath.ToLower() != oFileSystemInfo.FullName)
                                            {
                                                // file name changed, make a lower document name
                                                // file could be be unaccessible because another process is reading it, first try to move file
                                                try { File.Move(oFileSystemInfo.FullName, sDiskFilePath); }
                                                catch (Exception exc) { Exceptions.LogException(exc); }
                                            }
                                            // add document
                                            long iDocumentSize = 0;
                                            // The size falls back to 0 if it cannot be read.
                                            try { iDocumentSize = ((FileInfo)oFileSystemInfo).Length; }
                                            catch { }
                                            // The record gets a placeholder description, the run's
                                            // user details and DateTime.MinValue.
                                            oController.InsertDocument(iFolderParentId, sFileName, sFileNameInternal, 
                                                "#NODESCRIPTIONUPDATE#", iDocumentSize, "", Parameter.UserId, Parameter.UserName,
                                                Parameter.UserFullName, DateTime.MinValue);
                                        }
                                        SyncLog(sImage + "<img src='../images/FileAdd.png'>&nbsp;" + oFileSystemInfo.Name + RowClose);
                                    }
                                }
                            }
                            catch (Exception ex) { SyncLog(sImage + FileDeleteHtml + ex.Message + RowClose); Exceptions.LogException(ex); }
                        }
                    }
                }
            }
            catch (Exception ex) 
            {
                // Any error here ends the walk of this directory. It is written to the sync log
                // and the exception log, and the caller's loop goes on with the next entry.
                SyncLog("<div style='font: 9px Arial'>" + ex.Message + "</div>");
                Exceptions.LogException(ex);
            }
        }

        // Delete from Database documents/directories that does not exist in file system
        private void SyncDatabaseDisk()
        {
            try
            {
                DocumentLibraryController oController = new DocumentLibraryController();
                // Every folder record of the portal is checked against disk. A folder that is
                // missing, hidden or system is deleted as a whole, and its documents are not
                // checked one by one here.
                ArrayList asFolders = oController.SelectFolderAll(true, Parameter.PortalId);
                foreach (DocumentLibraryInfoFolder oFolder in asFolders)
                {
                    // Exist?
                    DirectoryInfo oDirectory = new DirectoryInfo(oFolder.FolderPath);
                    if (!oDirectory.Exists || ((int)oDirectory.Attributes & (int)FileAttributes.Hidden) > 0
                            || ((int)oDirectory.Attributes & (int)FileAttributes.System) > 0)
                    {
                        // Folder deleted, remove in Database
                        oController.DeleteFolder(oFolder.FolderId, Parameter.PortalId);
                        SyncLog("<div style='font: bold 9px Arial'><img src='../images/FolderDelete.png'>&nbsp;" + oFolder.FolderPath + RowClose);
                    }
                    else
                    {
                        ArrayList asFiles = oController.SelectDocumentByFolderId(oFolder.FolderId);
                        foreach (DocumentLibraryInfoDocument oDocument in asFiles)
                        {
                            // Exist?
                            FileInfo oFile = new FileInfo(oFolder.FolderPath + "\\" + oDocument.DocumentNameInternal);
                            // A document's disk path is its folder path plus DocumentNameInternal,
                            // the name files are moved to in the first pass. Missing, hidden or
                            // system files lose their record.
                            if (!oFile.Exists || ((int)oFile.Attributes & (int)FileAttributes.Hidden) > 0
                                    || ((int)oFile.Attributes & (int)FileAttributes.System) > 0)
                            {
                                // File deleted, remove in Database
                                oController.DeleteDocument(oDocument.DocumentId);
                                SyncLog("<div style='font: bold 9px Arial'><img src='../images/FileDelete.png'>&nbsp;" + oFolder.FolderPath + "\\" + oDocument.DocumentName + RowClose);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                SyncLog("<div style='font: 9px Arial'>" + ex.Message + "</div>");
                Exceptions.LogException(ex);
                // The rethrow stops Sync before the footer is written, and SyncThread logs the
                // exception again.
                throw;
            }
        }

        // Sync Log
        private bool _bSyncLogChecked;
        /// <summary>
        /// Appends one line to SyncLog_p{PortalId}.htm in LogsFolderPath. The file is opened and
        /// closed on every call, so each line is on disk as soon as it is logged.
        /// </summary>
        private void SyncLog(string sLogText)
        {
            // Sync Log
            FileStream oFileStream = null;
            StreamWriter oStreamWriter = null;
            try
            {
                string sLogPath = System.IO.Path.Combine(Parameter.LogsFolderPath, "SyncLog_p" + Parameter.PortalId + ".htm");
                // The first write of this instance creates the logs folder if needed and deletes
                // the previous log, so each run replaces the last log for the portal.
                if (!_bSyncLogChecked)
                {
                    // reset sync log
                    _bSyncLogChecked = true;
                    if (!System.IO.Directory.Exists(Parameter.LogsFolderPath)) System.IO.Directory.CreateDirectory(Parameter.LogsFolderPath);
                    if (System.IO.File.Exists(sLogPath)) System.IO.File.Delete(sLogPath);
                }

                // Any error while writing is logged and swallowed, so logging never stops the
                // sync.
                oFileStream = new FileStream(sLogPath, FileMode.Append, FileAccess.Write);
                oStreamWriter = new StreamWriter(oFileStream);
                oStreamWriter.WriteLine(sLogText);
            }
            catch (Exception exc) { Exceptions.LogException(exc); }
            finally
            {
                if (oStreamWriter != null) oStreamWriter.Close();
                if (oFileStream != null) oFileStream.Close();
            }
        }

        /// <summary>
        /// Starts the log page with an auto-refresh checkbox, the inline script it needs, the given
        /// title and the current date and time.
        /// </summary>
        private void WriteLogHeader(string sHeaderText)
        {
            StringBuilder oBuilder = new StringBuilder();
            oBuilder.Append("<div style='margin:2px;margin-top:5px; font: 9px Arial;border:1px solid black;background-color:#ffffcc'><input type='checkbox' id='chxAutoRefresh' onclick=\"if(this.checked){createCookie('autoRefresh', 'true', 1);autoRefresh();}else{eraseCookie('autoRefresh');window.clearInterval(_autoRefreshIntervalId)}\">auto refresh page</div>");
            oBuilder.Append("<script type=\"text/javascript\"> /*<![CDATA[*/");
            oBuilder.Append("var _autoRefreshIntervalId;");
            oBuilder.Append("function autoRefresh(){location.reload(true);}");
            oBuilder.Append("if (readCookie('autoRefresh') == 'true') {");
            oBuilder.Append("\tdocument.getElementById('chxAutoRefresh').checked = true;");
            // While the autoRefresh cookie is set, the page reloads every 10000 ms, that is every
            // 10 seconds.
            oBuilder.Append("\t_autoRefreshIntervalId = window.setInterval('autoRefresh()',10000);");
            oBuilder.Append("}");
            // The scroll position is saved to cookies on scroll, key press and click and restored
            // on load, so a reload keeps the reader's place in the growing log.
            oBuilder.Append("function getScrollCoordinates() {");
            oBuilder.Append("\tvar scrollX,scrollY;");
            oBuilder.Append("\tif (document.all){if (!document.documentElement.scrollLeft)scrollX = document.body.scrollLeft;else scrollX = document.documentElement.scrollLeft;if (!document.documentElement.scrollTop) scrollY = document.body.scrollTop; else scrollY = document.documentElement.scrollTop;} else {scrollX = window.pageXOffset; scrollY = window.pageYOffset;}");
            oBuilder.Append("\tcreateCookie('scrollX', scrollX, 1);");
            oBuilder.Append("\tcreateCookie('scrollY', scrollY, 1);");
            oBuilder.Append("}");
            oBuilder.Append("function scrollStart() {");
            oBuilder.Append("var x = readCookie('scrollX');");
            oBuilder.Append("var y = readCookie('scrollY');");
            oBuilder.Append("window.scrollTo(x, y);");
            oBuilder.Append("}");
            oBuilder.Append("function createCookie(name,value,days){");
            oBuilder.Append("\tif (days){");
            oBuilder.Append("\t\tvar date = new Date();");
            // Cookies last days * 86400000 ms. eraseCookie passes -1, which sets an expiry in the
            // past.
            oBuilder.Append("\t\tdate.setTime(date.getTime()+(days*24*60*60*1000));");
            oBuilder.Append("\t\tvar expires = ';expires='+date.toGMTString();");
            oBuilder.Append("\t}");
            oBuilder.Append("\telse var expires = \"\";");
            oBuilder.Append("\tdocument.cookie = name+'='+value+expires+';path=/';");
            oBuilder.Append("}");
            oBuilder.Append("function readCookie(name){");
            oBuilder.Append("\tvar nameEQ = name + '=';");
            oBuilder.Append("\tvar ca = document.cookie.split(';');");
            oBuilder.Append("\tfor(var i=0;i < ca.length;i++) {");
            oBuilder.Append("\t\tvar c = ca[i];");
            oBuilder.Append("\t\twhile (c.charAt(0)==' ') c = c.substring(1,c.length);");
            oBuilder.Append("\t\tif (c.indexOf(nameEQ) == 0) return c.substring(nameEQ.length,c.length);");
            oBuilder.Append("\t}");
            oBuilder.Append("\treturn null;");
            oBuilder.Append("}");
            oBuilder.Append("function eraseCookie(name) {");
            oBuilder.Append("\tcreateCookie(name,'',-1);");
            oBuilder.Append("}");
            oBuilder.Append("window.onload = scrollStart;");
            oBuilder.Append("window.onscroll = getScrollCoordinates;");
            oBuilder.Append("window.onkeypress = getScrollCoordinates;");
            oBuilder.Append("window.onclick = getScrollCoordinates;");
            oBuilder.Append("/*]]>*/</script>");
            // date/time is important to analize issues
            oBuilder.AppendFormat("<p><center style='font: bold 12px Arial;'>{0}</center>", sHeaderText);
            oBuilder.AppendFormat("<center style='font: bold 9px Arial;'>{0} {1}</center></p>", DateTime.Now.ToLongDateString(), DateTime.Now.ToLongTimeString());
            SyncLog(oBuilder.ToString());
        }

        /// <summary>
        /// Ends the log with a legend for the six row icons used by the two passes.
        /// </summary>
        private void WriteLogFooter()
        {
            StringBuilder oBuilder = new StringBuilder();
            oBuilder.Append("<div style='text-align:right;'><p><fieldset style='font: bold 9px Arial;width:225px;'><legend>legend</legend>");
            oBuilder.Append("<table style='font: bold 9px Arial;' border='0'><tr><td><img src='../images/Folder.png'>&nbsp;folder unchanged</td>");
            oBuilder.Append("<td><img src='../images/File.png'>&nbsp;file unchanged</td></tr>");
            oBuilder.Append("<tr><td><img src='../images/FolderAdd.png'>&nbsp;folder added</td>");
            oBuilder.Append("<td><img src='../images/FileAdd.png'>&nbsp;file added</td></tr>");
            oBuilder.Append("<tr><td><img src='../images/FolderDelete.png'>&nbsp;folder deleted</td>");
            oBuilder.Append("<td><img src='../images/FileDelete.png'>&nbsp;file deleted</td></tr></table>");
            oBuilder.Append("</fieldset></p></div>");
            SyncLog(oBuilder.ToString());
        }
    }
}
