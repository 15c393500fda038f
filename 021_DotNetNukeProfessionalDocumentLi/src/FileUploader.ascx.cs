/*
 * Renders a document-library upload form and handles its postback. One posted file is stored in a
 * folder on disk, registered through DocumentLibraryController, and the outcome is reported to the
 * host through the FileUploaderExecuted event. Request settings come from query-string properties
 * that read lazily and cache into private fields. OnInit copies portal and user data into Security
 * before SetupUI builds the form, and later Security calls rely on that order. On upload,
 * cmdUpload_Click chooses a folder path and calls one of two SaveFile overloads (streamed
 * large-file input or standard HTML input); either may call UnzipFile to expand an archive into
 * library folders and documents.
 */
using System;
using System.IO;
using System.Threading;
using System.Globalization;
using System.Collections;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Localization;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Security.Roles;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Professional.Brettle.Web.NeatUpload;

using DotNetNuke.UI.WebControls;
using DotNetNuke.Instrumentation;
namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// Module control that hosts the upload form. Its host subscribes to FileUploaderExecuted to
    /// learn which documents were created and which client script to run.
    /// </summary>
    public class FileUploader : PortalModuleBase
    {
        /// <summary>
        /// Caption and help label pairs; SetupUI fills their text from the local resource file on
        /// every request.
        /// </summary>
        protected System.Web.UI.WebControls.Label DocumentFile;
        protected System.Web.UI.WebControls.Label DocumentFileHelp;

        /// <summary>
        /// Standard HTML file input, visible only when BigUploads is false; its PostedFile feeds
        /// the three-argument SaveFile overload.
        /// </summary>
        protected System.Web.UI.HtmlControls.HtmlInputFile fileUpload;

        /// <summary>
        /// NeatUpload input, visible only when BigUploads is true; the two-argument SaveFile moves
        /// its received file with MoveTo.
        /// </summary>
        protected Brettle.Web.NeatUpload.InputFile bigFileUpload;

        protected System.Web.UI.WebControls.Label DocumentUnzip;
        protected System.Web.UI.WebControls.Label DocumentUnzipHelp;

        /// <summary>
        /// When checked, a saved .zip is expanded by UnzipFile and then deleted. SetupUI disables
        /// this box for moderated folders.
        /// </summary>
        protected System.Web.UI.WebControls.CheckBox chxDocumentUnzip;

        protected System.Web.UI.WebControls.Label DocumentOverwrite;
        protected System.Web.UI.WebControls.Label DocumentOverwriteHelp;

        /// <summary>
        /// When checked, an existing file with the same stored name is replaced; unmoderated
        /// folders save a version first. When unchecked, an existing file blocks the upload and a
        /// fileExists alert is shown.
        /// </summary>
        protected System.Web.UI.WebControls.CheckBox chxDocumentOverwrite;

        /// <summary>
        /// Wrapper around the progress bar; it is shown or hidden together with bigFileUpload.
        /// </summary>
        protected System.Web.UI.HtmlControls.HtmlGenericControl progressBarItem;
        protected System.Web.UI.WebControls.Label UploadProgress;
        protected System.Web.UI.WebControls.Label UploadProgressHelp;
        /// <summary>
        /// Progress display for large uploads; SetupUI makes cmdUpload its trigger when BigUploads
        /// is on.
        /// </summary>
        protected Brettle.Web.NeatUpload.ProgressBar progressBarId;
        
        protected DotNetNuke.UI.WebControls.CommandButton cmdUpload;
        protected DotNetNuke.UI.WebControls.CommandButton cmdCancel;

        /// <summary>
        /// Raised after an upload attempt, after a failed upload and on cancel. Handlers receive a
        /// FileUploaderExecutedEventArgs carrying document ids, the properties flag and client
        /// script to run.
        /// </summary>
        public event EventHandler FileUploaderExecuted;

        /// <summary>
        /// Cache fields for the query-string properties. Each starts at a sentinel (-1,
        /// int.MinValue, empty string or false) that its getter reads as "not yet looked up", so a
        /// looked-up value equal to the sentinel is looked up again on every access.
        /// </summary>
        private int _iDocumentID = -1;
        private int _iFolderID = -1;
        private int _iModuleId = int.MinValue;
        private int _iPortalID = -1;
        private int _iUserId = -1;

        private string _sLocale = "";
        private string _sModuleControlSrc = "";
        private string _sPortalRootFolder = "";
        private string _sStatusBarId = "";
        private string _sUserFullName = "";
        private string _sUserName = "";
        
        private bool _bBigUploads = false;
        private bool _bSecureFiles = false;
        
        /// <summary>
        /// Resource path for Localization.GetString. With mcs "DesktopModules/DocLib/" it yields
        /// "DesktopModules/DocLib/App_LocalResources/DocumentLibrary"; with no mcs it is just
        /// "App_LocalResources/DocumentLibrary".
        /// </summary>
        private string LocalResourceFile
        {
            get
            {
                return this.ModuleControlSrc + "App_LocalResources/DocumentLibrary";
            }
        }
        /// <summary>
        /// Module id from the "mid" query value, URL-decoded and parsed as an integer. It stays
        /// int.MinValue when the key is absent or the text is not an integer. It is passed to
        /// FileExtensionValidator and Security.SaveVersion.
        /// </summary>
        public Int32 ModuleId
        {
            get
            {
                if (_iModuleId == int.MinValue)
                {
                    // Convert.ToString of a string returns the same reference, so this is a test
                    // for whether the key is present; every getter below uses the same test.
                    if (System.Convert.ToString(Page.Request.QueryString["mid"]) != null)
                    {
                        try
                        {
                            _iModuleId = Int32.Parse(Server.UrlDecode(Page.Request.QueryString["mid"]));
                        }
                        catch
                        {
                            _iModuleId = int.MinValue;
                        }
                    }
                }
                return _iModuleId;
            }
        }
        /// <summary>
        /// URL-decoded "mcs" value, or empty when missing or when decoding fails; it is the prefix
        /// of LocalResourceFile.
        /// </summary>
        public string ModuleControlSrc
        {
            get
            {
                if (_sModuleControlSrc == "")
                {
                    if (System.Convert.ToString(Page.Request.QueryString["mcs"]) != null)
                    {
                        try
                        {
                            _sModuleControlSrc = Server.UrlDecode(Page.Request.QueryString["mcs"]);
                        }
                        catch
                        {
                            _sModuleControlSrc = "";
                        }

                    }
                }
                return _sModuleControlSrc;
            }
        }
        /// <summary>
        /// Document id parsed from "did"; -1 when the key is absent or not an integer.
        /// </summary>
        public Int32 DocumentID
        {
            get
            {
                if (_iDocumentID == -1)
                {
                    if (System.Convert.ToString(Page.Request.QueryString["did"]) != null)
                    {
                        try
                        {
                            _iDocumentID = Int32.Parse(Page.Request.QueryString["did"]);
                        }
                        catch
                        {
                            _iDocumentID = -1;
                        }
                    }
                }
                return _iDocumentID;
            }
        }
        /// <summary>
        /// Target folder id parsed from "fid"; -1 when absent or not an integer. It drives the
        /// security lookup, the moderation check, the database inserts, and the fallback folder for
        /// unzipped files.
        /// </summary>
        public Int32 FolderID
        {
            get
            {
                if (_iFolderID == -1)
                {
                    if (System.Convert.ToString(Page.Request.QueryString["fid"]) != null)
                    {
                        try
                        {
                            _iFolderID = Int32.Parse(Page.Request.QueryString["fid"]);
                        }
                        catch
                        {
                            _iFolderID = -1;
                        }
                    }
                }
                return _iFolderID;
            }
        }
        /// <summary>
        /// Culture name from "cl". SetupUI builds a CultureInfo from it: an empty name yields the
        /// invariant culture, and a name CultureInfo does not recognize throws during OnInit.
        /// </summary>
        public string Locale
        {
            get
            {
                if (_sLocale == "")
                {
                    // Decoding is the only step inside the try, so a failure leaves the empty
                    // string and the lookup is repeated on the next access.
                    if (System.Convert.ToString(Page.Request.QueryString["cl"]) != null)
                    {
                        try
                        {
                            _sLocale = Server.UrlDecode(Page.Request.QueryString["cl"]);
                        }
                        catch
                        {
                            _sLocale = "";
                        }
                    }
                }
                return _sLocale;
            }
        }
        /// <summary>
        /// The "pid" key only switches the lookup on. The id comes from PortalSettings, not from
        /// the query text, and stays -1 when the key is absent.
        /// </summary>
        public Int32 PortalID
        {
            get
            {
                if (_iPortalID == -1)
                {
                    if (System.Convert.ToString(Page.Request.QueryString["pid"]) != null)
                    {
                        try
                        {
                            _iPortalID = this.PortalSettings.PortalId;
                        }
                        catch
                        {
                            _iPortalID = -1;
                        }
                    }
                }
                return _iPortalID;
            }
        }
        /// <summary>
        /// Id of an element in the parent window; the error script built in cmdUpload_Click writes
        /// its message into that element.
        /// </summary>
        public string StatusBarId
        {
            get
            {
                if (_sStatusBarId == "")
                {
                    if (System.Convert.ToString(Page.Request.QueryString["sbid"]) != null)
                    {
                        try
                        {
                            _sStatusBarId = Server.UrlDecode(Page.Request.QueryString["sbid"]);
                        }
                        catch
                        {
                            _sStatusBarId = "";
                        }
                    }
                }
                return _sStatusBarId;
            }
        }
        /// <summary>
        /// Read from "add" with bool.Parse, so only "true" or "false" in any letter case succeed;
        /// anything else, or no key, gives false. OnInit copies the result into
        /// Security.SecureFiles.
        /// </summary>
        public bool SecureFiles
        {
            get
            {
                if (_bSecureFiles == false)
                {
                    if (System.Convert.ToString(Page.Request.QueryString["add"]) != null)
                    {
                        try
                        {
                            _bSecureFiles = bool.Parse(Page.Request.QueryString["add"]);
                        }
                        catch
                        {
                            _bSecureFiles = false;
                        }
                    }
                }
                return _bSecureFiles;
            }
        }
        /// <summary>
        /// Like PortalID, "hfp" only enables the lookup. The value is the portal home directory map
        /// path with trailing slashes and backslashes trimmed, for example "D:\site\Portals\0\"
        /// becomes "D:\site\Portals\0".
        /// </summary>
        public string PortalRootFolder
        {
            get
            {
                if (_sPortalRootFolder == "")
                {
                    if (System.Convert.ToString(Page.Request.QueryString["hfp"]) != null)
                    {
                        try
                        {
                            _sPortalRootFolder = this.PortalSettings.HomeDirectoryMapPath.TrimEnd('\\', '/');
                        }
                        catch
                        {
                            _sPortalRootFolder = "";
                        }
                    }
                }
                return _sPortalRootFolder;
            }
        }
        /// <summary>
        /// "uid", "un" and "ufn" act as switches for values taken from the current UserInfo. Absent
        /// keys leave -1 or an empty string, and those values are what the inserts record as the
        /// uploader.
        /// </summary>
        public Int32 UserID
        {
            get
            {
                if (_iUserId == -1)
                {
                    if (System.Convert.ToString(Page.Request.QueryString["uid"]) != null)
                    {
                        try
                        {
                            _iUserId = this.UserInfo.UserID;
                        }
                        catch
                        {
                            _iUserId = -1;
                        }
                    }
                }
                return _iUserId;
            }
        }
        public string UserName
        {
            get
            {
                if (_sUserName == "")
                {
                    if (System.Convert.ToString(Page.Request.QueryString["un"]) != null)
                    {
                        try
                        {
                            _sUserName = this.UserInfo.Username;
                        }
                        catch
                        {
                            _sUserName = "";
                        }
                    }
                }
                return _sUserName;
            }
        }
        public string UserFullName
        {
            get
            {
                if (_sUserFullName == "")
                {
                    if (System.Convert.ToString(Page.Request.QueryString["ufn"]) != null)
                    {
                        try
                        {
                            _sUserFullName = this.UserInfo.Profile.FullName;
                        }
                        catch
                        {
                            _sUserFullName = "";
                        }
                    }
                }
                return _sUserFullName;
            }
        }
        /// <summary>
        /// Parsed from "bu" like SecureFiles. It chooses the visible file input and the SaveFile
        /// overload used by cmdUpload_Click.
        /// </summary>
        public bool BigUploads
        {
            get
            {
                if (_bBigUploads == false)
                {
                    if (System.Convert.ToString(Page.Request.QueryString["bu"]) != null)
                    {
                        try
                        {
                            _bBigUploads = bool.Parse(Page.Request.QueryString["bu"]);
                        }
                        catch
                        {
                            _bBigUploads = false;
                        }
                    }
                }
                return _bBigUploads;
            }
        }

        /// <summary>
        /// Runs before postback events, so handlers, Security values and the form are ready before
        /// cmdUpload_Click or cmdCancel_Click fire.
        /// </summary>
        protected override void OnInit(System.EventArgs e)
        {
            base.OnInit(e);
            cmdUpload.Click += new EventHandler(cmdUpload_Click);
            cmdCancel.Click += new EventHandler(cmdCancel_Click);

            // These assignments must precede any Security call, because the folder-security
            // lookup, path resolution, stored-name mapping and version saving in the upload path
            // all go through Security.
            Security.SecureFiles = this.SecureFiles;
            Security.PortalRootFolder = this.PortalRootFolder;
            Security.UserAdministratorRoleName = this.PortalSettings.AdministratorRoleName;
            Security.UserIsAuthenticated = Request.IsAuthenticated;
            Security.UserIsSuperUser = this.UserInfo.IsSuperUser;
            Security.UserRoles = this.UserInfo.Roles;
            Security.UserId = this.UserInfo.UserID;
            SetupUI();
        }

        /// <summary>
        /// Builds the form for the current request: thread culture, localized texts, moderation
        /// behavior and which upload control is visible.
        /// </summary>
        private void SetupUI()
        {
            // The culture is set on the request thread before the texts are fetched.
            Thread.CurrentThread.CurrentCulture = new CultureInfo(this.Locale);

            DocumentFile.Text = DotNetNuke.Services.Localization.Localization.GetString("DocumentFile", this.LocalResourceFile);
            DocumentFileHelp.Text = DotNetNuke.Services.Localization.Localization.GetString("DocumentFileHelp", this.LocalResourceFile);

            DocumentUnzip.Text = DotNetNuke.Services.Localization.Localization.GetString("DocumentUnzip", this.LocalResourceFile);
            DocumentUnzipHelp.Text = DotNetNuke.Services.Localization.Localization.GetString("DocumentUnzipHelp", this.LocalResourceFile);

            DocumentOverwrite.Text = DotNetNuke.Services.Localization.Localization.GetString("DocumentOverwrite", this.LocalResourceFile);
            DocumentOverwriteHelp.Text = DotNetNuke.Services.Localization.Localization.GetString("DocumentOverwriteHelp", this.LocalResourceFile);

            UploadProgress.Text = DotNetNuke.Services.Localization.Localization.GetString("UploadProgress", this.LocalResourceFile);
            UploadProgressHelp.Text = DotNetNuke.Services.Localization.Localization.GetString("UploadProgressHelp", this.LocalResourceFile);

            cmdCancel.Text = DotNetNuke.Services.Localization.Localization.GetString("cmdCancel", this.LocalResourceFile);
            cmdUpload.Text = DotNetNuke.Services.Localization.Localization.GetString("cmdUpdate", this.LocalResourceFile);

            // Moderation is read from the database here for the UI only; cmdUpload_Click queries
            // it again when the upload runs.
            DocumentLibraryController objDocumentLibraryController = new DocumentLibraryController();
            bool bFolderModerate = objDocumentLibraryController.SelectFolderModerate(this.FolderID, this.PortalID);

            if (bFolderModerate)
            {
                chxDocumentUnzip.Enabled = false;
                // The old onclick is removed first so only one attribute remains. The confirm
                // returns false when the user cancels, which stops the postback.
                cmdUpload.Attributes.Remove("onclick");
                cmdUpload.Attributes.Add("onclick", String.Format("return confirm('{0}');", DotNetNuke.Services.Localization.Localization.GetString("uploadModerateFolConfirm", this.LocalResourceFile)));
            }

            // Only one of the two inputs is visible at a time, and the progress bar follows the
            // large-upload input.
            fileUpload.Visible = !this.BigUploads;
            bigFileUpload.Visible = progressBarItem.Visible = this.BigUploads;

            if (this.BigUploads) 
            {
                // Only the large-upload path shows progress, so only then is the upload button
                // tied to the bar.
                progressBarId.AddTrigger(cmdUpload);
            }

            DotNetNuke.Framework.jQuery.RegisterDorvatorJQueryPlugins(this.Page);
            DotNetNuke.Framework.jQuery.RequestHoverIntentRegistration();
        }

        /// <summary>
        /// Upload handler: checks that a file was posted and that the user may add documents, picks
        /// the folder path, saves through SaveFile, then builds the event arguments from what
        /// SaveFile returned and what is on disk.
        /// </summary>
        protected void cmdUpload_Click(object sender, System.EventArgs e)
        {
            // An empty submission returns without saving, logging or raising the event.
            if (this.BigUploads)
            {
                if (!bigFileUpload.HasFile) return;
            }
            else
            {
                if (fileUpload.PostedFile.FileName == "") return;
            }

            // Only a user with the right to add documents to the folder uploads into it.
            System.Collections.Hashtable oFolderSecurity = Security.GetUserFolderSecurity(this.FolderID);
            if (oFolderSecurity == null || !(bool)oFolderSecurity["adddoc"]) return;

            try
            {
                // Any exception from here on, including an extension rejected inside SaveFile,
                // lands in the catch below.
                string sFolderPath = string.Empty;
                DocumentLibraryController objDocumentLibraryController = new DocumentLibraryController();

                bool bFolderModerate = false;
                bFolderModerate = objDocumentLibraryController.SelectFolderModerate(this.FolderID, this.PortalID);

                // Unmoderated uploads go straight into the folder's own directory. Moderated ones
                // are staged in Security.ModerateFolderPath, so every existence check in SaveFile
                // looks there.
                if (bFolderModerate == false)
                {
                    sFolderPath = Security.GetFolderPath(this.FolderID);
                }
                else
                {
                    sFolderPath = Security.ModerateFolderPath;
                }

                // Only the standard input yields an HttpPostedFile. For large uploads myFile stays
                // null, and the two-argument SaveFile reads bigFileUpload directly.
                HttpPostedFile myFile = null;
                if (!this.BigUploads)
                    myFile = fileUpload.PostedFile;

                // The ternary keeps each input type on its own overload; both return a
                // FileUploaderParameters with the id or ids created.
                FileUploaderParameters oFileUploaderParameters = (BigUploads) ? this.SaveFile(sFolderPath, bFolderModerate) : this.SaveFile(sFolderPath, myFile, bFolderModerate);

                if (FileUploaderExecuted != null)
                {
                    // The file name is cut out with the same steps SaveFile uses, so sFilePath
                    // below points to the same stored file that SaveFile wrote.
                    int iFilePointer = (BigUploads) ? bigFileUpload.FileName.Replace(@"\", "/").LastIndexOf("/") : myFile.FileName.Replace(@"\", "/").LastIndexOf("/");
                    string sFileName = (BigUploads) ? bigFileUpload.FileName.Substring(iFilePointer + 1, bigFileUpload.FileName.Length - iFilePointer - 1) : myFile.FileName.Substring(iFilePointer + 1, myFile.FileName.Length - iFilePointer - 1);

                    string sFilePath = sFolderPath + @"\" + Security.GetFileNameInternal(sFileName);
                    FileUploaderExecutedEventArgs oFileUploaderExecutedEventArgs = new FileUploaderExecutedEventArgs();

                    // With unzip checked, the result depends on what is on disk after SaveFile. A
                    // saved non-zip file still exists and opens the properties view; an existing
                    // .zip does not. An archive that was processed has been deleted, so neither
                    // branch runs and the flag keeps the value the new args object starts with.
                    if (chxDocumentUnzip.Checked)
                    {
                        if (File.Exists(sFilePath))
                        {
                            if (Path.GetExtension(sFilePath).ToLower() == ".zip")
                            {
                                oFileUploaderExecutedEventArgs.ShowDocumentProperties = false;
                            }
                            else
                            {
                                oFileUploaderExecutedEventArgs.ShowDocumentProperties = true;
                                oFileUploaderExecutedEventArgs.IsFolderModerated = bFolderModerate;
                            }
                        }
                    }
                    else
                    {
                        // Without unzip, the properties view is offered when SaveFile returned a
                        // document id other than -1 or a non-empty list of unzipped ids.
                        if (oFileUploaderParameters.DocumentId != -1 || oFileUploaderParameters.DocumentsIds.Count > 0)
                        {
                            oFileUploaderExecutedEventArgs.ShowDocumentProperties = true;
                        }
                        else
                        {
                            oFileUploaderExecutedEventArgs.ShowDocumentProperties = false;
                        }

                        oFileUploaderExecutedEventArgs.IsFolderModerated = bFolderModerate;
                    }

                    
                    // A single id goes out when properties are shown. Otherwise the list of
                    // unzipped ids is sent, or null when there are none.
                    if (oFileUploaderExecutedEventArgs.ShowDocumentProperties)
                    {
                        oFileUploaderExecutedEventArgs.DocumentId = oFileUploaderParameters.DocumentId;
                    }
                    else if (oFileUploaderParameters.DocumentsIds.Count > 0)
                    {
                        oFileUploaderExecutedEventArgs.DocumentIds = oFileUploaderParameters.DocumentsIds;
                    }
                    else
                    {
                        oFileUploaderExecutedEventArgs.DocumentIds = null;
                    }

                    // Script produced by UnzipFile (tree updates for new folders) is passed
                    // through for the host to run.
                    oFileUploaderExecutedEventArgs.JavaScript = oFileUploaderParameters.JavaScript;
                    FileUploaderExecuted(this, oFileUploaderExecutedEventArgs);
                }
            }
            catch (Exception exc)
            {
                // Failure report. The script body without its tag goes to event handlers. If a
                // handler throws, the full script block is registered as startup script on this
                // page instead. The exception is logged in either case.
                System.String strScript = "";
                System.String strScript1 = "";
                strScript += "<script language='javascript'>";
                strScript1 += "var oStatus = window.parent.document.getElementById('" + this.StatusBarId + "');";
                // Line breaks are removed from the exception message so the generated JavaScript
                // string literal stays on one line.
                strScript1 += "oStatus.innerHTML = '<font color=\"red\">" + DotNetNuke.Services.Localization.Localization.GetString("errorAdd", this.LocalResourceFile) + exc.Message.Replace(Environment.NewLine, "") + "</font>';";
                strScript1 += "alert('error - please see the status bar for details');";
                strScript += strScript1 + "</script>";
                // A failing handler is caught here so the error can still reach the browser.
                try 
                {
                    if (FileUploaderExecuted != null)
                    {
                        FileUploaderExecutedEventArgs oFileUploaderExecutedEventArgs = new FileUploaderExecutedEventArgs();
                        oFileUploaderExecutedEventArgs.ShowDocumentProperties = false;
                        oFileUploaderExecutedEventArgs.JavaScript = strScript1;
                        FileUploaderExecuted(this, oFileUploaderExecutedEventArgs);
                    }
                }
                catch {this.Page.ClientScript.RegisterStartupScript(GetType(), "FileUploaderPage", strScript);}
                // Logging runs last, after the failure has been reported.
                Exceptions.LogException(exc);
            }
        }

        /// <summary>
        /// Saves a large upload received by bigFileUpload. Order: create the folder, derive names,
        /// check the extension, resolve any existing file, move the upload in, then either expand
        /// the archive or create a document or moderation record. Returns the id or ids created.
        /// </summary>
        private FileUploaderParameters SaveFile(string sFolderPath, bool bFolderModerate)
        {      
            FileUploaderParameters oFileUploaderParameters = new FileUploaderParameters();

            // Creates the target directory on first use, for example the moderation staging
            // folder.
            if (Directory.Exists(sFolderPath) == false)
            {
                Directory.CreateDirectory(sFolderPath);
            }

            // Keeps the text after the last slash or backslash. "C:\Users\x\Report.PDF" becomes
            // "C:/Users/x/Report.PDF", the pointer is 10, and the result is "Report.PDF". A bare
            // "Report.PDF" gives pointer -1 and keeps the whole name.
            int iFilePointer = bigFileUpload.FileName.Replace(@"\", "/").LastIndexOf("/");
            string sFileName = bigFileUpload.FileName.Substring(iFilePointer + 1, bigFileUpload.FileName.Length - iFilePointer - 1);

            // The file is stored on disk under the name Security.GetFileNameInternal returns,
            // while the database receives both the original and the stored name.
            string sFileNameInternal = Security.GetFileNameInternal(sFileName);
            string sFilePath = sFolderPath + @"\" + sFileNameInternal;
            // ".PDF" becomes "pdf"; "a.tar.gz" gives "gz"; a name without an extension gives an
            // empty string.
            string sFileExtension = Path.GetExtension(sFileName).ToLower().Trim(new char[] { '.' });

            // A rejected extension throws before anything touches disk, and the message reaches
            // the user through cmdUpload_Click's catch.
            if (FileExtensionValidator.IsFileExtensionValid(this.ModuleId, sFileExtension) == false)
            {
                throw new Exception(DotNetNuke.Services.Localization.Localization.GetString("errorAddExtension", this.LocalResourceFile));
            }

            DocumentLibraryController objDocumentLibraryController = new DocumentLibraryController();

            DocumentLibraryInfoDocument objDocumentModeratedExists = null;
            DocumentLibraryInfoDocument objDocumentExists = null;

            // Only moderated folders look up a pending moderation record by original name. That
            // record decides both the overwrite case below and the database step later.
            if (bFolderModerate)
            {
                objDocumentModeratedExists = objDocumentLibraryController.SelectDocumentModerateByDocumentName(sFileName, this.FolderID);
            }

            // Resolving an existing stored file. Each branch either deletes it so the new upload
            // can be written, or leaves it and shows an alert; a file left in place means nothing
            // is saved further down.
            if (File.Exists(sFilePath))
            {
                if (chxDocumentOverwrite.Checked)
                {
                    if (bFolderModerate == false)
                    {
                        if (chxDocumentUnzip.Checked == false)
                        {
                            // A version of the old file is kept before deletion, except when unzip
                            // is checked.
                            Security.SaveVersion(this.FolderID, sFileName, sFilePath, this.ModuleId);
                        }
                        File.Delete(sFilePath);
                    }
                    else
                    {
                        if (objDocumentModeratedExists != null)
                        {
                            // A pending record in this folder may be replaced only while its
                            // status is Revise. Any other status, or a record in another folder,
                            // keeps the file and shows fileBeingModerated.
                            if (objDocumentModeratedExists.FolderId == this.FolderID)
                            {
                                if (objDocumentModeratedExists.DocumentModerateStatus == Security.DocumentModerateStatus.Revise)
                                {
                                    File.Delete(sFilePath);
                                }
                                else
                                {
                                    this.Page.ClientScript.RegisterClientScriptBlock(this.GetType(), "alert", "<script language=\"javascript\" type=\"text/javascript\"> alert(\"" + DotNetNuke.Services.Localization.Localization.GetString("fileBeingModerated", this.LocalResourceFile) + "\")</script>");
                                }
                            }
                            else
                            {
                                this.Page.ClientScript.RegisterClientScriptBlock(this.GetType(), "alert", "<script language=\"javascript\" type=\"text/javascript\"> alert(\"" + DotNetNuke.Services.Localization.Localization.GetString("fileBeingModerated", this.LocalResourceFile) + "\")</script>");
                            }
                        }
                        else
                        {
                            File.Delete(sFilePath);
                        }
                    }
                }
                else
                {
                    // Without overwrite, the existing file stays, the fileExists alert is shown,
                    // and the method returns the parameters object as constructed.
                    this.Page.ClientScript.RegisterClientScriptBlock(this.GetType(), "alert", "<script language=\"javascript\" type=\"text/javascript\"> alert(\"" + DotNetNuke.Services.Localization.Localization.GetString("fileExists", this.LocalResourceFile) + "\")</script>");
                }
            }

            // Checks the disk again: the upload is written only when no file is there now, meaning
            // none existed or one was just deleted.
            if (File.Exists(sFilePath) == false)
            {
                // Places the received upload at the stored path.
                bigFileUpload.MoveTo(sFilePath, MoveToOptions.Overwrite);
                try
                {
                    // The archive is only a carrier. It is deleted after this branch whether or
                    // not it was expanded, and in a moderated folder it is never expanded.
                    if (chxDocumentUnzip.Checked == true && System.IO.Path.GetExtension(sFileName).ToLower() == ".zip")
                    {
                        if (bFolderModerate == false)
                        {
                            oFileUploaderParameters = this.UnzipFile(sFolderPath, sFileNameInternal);
                        }
                        else
                        {
                            this.Page.ClientScript.RegisterClientScriptBlock(this.GetType(), "alert", "<script language=\"javascript\" type=\"text/javascript\"> alert(\"" + DotNetNuke.Services.Localization.Localization.GetString("folderModerateNoUnzip", this.LocalResourceFile) + "\")</script>");
                        }
                        File.Delete(sFilePath);
                    }
                    else
                    {
                        // Stays int.MinValue when a pending record exists whose status is not
                        // Revise, because no branch below assigns an id in that case.
                        int iDocumentId = int.MinValue;

                        if (bFolderModerate == false)
                        {
                            // A new document gets the placeholder description
                            // "#NODESCRIPTIONUPDATE#", an empty category list and
                            // DateTime.MinValue as expiration; ContentLength supplies the size in
                            // bytes.
                            iDocumentId = objDocumentLibraryController.InsertDocument(this.FolderID, sFileName, sFileNameInternal, "#NODESCRIPTIONUPDATE#", Convert.ToInt32(bigFileUpload.ContentLength), "", this.UserID, this.UserName, this.UserFullName, DateTime.MinValue);
                        }
                        else
                        {
                            if (objDocumentModeratedExists != null)
                            {
                                // A record returned for revision is resubmitted. Its categories
                                // are gathered, it is updated to Submitted with its own name,
                                // description and expiration, and its moderation id becomes the
                                // result.
                                if (objDocumentModeratedExists.DocumentModerateStatus == Security.DocumentModerateStatus.Revise)
                                {
                                    string strCategories = string.Empty;
                                    try
                                    {
                                        // Category ids are joined with commas and the trailing
                                        // comma is trimmed, so ids 3 and 7 give "3,7". A lookup
                                        // failure is logged, and the update proceeds with whatever
                                        // string was built.
                                        ArrayList arrDocumentLibraryInfoCategories = objDocumentLibraryController.SelectCategoryByDocumentModerateId(objDocumentModeratedExists.DocumentModerateId);
                                        foreach (DocumentLibraryInfoCategory objDocumentLibraryInfoCategory in arrDocumentLibraryInfoCategories)
                                        {
                                            string strCategory = objDocumentLibraryInfoCategory.CategoryId.ToString();
                                            strCategories += strCategory + ",";
                                        }
                                        strCategories = strCategories.Trim(new char[] { ',' });
                                    }
                                    catch (System.Exception ex)
                                    {
                                        DorvatorLog.Error(ex);
                                    }


                                    objDocumentLibraryController.UpdateDocumentModerate(objDocumentModeratedExists.DocumentModerateId, objDocumentModeratedExists.FolderId, objDocumentModeratedExists.DocumentName, objDocumentModeratedExists.DocumentNameInternal, objDocumentModeratedExists.DocumentDescription, strCategories, this.UserID, this.UserName, this.UserFullName, Security.DocumentModerateStatus.Submitted, objDocumentModeratedExists.DocumentDate_Expiration);
                                    iDocumentId = objDocumentModeratedExists.DocumentModerateId;
                                }
                            }
                            else
                            {
                                // With no pending record, a published document of the same name in
                                // this folder is looked up. If it exists, the new moderation
                                // record points at it and copies its metadata and categories.
                                objDocumentExists = objDocumentLibraryController.SelectDocumentByDocumentName(sFileName, this.FolderID);
                                if (objDocumentExists != null)
                                {
                                    string strCategories = string.Empty;
                                    try
                                    {
                                        ArrayList arrDocumentLibraryInfoCategories = objDocumentLibraryController.SelectCategoryByDocumentId(objDocumentExists.DocumentId);
                                        foreach (DocumentLibraryInfoCategory objDocumentLibraryInfoCategory in arrDocumentLibraryInfoCategories)
                                        {
                                            string strCategory = objDocumentLibraryInfoCategory.CategoryId.ToString();
                                            strCategories += strCategory + ",";
                                        }
                                        strCategories = strCategories.Trim(new char[] { ',' });
                                    }
                                    catch (System.Exception ex)
                                    {
                                        DorvatorLog.Error(ex);
                                    }

                                    iDocumentId = objDocumentLibraryController.InsertDocumentModerate(objDocumentExists.DocumentId, this.FolderID, objDocumentExists.DocumentName, objDocumentExists.DocumentNameInternal, objDocumentExists.DocumentDescription, Convert.ToInt32(bigFileUpload.ContentLength), strCategories, this.UserID, this.UserName, this.UserFullName, Security.DocumentModerateStatus.Submitted, objDocumentExists.DocumentDate_Expiration);
                                }
                                else
                                {
                                    // No earlier document exists: a fresh moderation record is
                                    // created with int.MinValue as the document id, the uploaded
                                    // names and the placeholder description.
                                    iDocumentId = objDocumentLibraryController.InsertDocumentModerate(int.MinValue, this.FolderID, sFileName, sFileNameInternal, "#NODESCRIPTIONUPDATE#", Convert.ToInt32(bigFileUpload.ContentLength), "", this.UserID, this.UserName, this.UserFullName, Security.DocumentModerateStatus.Submitted, DateTime.MinValue);
                                }
                            }
                        }
                        oFileUploaderParameters.DocumentId = iDocumentId;
                    }
                }
                catch (Exception exc)
                {
                    // Any failure after the file was written removes it, then rethrows so
                    // cmdUpload_Click reports the error.
                    File.Delete(sFilePath);
                    throw exc;
                }
            }

            return oFileUploaderParameters;
        }
        /// <summary>
        /// Saves a file from the standard input. The steps match the large-upload overload, except
        /// that the file is written with HttpPostedFile.SaveAs and sizes come from its
        /// ContentLength.
        /// </summary>
        private FileUploaderParameters SaveFile(string sFolderPath, HttpPostedFile oHttpPostedFile, bool bFolderModerate)
        {
            FileUploaderParameters oFileUploaderParameters = new FileUploaderParameters();

            if (Directory.Exists(sFolderPath) == false)
            {
                Directory.CreateDirectory(sFolderPath);
            }

            // Browsers may send a full client path or a bare name; both forms reduce to the bare
            // name, as in the other overload.
            int iFilePointer = oHttpPostedFile.FileName.Replace(@"\", "/").LastIndexOf("/");
            string sFileName = oHttpPostedFile.FileName.Substring(iFilePointer + 1, oHttpPostedFile.FileName.Length - iFilePointer - 1);

            string sFileNameInternal = Security.GetFileNameInternal(sFileName);
            string sFilePath = sFolderPath + @"\" + sFileNameInternal;
            string sFileExtension = System.IO.Path.GetExtension(sFileName).ToLower().Trim(new char[] { '.' });

            // An invalid extension throws before the directory contents are touched.
            if (FileExtensionValidator.IsFileExtensionValid(this.ModuleId, sFileExtension) == false)
            {
                throw new Exception(DotNetNuke.Services.Localization.Localization.GetString("errorAddExtension", this.LocalResourceFile));
            }

            DocumentLibraryController objDocumentLibraryController = new DocumentLibraryController();

            DocumentLibraryInfoDocument objDocumentModeratedExists = null;
            DocumentLibraryInfoDocument objDocumentExists = null;

            if (bFolderModerate)
            {
                objDocumentModeratedExists = objDocumentLibraryController.SelectDocumentModerateByDocumentName(sFileName, this.FolderID);
            }

            // The same existing-file rules apply: overwrite with a version in unmoderated folders,
            // Revise-only replacement in moderated folders, and an alert otherwise.
            if (File.Exists(sFilePath))
            {
                if (chxDocumentOverwrite.Checked)
                {
                    if (bFolderModerate == false)
                    {
                        if (chxDocumentUnzip.Checked == false)
                        {
                            Security.SaveVersion(this.FolderID, sFileName, sFilePath, this.ModuleId);
                        }
                        File.Delete(sFilePath);
                    }
                    else
                    {
                        if (objDocumentModeratedExists != null)
                        {
                            if (objDocumentModeratedExists.FolderId == this.FolderID)
                            {
                                if (objDocumentModeratedExists.DocumentModerateStatus == Security.DocumentModerateStatus.Revise)
                                {
                                    File.Delete(sFilePath);
                                }
                                else
                                {
                                    this.Page.ClientScript.RegisterClientScriptBlock(this.GetType(), "alert", "<script language=\"javascript\" type=\"text/javascript\"> alert(\"" + DotNetNuke.Services.Localization.Localization.GetString("fileBeingModerated", this.LocalResourceFile) + "\")</script>");
                                }
                            }
                            else
                            {
                                this.Page.ClientScript.RegisterClientScriptBlock(this.GetType(), "alert", "<script language=\"javascript\" type=\"text/javascript\"> alert(\"" + DotNetNuke.Services.Localization.Localization.GetString("fileBeingModerated", this.LocalResourceFile) + "\")</script>");
                            }
                        }
                        else
                        {
                            File.Delete(sFilePath);
                        }
                    }
                }
                else
                {
                    this.Page.ClientScript.RegisterClientScriptBlock(this.GetType(), "alert", "<script language=\"javascript\" type=\"text/javascript\"> alert(\"" + DotNetNuke.Services.Localization.Localization.GetString("fileExists", this.LocalResourceFile) + "\")</script>");
                }
            }

            // Writing happens only when the path is free after the checks above.
            if (File.Exists(sFilePath) == false)
            {
                oHttpPostedFile.SaveAs(sFilePath);
                try
                {
                    // A zip with unzip checked is expanded only in unmoderated folders and is
                    // removed in both cases.
                    if (chxDocumentUnzip.Checked == true && System.IO.Path.GetExtension(sFileName).ToLower() == ".zip")
                    {
                        if (bFolderModerate == false)
                        {
                            oFileUploaderParameters = this.UnzipFile(sFolderPath, sFileNameInternal);
                        }
                        else
                        {
                            this.Page.ClientScript.RegisterClientScriptBlock(this.GetType(), "alert", "<script language=\"javascript\" type=\"text/javascript\"> alert(\"" + DotNetNuke.Services.Localization.Localization.GetString("folderModerateNoUnzip", this.LocalResourceFile) + "\")</script>");
                        }
                        File.Delete(sFilePath);
                    }
                    else
                    {
                        int iDocumentId = int.MinValue;

                        // Unmoderated folders get a published document directly; moderated folders
                        // get a moderation record created or updated below.
                        if (bFolderModerate == false)
                        {
                            iDocumentId = objDocumentLibraryController.InsertDocument(this.FolderID, sFileName, sFileNameInternal, "#NODESCRIPTIONUPDATE#", Convert.ToInt32(oHttpPostedFile.ContentLength), "", this.UserID, this.UserName, this.UserFullName, DateTime.MinValue);
                        }
                        else
                        {
                            // The branch for a pending record with Revise status resubmits it; a
                            // pending record in any other status leaves the id at int.MinValue.
                            if (objDocumentModeratedExists != null)
                            {
                                if (objDocumentModeratedExists.DocumentModerateStatus == Security.DocumentModerateStatus.Revise)
                                {
                                    string strCategories = string.Empty;
                                    try
                                    {
                                        ArrayList arrDocumentLibraryInfoCategories = objDocumentLibraryController.SelectCategoryByDocumentModerateId(objDocumentModeratedExists.DocumentModerateId);
                                        foreach (DocumentLibraryInfoCategory objDocumentLibraryInfoCategory in arrDocumentLibraryInfoCategories)
                                        {
                                            string strCategory = objDocumentLibraryInfoCategory.CategoryId.ToString();
                                            strCategories += strCategory + ",";
                                        }
                                        strCategories = strCategories.Trim(new char[] { ',' });
                                    }
                                    catch (System.Exception ex)
                                    {
                                        DorvatorLog.Error(ex);
                                    }


                                    objDocumentLibraryController.UpdateDocumentModerate(objDocumentModeratedExists.DocumentModerateId, objDocumentModeratedExists.FolderId, objDocumentModeratedExists.DocumentName, objDocumentModeratedExists.DocumentNameInternal, objDocumentModeratedExists.DocumentDescription, strCategories, this.UserID, this.UserName, this.UserFullName, Security.DocumentModerateStatus.Submitted, objDocumentModeratedExists.DocumentDate_Expiration);
                                    iDocumentId = objDocumentModeratedExists.DocumentModerateId;
                                }
                            }
                            else
                            {
                                // Lacking a pending record, the published document of the same
                                // name, if any, becomes the base of the new moderation record.
                                objDocumentExists = objDocumentLibraryController.SelectDocumentByDocumentName(sFileName, this.FolderID);
                                if (objDocumentExists != null)
                                {
                                    string strCategories = string.Empty;
                                    try
                                    {
                                        ArrayList arrDocumentLibraryInfoCategories = objDocumentLibraryController.SelectCategoryByDocumentId(objDocumentExists.DocumentId);
                                        foreach (DocumentLibraryInfoCategory objDocumentLibraryInfoCategory in arrDocumentLibraryInfoCategories)
                                        {
                                            string strCategory = objDocumentLibraryInfoCategory.CategoryId.ToString();
                                            strCategories += strCategory + ",";
                                        }
                                        strCategories = strCategories.Trim(new char[] { ',' });
                                    }
                                    catch (System.Exception ex)
                                    {
                                        DorvatorLog.Error(ex);
                                    }

                                    iDocumentId = objDocumentLibraryController.InsertDocumentModerate(objDocumentExists.DocumentId, this.FolderID, objDocumentExists.DocumentName, objDocumentExists.DocumentNameInternal, objDocumentExists.DocumentDescription, Convert.ToInt32(oHttpPostedFile.ContentLength), strCategories, this.UserID, this.UserName, this.UserFullName, Security.DocumentModerateStatus.Submitted, objDocumentExists.DocumentDate_Expiration);
                                }
                                else
                                {
                                    iDocumentId = objDocumentLibraryController.InsertDocumentModerate(int.MinValue, this.FolderID, sFileName, sFileNameInternal, "#NODESCRIPTIONUPDATE#", Convert.ToInt32(oHttpPostedFile.ContentLength), "", this.UserID, this.UserName, this.UserFullName, Security.DocumentModerateStatus.Submitted, DateTime.MinValue);
                                }
                            }
                        }
                        oFileUploaderParameters.DocumentId = iDocumentId;
                    }
                }
                catch (Exception exc)
                {
                    // The saved file is removed before the error is rethrown to the click handler.
                    File.Delete(sFilePath);
                    throw exc;
                }
            }

            return oFileUploaderParameters;
        }
        /// <summary>
        /// Expands a saved archive in two passes over the zip stream. The first pass collects
        /// subfolder paths and creates missing library folders under known parents. The second pass
        /// writes each allowed file and inserts a document for it. Returns the new document ids
        /// plus script that updates the client tree.
        /// </summary>
        private FileUploaderParameters UnzipFile(string sFolderPath, string sFileNameInternal)
        {
            FileUploaderParameters oFileUploaderParameters = new FileUploaderParameters();

            DocumentLibraryController objDocumentLibraryController = new DocumentLibraryController();
            // The stream is opened twice, once per pass; each finally block closes the stream it
            // opened.
            ICSharpCode.SharpZipLib.Zip.ZipInputStream oZipInputStream = null;

            ICSharpCode.SharpZipLib.Zip.ZipEntry oZipEntry = null;
            System.IO.FileStream f = null;
            string sFilePath = sFolderPath + @"\" + sFileNameInternal;

            // Maps a full folder path (relative part lowercased) to its library folder id; the
            // second pass uses it to place each file.
            Hashtable htblFolders = new Hashtable();
            try
            {
                   // All portal folders are loaded once; folders created below are appended so
                   // deeper paths in the same archive can find them as parents.
                   ArrayList arrFolders = objDocumentLibraryController.SelectFolderAll(false, this.PortalID);
                    oZipInputStream = new ICSharpCode.SharpZipLib.Zip.ZipInputStream(System.IO.File.OpenRead(sFilePath));
                    // Entries arrive in archive order; a null entry marks the end.
                    oZipEntry = oZipInputStream.GetNextEntry();

                    ArrayList arrFoldersZip = new ArrayList();
                    while (oZipEntry != null)
                    {
                        // Only entries that are directories or that sit inside a subfolder
                        // contribute folder paths.
                        if (oZipEntry.IsDirectory || Path.GetDirectoryName(oZipEntry.Name) != string.Empty)
                        {
                            string sFolderName = string.Empty;
                            if (oZipEntry.IsDirectory)
                            {
                                // Directory entry "Docs/Sub/" becomes "Docs\Sub", adding
                                // "<target>\docs\sub"; the loop below then also adds
                                // "<target>\docs".
                                sFolderName = oZipEntry.Name.Replace('/', Path.DirectorySeparatorChar).TrimEnd(Path.DirectorySeparatorChar);
                                if (arrFoldersZip.Contains(sFolderPath + Path.DirectorySeparatorChar + sFolderName.ToLower()) == false)
                                {
                                    arrFoldersZip.Add(sFolderPath + Path.DirectorySeparatorChar + sFolderName.ToLower());
                                }

                                String folderNameTemp = sFolderName;
                                // Walks up one level at a time. The condition stops once no
                                // separator remains past index 0, so the top-level name is the
                                // last one added.
                                while (folderNameTemp.IndexOf(Path.DirectorySeparatorChar) > 0)
                                {
                                    // Keeps the text before the last separator, so "Docs\Sub"
                                    // becomes "Docs".
                                    folderNameTemp = folderNameTemp.Substring(0, folderNameTemp.Length - (folderNameTemp.Length - folderNameTemp.LastIndexOf(Path.DirectorySeparatorChar)));
                                    if (arrFoldersZip.Contains(sFolderPath + Path.DirectorySeparatorChar + folderNameTemp.ToLower()) == false)
                                    {
                                        arrFoldersZip.Add(sFolderPath + Path.DirectorySeparatorChar + folderNameTemp.ToLower());
                                    }
                                }
                            }
                            else
                            {
                                // For a file entry only its immediate folder is added:
                                // "Docs/Sub/a.txt" adds "<target>\docs\sub" but not
                                // "<target>\docs".
                                sFolderName = Path.GetDirectoryName(oZipEntry.Name.Replace('/', Path.DirectorySeparatorChar).TrimEnd(Path.DirectorySeparatorChar));
                                if (arrFoldersZip.Contains(sFolderPath + Path.DirectorySeparatorChar + sFolderName.ToLower()) == false)
                                {
                                    if (arrFoldersZip.Contains(sFolderPath + Path.DirectorySeparatorChar + sFolderName.ToLower()) == false)
                                    {
                                        arrFoldersZip.Add(sFolderPath + Path.DirectorySeparatorChar + sFolderName.ToLower());
                                    }
                                }
                            }
                        }
                        oZipEntry = oZipInputStream.GetNextEntry();
                    }

                    // A parent path is a prefix of its children's paths and so sorts before them,
                    // letting parents be created before children.
                    arrFoldersZip.Sort();

                    foreach (string sFolderPathZip in arrFoldersZip)
                    {
                        bool bFolderPathZipExists = false;
                        bool bLastpathExists = false;
                        int iFolderIdNew = int.MinValue;
                        int iFolderId = int.MinValue;

                        // Folder paths are matched case-insensitively against the library's stored
                        // paths.
                        foreach (DocumentLibraryInfoFolder objDocumentLibraryInfoFolder in arrFolders)
                        {
                            if (sFolderPathZip.ToLower() == objDocumentLibraryInfoFolder.FolderPath.ToLower())
                            {
                                bFolderPathZipExists = true;
                                iFolderIdNew = objDocumentLibraryInfoFolder.FolderId;

                                // Each path occurs once in arrFoldersZip, so each key is added to
                                // the table only once.
                                htblFolders.Add(sFolderPathZip, iFolderIdNew);

                                break;
                            }
                        }

                        // A missing folder is created only when its parent path is already a
                        // library folder, either from the start or created earlier in this loop.
                        // Otherwise nothing is created for that path.
                        if (!bFolderPathZipExists)
                        {
                            foreach (DocumentLibraryInfoFolder objDocumentLibraryInfoFolder in arrFolders)
                            {
                                // The parent path is the text before the last separator, for
                                // example "<target>\docs" for "<target>\docs\sub".
                                if (sFolderPathZip.Substring(0, sFolderPathZip.LastIndexOf(Path.DirectorySeparatorChar)).ToLower() == objDocumentLibraryInfoFolder.FolderPath.ToLower())
                                {
                                    bLastpathExists = true;
                                    iFolderId = objDocumentLibraryInfoFolder.FolderId;
                                    break;
                                }
                            }

                            if (bLastpathExists && iFolderId != int.MinValue)
                            {
                                // The directory is created on disk, and its last segment becomes
                                // the folder name.
                                System.IO.DirectoryInfo oDirectoryInfo = Directory.CreateDirectory(sFolderPathZip);
                                // Registers the new folder under the parent's id in the current
                                // portal.
                                iFolderIdNew = objDocumentLibraryController.InsertFolder(iFolderId, oDirectoryInfo.Name, sFolderPathZip, true, false, "", this.PortalID);

                                DocumentLibraryInfoFolder oDocumentLibraryInfoFolder = new DocumentLibraryInfoFolder();

                                oDocumentLibraryInfoFolder.FolderId = iFolderIdNew;
                                oDocumentLibraryInfoFolder.FolderName = oDirectoryInfo.Name;
                                oDocumentLibraryInfoFolder.FolderPath = sFolderPathZip;

                                // Appended so that paths later in the sorted list can find this
                                // folder as their parent.
                                arrFolders.Add(oDocumentLibraryInfoFolder);
                                htblFolders.Add(sFolderPathZip, iFolderIdNew);

                                // One script call per created folder, passing "FOL|new id",
                                // "FOL|parent id" and the name, for the host to run in the parent
                                // window.
                                oFileUploaderParameters.JavaScript += "window.parent.updateTreeNodeAfterInsertCallback('FOL|" + iFolderIdNew + "','FOL|" + iFolderId + "','" + oDirectoryInfo.Name + "');";
                            }
                        }
                    }
            }
            finally
            {
                // The first stream is closed and the portal's folders rebuilt even if the first
                // pass failed; an exception still propagates after this block.
                if (oZipInputStream != null)
                {
                    oZipInputStream.Close();
                }
                // The rebuild runs once after all folder inserts instead of once per folder.
                objDocumentLibraryController.FolderRebuild(this.PortalID);
            }

            try
            {
                // A fresh stream is needed because the zip stream only reads forward.
                oZipInputStream = new ICSharpCode.SharpZipLib.Zip.ZipInputStream(System.IO.File.OpenRead(sFilePath));
                oZipEntry = oZipInputStream.GetNextEntry();

                while (oZipEntry != null)
                {
                    // Directory entries and names that end in a slash carry no file data and are
                    // skipped.
                    if (oZipEntry.IsDirectory == false 
                        && System.IO.Path.GetFileName(oZipEntry.Name) != string.Empty)
                    {
                        int iFolderId = int.MinValue;

                        string sFileName = System.IO.Path.GetFileName(oZipEntry.Name);
                        string sEntryFileNameInternal = Security.GetFileNameInternal(sFileName);

                        // "Docs/Sub/a.txt" yields "Docs\Sub", so the entry folder becomes
                        // "<target>\docs\sub", the same form as the first pass's table keys.
                        string sDirectoryName = System.IO.Path.GetDirectoryName(oZipEntry.Name).TrimEnd(new char[] { '/' }).Replace('/', Path.DirectorySeparatorChar);
                        
                        // Root-level entries give an empty directory name, so the path ends in a
                        // separator and is not a table key; such files fall back to FolderID
                        // below.
                        string sEntryFolderPath = sFolderPath + Path.DirectorySeparatorChar + sDirectoryName.ToLower();
                        sFilePath = sEntryFolderPath + @"\" + sEntryFileNameInternal;
                        // The full path is resolved with ".." segments collapsed and compared
                        // case-insensitively with the target folder plus a separator. An entry
                        // like "../x.txt" resolves outside the target folder and is skipped.
                        bool bInsideFolder = Path.GetFullPath(sFilePath).StartsWith(Path.GetFullPath(sFolderPath).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase);
                        
                        if (sFileName != string.Empty && bInsideFolder)
                        {
                            try
                            {
                                string sFileExtension = System.IO.Path.GetExtension(sFileName).ToLower().Trim(new char[] { '.' });
                                // Files with a rejected extension are skipped silently here,
                                // whereas SaveFile throws for them.
                                if (FileExtensionValidator.IsFileExtensionValid(this.ModuleId, sFileExtension))
                                {
                                    // With overwrite, a version is saved under the entry's folder
                                    // id before the old file is deleted. Without overwrite, an
                                    // existing file stays and the entry is skipped.
                                    if (File.Exists(sFilePath) && chxDocumentOverwrite.Checked)
                                    {
                                        int iFolderIdReverse = int.MinValue;
                                        if (htblFolders.ContainsKey(sEntryFolderPath))
                                        {
                                            iFolderIdReverse = (int)htblFolders[sEntryFolderPath];
                                        }
                                        else
                                        {
                                            iFolderIdReverse = this.FolderID;
                                        }

                                        Security.SaveVersion(iFolderIdReverse, sFileName, sFilePath, this.ModuleId);
                                        File.Delete(sFilePath);
                                    }
                                    

                                    // Writing happens only when the path is free, either because
                                    // no file existed or because it was just deleted.
                                    if (File.Exists(sFilePath) == false)
                                    {
                                        try
                                        {
                                            f = File.Create(sFilePath);

                                            // The current entry is copied in 2048-byte chunks
                                            // until Read returns 0 at the end of the entry's data.
                                            int count = 2048;
                                            byte[] data = new byte[count];
                                            count = oZipInputStream.Read(data, 0, data.Length);
                                            while (count > 0)
                                            {
                                                f.Write(data, 0, count);
                                                count = oZipInputStream.Read(data, 0, data.Length);
                                            }

                                            int iFileSize = 0;
                                            try
                                            {
                                                // Size is taken from the written stream; a failure
                                                // is logged and leaves 0.
                                                iFileSize = (int)f.Length;
                                            }
                                            catch (System.Exception ex)
                                            {
                                                DorvatorLog.Error(ex);
                                            }

                                            // Closed before the database insert.
                                            f.Close();

                                            // The file's folder is its table entry when one
                                            // exists, otherwise the folder the upload targeted.
                                            if (htblFolders.ContainsKey(sEntryFolderPath))
                                            {
                                                iFolderId = (int)htblFolders[sEntryFolderPath];
                                            }
                                            else
                                            {
                                                iFolderId = this.FolderID;
                                            }

                                            // Each extracted file becomes a published document
                                            // with the placeholder description, no categories and
                                            // no expiration.
                                            int iDocumentId = objDocumentLibraryController.InsertDocument(iFolderId, sFileName, sEntryFileNameInternal, "#NODESCRIPTIONUPDATE#", iFileSize, "", this.UserID, this.UserName, this.UserFullName, DateTime.MinValue);

                                            // These ids become DocumentIds in cmdUpload_Click when
                                            // the properties view is not shown.
                                            oFileUploaderParameters.DocumentsIds.Add(iDocumentId);
                                        }
                                        catch (Exception exc)
                                        {
                                            // A failure on one entry is logged and extraction
                                            // moves on to the next entry.
                                            DotNetNuke.Services.Exceptions.Exceptions.LogException(exc);
                                        }
                                    }
                                }
                            }
                            catch (Exception exc)
                            {
                                // Errors from the extension check or version save are also logged
                                // per entry without stopping the loop.
                                DotNetNuke.Services.Exceptions.Exceptions.LogException(exc);
                            }
                        }
                    }
                    oZipEntry = oZipInputStream.GetNextEntry();
                }
            }
            finally
            {

                // Closes the second stream and any output file still open when an exception leaves
                // the loop.
                if (oZipInputStream != null)
                {
                    oZipInputStream.Close();
                }
                if (f != null)
                {
                    f.Close();
                }
            }

            return oFileUploaderParameters;
        }

        /// <summary>
        /// Cancel raises FileUploaderExecuted with fresh arguments and no ids or script, so the
        /// host can close the form; no file is read or saved.
        /// </summary>
        protected void cmdCancel_Click(object sender, System.EventArgs e)
        {
            if (FileUploaderExecuted != null)
            {
                FileUploaderExecutedEventArgs oFileUploaderExecutedEventArgs = new FileUploaderExecutedEventArgs();
                FileUploaderExecuted(this, oFileUploaderExecutedEventArgs);
            }
        }
    }
}
