/*
 * Runs the moderation page of a document library module. It lists pending documents in a paged,
 * sortable grid filtered by user, date range and status, and shows one chosen entry in a detail
 * panel where it can be edited, sent back for revision, resubmitted, rejected or accepted.
 * Page_Load rebuilds the client script and the Security context on every request, and does
 * first-load localization and BindData only on the initial GET. Grid commands, pager controls and
 * moderation buttons then change the ViewState-backed state (sort, page, selected moderate id) and
 * call BindData again. Accepting copies the moderate record into the repository through
 * DocumentLibraryController, moves its file from the moderate folder into the target folder, sends
 * mails and deletes the moderate record.
 */
using System;
using System.Text;
using System.Collections;
using System.Data;
using System.IO;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using DotNetNuke;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Security;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using System.Collections.Generic;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Log.EventLog;
using DotNetNuke.UI.UserControls;
using Telerik.Web.UI;
using DotNetNuke.Instrumentation;
using System.Web.UI.WebControls.Expressions;
using DotNetNuke.Services.FileSystem;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// Module control for the moderation page; implementing IActionable lets the portal pick up the
    /// single back action from ModuleActions.
    /// </summary>
    public class DocumentLibraryModerate : PortalModuleBase, IActionable
    {
        #region Controls

        /// <summary>
        /// Server controls wired by ASP.NET to elements with the same IDs in the page markup; the
        /// handlers below fill, show, hide and enable them.
        /// </summary>
        protected DropDownList cboDocumentFolder;
        protected DropDownList cboJumpToPage;
        protected DropDownList cboJumpToPageTop;
        protected DropDownList cboPageSize;
        protected DropDownList cboStatus;
        protected Anthem.CheckedListBox clbDocumentCategories;
        protected HyperLink cmdBack;
        protected ImageButton cmdEdit;
        protected LinkButton cmdModerateAccept;
        protected LinkButton cmdModerateCancel;
        protected LinkButton cmdModerateReject;
        protected LinkButton cmdModerateRevise;
        protected LinkButton cmdModerateSubmit;
        protected LinkButton cmdModerateUpdate;
        protected HtmlAnchor cmdUser;
        protected LinkButton cmdViewModerate;
        protected DataGrid dgDocument;
        protected HtmlGenericControl divDocumentLibrary;
        protected HtmlGenericControl divEditDocument;
        protected Help hlpDocumentCategories;
        protected Help hlpDocumentDescription;
        protected Help hlpDocumentFolder;
        protected Help hlpDocumentModified;
        protected Help hlpDocumentName;
        protected Help hlpDocumentUploaded;
        protected ImageButton imgFirst;
        protected ImageButton imgFirstTop;
        protected ImageButton imgLast;
        protected ImageButton imgLastTop;
        protected ImageButton imgNext;
        protected ImageButton imgNextTop;
        protected ImageButton imgPrevious;
        protected ImageButton imgPreviousTop;
        protected HtmlImage imgUser;
        protected Label lblDateEnd;
        protected Label lblDateStart;
        protected Label lblDetDocumentDownloads;
        protected Label lblDetDocumentName;
        protected Label lblDetDocumentNameValue;
        protected Label lblDetFolderHierarchy;
        protected Label lblDetFolderHierarchyValue;
        protected Label lblDetTabName;
        protected Label lblDetTabNameValue;
        protected Label lblDocDateMod;
        protected Label lblDocDateUp;
        protected Label lblDocUsrFlNmMod;
        protected Label lblDocUsrFlNmUp;
        protected Label lblDocUsrNmMod;
        protected Label lblDocUsrNmUp;
        protected Label lblDocument;
        protected Label lblDocumentCategories;
        protected Label lblDocumentDescription;
        protected Label lblDocumentFolder;
        protected Label lblDocumentModified;
        protected Label lblDocumentName;
        protected Label lblDocumentUploaded;
        protected Label lblDownloadDetails;
        protected Label lblFilterOptions;
        protected Label lblFolder;
        protected Label lblMessage;
        protected Label lblPageCount;
        protected Label lblPageSize;
        protected Label lblRecordCount;
        protected Label lblStatusLegend;
        protected Label lblStatusRejected;
        protected Label lblStatusRevise;
        protected Label lblStatusSubmitted;
        protected Label lblTitleFileEdition;
        protected Label lblTitleFileUpload;
        protected Label lblTotalRecords;
        protected Label lblUser;
        protected HyperLink lnkDownload;
        protected Repeater repDetDocumentDownloads;
        protected HtmlTable tbDetails;
        protected HtmlTable tbNav1;
        protected HtmlTable tbNav2;
        protected TextBox txtDocumentDescription;
        protected TextBox txtDocumentName;
        protected TextBox txtUser;
        protected CompareValidator valDateEndCompare;
        protected CompareValidator valDateEndDataType;
        protected CompareValidator valDateStartCompare;
        protected CompareValidator valDateStartDataType;
        protected CustomValidator valUser;
        /// <summary>
        /// Date filter inputs; BindData turns an unset picker into DateTime.MinValue before passing
        /// the range to the count and paging queries.
        /// </summary>
        protected DotNetNuke.Web.UI.WebControls.DorvatorDatePicker datepickerStartDate;
        protected DotNetNuke.Web.UI.WebControls.DorvatorDatePicker datepickerEndDate;
        /// <summary>
        /// Caption and help labels for the edit panel; SetupUIFirstLoad fills them from the local
        /// resource file on the first request only.
        /// </summary>
        protected Label DocumentName;
        protected Label DocumentNameHelp;
        protected Label DocumentFolder;
        protected Label DocumentFolderHelp;
        protected Label DocumentCategories;
        protected Label DocumentCategoriesHelp;
        protected Label DocumentDescription;
        protected Label DocumentDescriptionHelp;
        protected Label DocumentUploaded;
        protected Label DocumentUploadedHelp;
        protected Label DocumentModified;
        protected Label DocumentModifiedHelp;

        #endregion
        #region Declarations

        /// <summary>
        /// Cache for DORVATORUserName; while it holds "" the getter reads the "dun" query value
        /// again on each access.
        /// </summary>
        private string _sDORVATORUserName = "";
        /// <summary>
        /// Cache for UserRoles; string.Empty means not computed yet, so the admin marker and the
        /// anonymous result are never stored here and are worked out again on each access.
        /// </summary>
        private string _sUserRoles = string.Empty;
        /// <summary>
        /// Cache for SecureFiles; only a true result sticks, a false value makes the getter read
        /// the module setting again.
        /// </summary>
        private Boolean _bSecureFiles = false;

        #endregion
        #region Properties
        /// <summary>
        /// Reads the module setting "dl_SecureFiles" as a boolean. A missing or empty setting gives
        /// false, "True" gives true, and text that Boolean.Parse rejects is caught and also gives
        /// false. SetupSecurity copies the result into Security.SecureFiles on every request.
        /// </summary>
        public Boolean SecureFiles
        {
            get
            {
                if (this._bSecureFiles == false)
                {
                    if (base.Settings[ "dl_SecureFiles" ] != null)
                    {
                        try
                        {
                            // The empty-string test runs first, so an empty setting short-circuits
                            // to false without Boolean.Parse throwing.
                            this._bSecureFiles = ((string)base.Settings[ "dl_SecureFiles" ] != string.Empty && Boolean.Parse( ( string )base.Settings[ "dl_SecureFiles" ] ) == true );
                        }
                        catch
                        {
                            this._bSecureFiles = false;
                        }
                    }
                }
                return this._bSecureFiles;
            }
        }
        /// <summary>
        /// True until SetupUIFirstLoad has localized the grid once; a missing ViewState entry
        /// counts as true, and setting it false keeps localization from running again.
        /// </summary>
        protected bool LocalizeDataGrid
        {
            get
            {
                return (this.ViewState[ "LDG" ] == null || (bool)this.ViewState[ "LDG" ] == true );
            }
            set
            {
                this.ViewState[ "LDG" ] = value;
            }
        }
        protected StringBuilder JavaScript { get; set; }
        /// <summary>
        /// Sort column kept in ViewState; null until the first sort command, in which case BindData
        /// passes a null sort expression to the paging query.
        /// </summary>
        private string SortFieldName
        {
            get { return this.ViewState[ "SFN" ] == null ? null : this.ViewState[ "SFN" ].ToString(); }
            set { this.ViewState[ "SFN" ] = value; }
        }

        /// <summary>
        /// Sort direction kept in ViewState; defaults to "ASC" and is toggled by
        /// dgDocument_SortCommand.
        /// </summary>
        private string SortFieldDirection
        {
            get { return this.ViewState[ "SFD" ] == null ? "ASC" : this.ViewState[ "SFD" ].ToString(); }
            set { this.ViewState[ "SFD" ] = value; }
        }
        /// <summary>
        /// Page index kept in ViewState with a default of 0; the Destroy command stores the grid's
        /// index here, while BindData reads dgDocument.CurrentPageIndex itself.
        /// </summary>
        protected int CurrentPageIndex
        {
            get
            {
                if (this.ViewState[ "CPI" ] == null)
                {
                    return 0;
                }
                else
                {
                    return (int)this.ViewState[ "CPI" ];
                }
            }
            set
            {
                this.ViewState[ "CPI" ] = value;
            }
        }
        /// <summary>
        /// Builds the role string sent to the moderate queries and to the download link. Admins and
        /// superusers get the marker "#ADMINROLE#", an anonymous user (UserId -1) gets an empty
        /// string, and anyone else gets role names from RoleController joined with '|', for example
        /// roles Registered Users and Editors give "Registered Users|Editors". SetupSecurity splits
        /// the same string back on '|'.
        /// </summary>
        public string UserRoles
        {
            get
            {
                if ( this._sUserRoles != string.Empty )
                {
                    return this._sUserRoles;
                }
                // Check whether this Is the administrator
                if ( DotNetNuke.Security.PortalSecurity.IsInRole( base.PortalSettings.AdministratorRoleName ) || base.UserInfo.IsSuperUser )
                {
                    // This Is the administrator! He gets to see everything in all folders!
                    return "#ADMINROLE#";
                }

                // Check if the user is anonymous
                if ( base.UserId == -1 )
                {
                    return string.Empty;
                }

                RoleController objRoles = new RoleController();
                string[] roles = objRoles.GetRolesByUser( base.UserId, base.PortalId );
                // A null role array becomes an empty string, which also leaves the cache empty so
                // the lookup repeats on the next access.
                string userRoles = roles != null ? String.Join( "|", roles ) : "";
                this._sUserRoles = userRoles;
                return userRoles;
            }
        }
        /// <summary>
        /// Id of the moderate record chosen with Review or Destroy, kept in ViewState so the
        /// moderation buttons on a later postback act on it; -1 when nothing has been chosen.
        /// </summary>
        protected int DocumentModerateID
        {
            get
            {
                if (this.ViewState[ "DMId" ] == null) { return -1; } else { return (int)this.ViewState[ "DMId" ]; }
            }
            set
            {
                this.ViewState[ "DMId" ] = value;
            }
        }
        /// <summary>
        /// User name taken from the URL-decoded "dun" query value; BindData copies it into the user
        /// filter box when that box is empty. A decoding exception leaves the value empty.
        /// </summary>
        public string DORVATORUserName
        {
            get
            {
                if ( this._sDORVATORUserName == "" )
                {
                    if ( Request.QueryString[ "dun" ] != null )
                    {
                        try
                        {
                            this._sDORVATORUserName = Server.UrlDecode( Request.QueryString[ "dun" ] );
                        }
                        catch
                        {
                            this._sDORVATORUserName = "";
                        }
                    }
                }
                return this._sDORVATORUserName;
            }
        }
        #endregion
    #region Event Handlers
        /// <summary>
        /// For every server post, the Pre_Render Event Is used to register the JavaScript.
        /// These scripts are included In the html at the end.
        /// Reason: Injection In the page would mean injecting It In the update panel which would mean that It would be effective for other
        /// objects than the DocumentLibrary module.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void Page_PreRender( object sender, EventArgs e )
        {
            // JavaScript
            if ( JavaScript != null )
            {
                // The script text already contains its own script tags, so the three-argument
                // overload is used, which does not add tags; the fixed key means the block is
                // registered once per page.
                Page.ClientScript.RegisterStartupScript( this.GetType(), "DocumentLibraryModerate", JavaScript.ToString() );
            }
        }

        /// <summary>
        /// SetupUI and SetupSecurity run on every request, postbacks included, so the script block
        /// and the Security user context are in place before event handlers, which run after Load,
        /// call into Security. Localization and the first bind run only on the initial request
        /// because the controls keep their state in ViewState afterwards.
        /// </summary>
        protected void Page_Load( object sender, EventArgs e )
        {
            try
            {
                this.SetupUI();
                this.SetupSecurity();
                if ( !this.Page.IsPostBack )
                {
                    this.SetupUIFirstLoad();
                    this.BindData();
                }
            }
            catch ( Exception exc )
            {
                // Any failure while loading is handed to the platform's module-load error handling
                // instead of breaking the whole page.
                Exceptions.ProcessModuleLoadException( this, exc );
            }
        }
        #region Events Moderate Panel
        /// <summary>
        /// Applies the current filter values (user, dates, status) by rebinding the grid.
        /// </summary>
        protected void cmdViewModerate_Click( object sender, System.EventArgs e )
        {
            this.BindData();
        }
        /// <summary>
        /// Has no body: the postback alone closes the detail panel, because SetupUI hides tbDetails
        /// on every request and only the Review command shows it again.
        /// </summary>
        protected void cmdModerateCancel_Click( object sender, System.EventArgs e )
        {
        }

        /// <summary>
        /// Passing None tells UpdateDocumentModerate to keep the stored status, so this saves edits
        /// only and sends no mail.
        /// </summary>
        protected void cmdModerateUpdate_Click( object sender, System.EventArgs e )
        {
            this.UpdateDocumentModerate( Security.DocumentModerateStatus.None );
            this.BindData();
        }

        /// <summary>
        /// Sets the status to Revise, then mails about it; when the update fails the handler
        /// returns before the mail and the rebind, leaving the error message on the page.
        /// </summary>
        protected void cmdModerateRevise_Click( object sender, System.EventArgs e )
        {
            if ( this.UpdateDocumentModerate( Security.DocumentModerateStatus.Revise ) == false ) { return; }

            // Mail is keyed by the selected moderate id and uses the revise body text; the final
            // boolean differs from the one the Submit handler passes.
            Security.SendModerateMail( DocumentModerateID
                                     , base.PortalId
                                     , Localization.GetString( "moderateSubject.Text", base.LocalResourceFile )
                                     , Localization.GetString( "moderateReviseBody.Text", base.LocalResourceFile )
                                     , false
                                     );

            this.BindData();
        }

        /// <summary>
        /// Used by the uploader to resubmit a document sent back for revision: saves edits with
        /// status Submitted, then mails with the submit body and a true final argument.
        /// </summary>
        protected void cmdModerateSubmit_Click( object sender, System.EventArgs e )
        {
            if ( this.UpdateDocumentModerate( Security.DocumentModerateStatus.Submitted ) == false ) { return; }

            Security.SendModerateMail( DocumentModerateID
                                     , base.PortalId
                                     , Localization.GetString( "moderateSubject.Text", base.LocalResourceFile )
                                     , Localization.GetString( "moderateSubmitBody.Text", base.LocalResourceFile )
                                     , true
                                     );

            this.BindData();
        }

        /// <summary>
        /// Sets the status to Rejected and mails the reject body; on failure it stops before the
        /// mail and the rebind.
        /// </summary>
        protected void cmdModerateReject_Click( object sender, System.EventArgs e )
        {
            if ( this.UpdateDocumentModerate( Security.DocumentModerateStatus.Rejected ) == false ) { return; }

            Security.SendModerateMail( DocumentModerateID
                                     , base.PortalId
                                     , Localization.GetString( "moderateSubject.Text", base.LocalResourceFile )
                                     , Localization.GetString( "moderateRejectBody.Text", base.LocalResourceFile )
                                     , false
                                     );

            this.BindData();
        }

        /// <summary>
        /// Accepts the selected moderate document. It saves the panel edits keeping the status,
        /// inserts a repository document, moves the file from the moderate folder into the target
        /// folder, archives the previous version, sends the track and acceptance mails, removes a
        /// replaced older document and finally deletes the moderate record. A failure before or
        /// during the insert aborts with nothing changed; a failure in the file step deletes the
        /// newly inserted document again.
        /// </summary>
        protected void cmdModerateAccept_Click( object sender, System.EventArgs e )
        {
            if ( this.UpdateDocumentModerate( Security.DocumentModerateStatus.None ) == false ) { return; }

            // Get some Information
            DocumentLibraryController objDocumentLibraryController = new DocumentLibraryController();
            // Read after UpdateDocumentModerate, so the name, folder and description just saved
            // from the panel are what gets copied.
            DocumentLibraryInfoDocument objDocumentLibraryInfoDocumentModerate = objDocumentLibraryController.SelectDocumentModerate( DocumentModerateID );
            // The target folder supplies the physical path used in the file step below.
            DocumentLibraryInfoFolder objDocumentLibraryInfoFolderModerate = objDocumentLibraryController.SelectFolder( objDocumentLibraryInfoDocumentModerate.FolderId, base.UserId );

            // Transfer the Document from Moderate into the True Repository
            int intDocumentId;
            try
            {
                // Retrieve the categories
                ArrayList alDocumentLibraryInfoCategory = objDocumentLibraryController.SelectCategoryByDocumentModerateId( DocumentModerateID );

                // Transform this Into a list of CategoryIDs, separated with a comma
                string sCategoryIds = string.Empty;
                // Builds a comma list of category ids: categories 3 and 7 give "3,7," which the
                // trim turns into "3,7"; no categories give an empty string.
                foreach ( DocumentLibraryInfoCategory objDocumentLibraryInfoCategory in alDocumentLibraryInfoCategory )
                {
                    string sCategoryId = objDocumentLibraryInfoCategory.CategoryId.ToString();
                    sCategoryIds = sCategoryIds + sCategoryId + ",";
                }
                // Trim removes only the trailing comma left by the loop.
                sCategoryIds = sCategoryIds.Trim( ',' );

                // Create an entry into the Repository
                intDocumentId = objDocumentLibraryController.InsertDocument(
                                                                              objDocumentLibraryInfoFolderModerate.FolderId
                                                                            , objDocumentLibraryInfoDocumentModerate.DocumentName
                                                                            , objDocumentLibraryInfoDocumentModerate.DocumentNameInternal
                                                                            , objDocumentLibraryInfoDocumentModerate.DocumentDescription
                                                                            , objDocumentLibraryInfoDocumentModerate.DocumentSize
                                                                            , sCategoryIds
                                                                            , objDocumentLibraryInfoDocumentModerate.DORVATORUserId_Uploaded
                                                                            , objDocumentLibraryInfoDocumentModerate.DORVATORUserName_Uploaded
                                                                            , objDocumentLibraryInfoDocumentModerate.DORVATORUserFullName_Uploaded
                                                                            , objDocumentLibraryInfoDocumentModerate.DocumentDate_Expiration
                                                                            );
            }
            catch ( Exception exc )
            {
                Skin.AddModuleMessage( this, exc.Message, ModuleMessage.ModuleMessageType.RedError );
                Exceptions.LogException( exc );
                return;
            }

            // Physically Move the File into the Moderate Folder then Archive It
            string sDocumentPathOld;
            try
            {
                // Prepare the Document Path Information
                string sDocumentFolder = objDocumentLibraryInfoFolderModerate.FolderPath;
                // The target path is the folder path plus a backslash plus the internal file name,
                // while the moderate folder path is joined with no separator, so
                // ModerateFolderPath is expected to end with one.
                sDocumentPathOld = sDocumentFolder + "\\" + objDocumentLibraryInfoDocumentModerate.DocumentNameInternal;
                string sModerateFolder = Security.ModerateFolderPath;
                // Starting point of the move: the uploaded file as it sits in the moderate folder.
                string sDocumentPathNew = sModerateFolder + objDocumentLibraryInfoDocumentModerate.DocumentNameInternal;

                // Make sure the File to Accept Is in the Right Place
                if ( objDocumentLibraryInfoDocumentModerate.DocumentId != Null.NullInteger )
                {
                    // For a moderate record that replaces an existing document, a file missing
                    // from the moderate folder is treated as already sitting in the target folder:
                    // both paths become equal, so the copy and delete below are skipped.
                    if ( File.Exists( sDocumentPathNew ) == false )
                    {
                        sModerateFolder = objDocumentLibraryInfoFolderModerate.FolderPath;
                        sDocumentPathNew = sDocumentPathOld;
                    }
                }
                else
                {
                    // For a brand-new document the file must be in the moderate folder; otherwise
                    // the exception jumps to the rollback that deletes the inserted document.
                    if ( File.Exists( sDocumentPathNew ) == false )
                    {
                        string sMessage = Localization.GetString( "warningMissingFolder.Text", base.LocalResourceFile );
                        throw new Exception( sMessage );
                    }
                }

                // Existence Control of the Folder
                if ( Directory.Exists( sDocumentFolder ) == false )
                {
                    // Both folder checks throw into the outer catch, which deletes the document
                    // inserted above, so no repository row is left without a file.
                    throw new Exception( Localization.GetString( "warningMissingFolder.Text", base.LocalResourceFile ) );
                }

                // Existence Control of the Moderate Folder
                if ( Directory.Exists( sModerateFolder ) == false )
                {
                    throw new Exception( Localization.GetString( "warningMissingFolder.Text", base.LocalResourceFile ) );
                }

                // Archive the File
                try
                {
                    // Archives whatever sits at the target path before it is overwritten; a
                    // failure here is only logged and acceptance continues.
                    Security.SaveVersion( objDocumentLibraryInfoDocumentModerate.FolderId, objDocumentLibraryInfoDocumentModerate.DocumentName, sDocumentPathOld, base.ModuleId );
                }
                catch ( Exception exc )
                {
                    DorvatorLog.Error(exc);
                }

                //Send an email Track to acknowledge a download
                try
                {
                    // The track mail refers to the new repository id; failures are logged and do
                    // not stop acceptance.
                    Security.SendTrackMail( intDocumentId, Localization.GetString( "trackSubject.Text", base.LocalResourceFile ), Localization.GetString( "trackBody.Text", base.LocalResourceFile ) );
                }
                catch ( Exception exc )
                {
                    DorvatorLog.Error(exc);
                }

                // Move the File
                if ( sDocumentPathNew != sDocumentPathOld )
                {
                    // Copy with overwrite replaces a file of the same internal name in the target
                    // folder; equal paths mean the file is already in place.
                    File.Copy( sDocumentPathNew, sDocumentPathOld, true );
                }
                // The moderate copy is removed separately so a failed delete is only logged and
                // leaves the accepted file in place.
                if ( sDocumentPathNew != sDocumentPathOld )
                {
                    try
                    {
                        File.Delete( sDocumentPathNew );
                    }
                    catch (Exception exc)
                    {
                        DorvatorLog.Error(exc);
                    }

                }
            }
            catch ( Exception exc )
            {
                // Rollback of the insert above; the moderate record stays in place with the edits
                // saved by UpdateDocumentModerate, and the acceptance mail sent next is not
                // reached because of the return.
                objDocumentLibraryController.DeleteDocument( intDocumentId );
                Skin.AddModuleMessage( this, exc.Message, ModuleMessage.ModuleMessageType.RedError );
                Exceptions.LogException( exc );
                return;
            }

            // Send the acceptance mail
            Security.SendModerateMail( DocumentModerateID
                                     , base.PortalId
                                     , Localization.GetString( "moderateSubject.Text", base.LocalResourceFile )
                                     , Localization.GetString( "moderateAcceptBody.Text", base.LocalResourceFile )
                                     , false
                                     );

            // Destroy Physical File if 
            //  the action was an update
            //  that replaced this document
            try
            {
                // Runs only when the moderate record points at an existing repository document.
                // That older document's file and row are removed when its path differs from the
                // path just written, compared case-insensitively after trimming; for example
                // "Docs\a.pdf" against "Docs\A.PDF" counts as the same path and nothing is
                // removed.
                if ( DotNetNuke.Common.Utilities.Null.IsNull( objDocumentLibraryInfoDocumentModerate.DocumentId ) == false )
                {
                    DocumentLibraryInfoDocument objDocumentLibraryInfoDocument = objDocumentLibraryController.SelectDocument( objDocumentLibraryInfoDocumentModerate.DocumentId, base.UserId );
                    DocumentLibraryInfoFolder objDocumentLibraryInfoFolder = objDocumentLibraryController.SelectFolder( objDocumentLibraryInfoDocument.FolderId, base.UserId );

                    string sDocumentFolder = objDocumentLibraryInfoFolder.FolderPath;
                    string sDocumentFilePath = sDocumentFolder + "\\" + objDocumentLibraryInfoDocument.DocumentNameInternal;

                    // The folder must also exist, so a vanished folder skips the cleanup instead
                    // of making File.Delete throw.
                    if ( sDocumentFilePath.Trim().ToLower() != sDocumentPathOld.Trim().ToLower() && Directory.Exists( sDocumentFolder ) )
                    {
                        // The file is deleted before the row, so a failed file delete leaves the
                        // row and goes to the logging catch below.
                        File.Delete( sDocumentFilePath );

                        objDocumentLibraryController.DeleteDocument( objDocumentLibraryInfoDocument.DocumentId );
                    }
                }
            }
            catch ( Exception exc )
            {
                // Failures in this cleanup are only logged, since the new document is already
                // accepted and the mail sent.
                Exceptions.LogException( exc );
            }

            try
            {
                // Delete the moderate
                objDocumentLibraryController.DeleteDocumentModerate( DocumentModerateID );
            }
            catch ( Exception exc )
            {
                Skin.AddModuleMessage( this, exc.Message, ModuleMessage.ModuleMessageType.RedError );
                // Unlike the earlier steps, a failure to delete the moderate record is shown and
                // then rethrown to the caller.
                throw;
            }

            // Rebinding drops the accepted entry from the grid, since its moderate record is gone.
            this.BindData();
        }

        /// <summary>
        /// Writes the edit panel (folder, name, description, checked categories) into the selected
        /// moderate record, records the current Security user as the modifier and, when the name
        /// changed, renames the file in the moderate folder. Returns false after showing and
        /// logging the error when either step fails; a failed rename first writes the previous
        /// database values back. When no record is selected it returns true without doing anything,
        /// so callers carry on as if the update succeeded.
        /// </summary>
        private bool UpdateDocumentModerate( Security.DocumentModerateStatus oDocumentModerateStatus )
        {
            // Make sure we don't update a record that doesn't exist!
            if ( DotNetNuke.Common.Utilities.Null.IsNull( DocumentModerateID ) == true ) { return true; }

            // One controller instance serves the snapshot reads, the update and any rollback
            // write.
            DocumentLibraryController objDocumentLibraryController = new DocumentLibraryController();

            // Build the list of categories
            string sCategoryIds = string.Empty;
            // Only checked entries of the category list are kept, in list order.
            foreach ( ListItem objListItem in this.clbDocumentCategories.Items )
            {
                if ( objListItem.Selected == true )
                {
                    sCategoryIds = sCategoryIds + objListItem.Value.ToString() + ",";
                }
            }
            // Removes the trailing comma; no checked category leaves an empty string.
            sCategoryIds = sCategoryIds.Trim( ',' );

            // Get the Folder info
            ArrayList alDocumentLibraryInfoCategory = objDocumentLibraryController.SelectCategoryByDocumentModerateId( DocumentModerateID );
            // Snapshot of the record before the update, used for the fields the panel does not
            // edit (status, expiration) and for the rollback.
            DocumentLibraryInfoDocument objDocumentLibraryInfoDocument = objDocumentLibraryController.SelectDocumentModerate( DocumentModerateID );

            //// Update in Database
            try
            {
                // The folder comes from int.Parse of the drop-down value, so an empty selection
                // throws inside this try and returns false. A status argument of 0 keeps the
                // status stored in the snapshot; any other value replaces it, as Revise, Submitted
                // and Rejected do.
                objDocumentLibraryController.UpdateDocumentModerate
                    ( DocumentModerateID
                    , int.Parse( cboDocumentFolder.SelectedValue )
                    , txtDocumentName.Text.Trim()
                    , Security.GetFileNameInternal( txtDocumentName.Text.Trim() )
                    , txtDocumentDescription.Text
                    , sCategoryIds
                    , Security.UserId
                    , Security.UserName
                    , Security.UserFullName
                    , ( oDocumentModerateStatus == 0 ) ? objDocumentLibraryInfoDocument.DocumentModerateStatus : oDocumentModerateStatus
                    , objDocumentLibraryInfoDocument.DocumentDate_Expiration
                    );
            }
            catch ( Exception exc )
            {
                Skin.AddModuleMessage( this, exc.Message, ModuleMessage.ModuleMessageType.RedError );
                Exceptions.LogException( exc );
                return false;
            }

            // Update the physical file
            try
            {
                // Renames only when the name differs ignoring case and surrounding spaces; for
                // example "Report.pdf" changed to "report.PDF " leaves the file untouched.
                if ( objDocumentLibraryInfoDocument.DocumentName.ToLower().Trim() != txtDocumentName.Text.ToLower().Trim() )
                {
                    string sCatFileNameOld = Security.ModerateFolderPath + objDocumentLibraryInfoDocument.DocumentNameInternal;
                    string sCatFileNameNew = Security.ModerateFolderPath + Security.GetFileNameInternal( txtDocumentName.Text.Trim() );
                    // File.Move throws when the source is missing or the target exists, which
                    // leads to the rollback below.
                    File.Move( sCatFileNameOld, sCatFileNameNew );
                }
            }
            catch ( Exception exc )
            {
                // Restore the database
                string sCategoryIds2 = string.Empty;
                // Rebuilds the category list read before the update so the restore writes back the
                // original assignments.
                foreach ( DocumentLibraryInfoCategory objDocumentLibraryInfoCategory in alDocumentLibraryInfoCategory )
                {
                    string sCategoryId = objDocumentLibraryInfoCategory.CategoryId.ToString();
                    sCategoryIds2 = sCategoryIds2 + sCategoryId + ",";
                }
                sCategoryIds2 = sCategoryIds2.Trim( ',' );
                // Writes every snapshot value back, including the previous modifier and status, so
                // the record matches its state before this call.
                objDocumentLibraryController.UpdateDocumentModerate
                    ( DocumentModerateID
                    , objDocumentLibraryInfoDocument.FolderId
                    , objDocumentLibraryInfoDocument.DocumentName
                    , objDocumentLibraryInfoDocument.DocumentNameInternal
                    , objDocumentLibraryInfoDocument.DocumentDescription
                    , sCategoryIds2
                    , objDocumentLibraryInfoDocument.DORVATORUserId_Modified
                    , objDocumentLibraryInfoDocument.DORVATORUserName_Modified
                    , objDocumentLibraryInfoDocument.DORVATORUserFullName_Modified
                    , objDocumentLibraryInfoDocument.DocumentModerateStatus
                    , objDocumentLibraryInfoDocument.DocumentDate_Expiration
                    );

                // The rename error is shown only after the database restore has run.
                Skin.AddModuleMessage( this, exc.Message, ModuleMessage.ModuleMessageType.RedError );
                Exceptions.LogException( exc );
                return false;
            }

            // If everything is OK
            return true;
        }
        #endregion
        #endregion
        #region Methods
        /// <summary>
        /// Runs only on the initial request and sets what ViewState keeps afterwards: localized
        /// captions, grid headers, pager images, the status filter list, the user picker link, the
        /// back link and the confirm prompts for the moderation buttons.
        /// </summary>
        private void SetupUIFirstLoad()
        {
            // Initialization
            this.lblDocument.Visible = false;
            // The no-documents label starts hidden; BindData shows it when the query returns
            // nothing.
            this.lblDocument.Text = DotNetNuke.Services.Localization.Localization.GetString( "lblDocument.Text", base.LocalResourceFile );

            if ( this.LocalizeDataGrid == true )
            {
                // DataGrid
                this.dgDocument.Columns[ 0 ].FooterText = "."; //do not remove FooterText. it's needed for ItemDataBound event
                DataGrid localizeDataGrid = this.dgDocument;
                // Localizes the grid column headers in place through the ref argument, using the
                // same resource file as the page.
                Localization.LocalizeDataGrid( ref localizeDataGrid, this.LocalResourceFile );
                // Clearing the flag in ViewState keeps this from running again on later requests.
                this.LocalizeDataGrid = false;
            }

            this.lblPageSize.Text = DotNetNuke.Services.Localization.Localization.GetString( "lblPageSize.Text", base.LocalResourceFile );
            this.lblTotalRecords.Text = DotNetNuke.Services.Localization.Localization.GetString( "lblTotalRecords.Text", base.LocalResourceFile );

            // Images
            string sFirstImageUrlOff = DotNetNuke.Services.Localization.Localization.GetString( "imgFirst.ImageUrlOff", base.LocalResourceFile );
            string sFirstToolTip = DotNetNuke.Services.Localization.Localization.GetString( "imgFirst.Text", base.LocalResourceFile );
            // Pager images start in their off state; SetupNavigationPager sets the real image
            // after each bind.
            this.imgFirst.ImageUrl = sFirstImageUrlOff;
            this.imgFirst.ToolTip = sFirstToolTip;
            // The First buttons start with a client handler calling processRequest, but
            // SetupNavigationPager later removes it or replaces it with "return false;" after
            // every bind.
            this.imgFirst.Attributes.Add( "onclick", "processRequest('');" );
            this.imgFirstTop.ImageUrl = sFirstImageUrlOff;
            this.imgFirstTop.ToolTip = sFirstToolTip;
            this.imgFirstTop.Attributes.Add( "onclick", "processRequest('');" );

            string sLastImageUrlOff = DotNetNuke.Services.Localization.Localization.GetString( "imgLast.ImageUrlOff", base.LocalResourceFile );
            string sLastToolTip = DotNetNuke.Services.Localization.Localization.GetString( "imgLast.Text", base.LocalResourceFile );
            this.imgLast.ImageUrl = sLastImageUrlOff;
            this.imgLast.ToolTip = sLastToolTip;
            this.imgLastTop.ImageUrl = sLastImageUrlOff;
            this.imgLastTop.ToolTip = sLastToolTip;

            string sNextImageUrlOff = DotNetNuke.Services.Localization.Localization.GetString( "imgNext.ImageUrlOff", base.LocalResourceFile );
            string sNextToolTip = DotNetNuke.Services.Localization.Localization.GetString( "imgNext.Text", base.LocalResourceFile );
            this.imgNext.ImageUrl = sNextImageUrlOff;
            this.imgNext.ToolTip = sNextToolTip;
            this.imgNextTop.ImageUrl = sNextImageUrlOff;
            this.imgNextTop.ToolTip = sNextToolTip;

            string sPrevImageUrlOff = DotNetNuke.Services.Localization.Localization.GetString( "imgPrevious.ImageUrlOff", base.LocalResourceFile );
            string sPrevToolTip = DotNetNuke.Services.Localization.Localization.GetString( "imgPrevious.Text", base.LocalResourceFile );
            this.imgPrevious.ImageUrl = sPrevImageUrlOff;
            this.imgPrevious.ToolTip = sPrevToolTip;
            this.imgPreviousTop.ImageUrl = sPrevImageUrlOff;
            this.imgPreviousTop.ToolTip = sPrevToolTip;

            // Moderator Panel
            this.cboStatus.Items.Add( new ListItem( DotNetNuke.Services.Localization.Localization.GetString( "cboStatusSubmitted.Text", base.LocalResourceFile ), Convert.ToInt32( Security.DocumentModerateStatus.Submitted ).ToString() ) );
            this.cboStatus.Items.Add( new ListItem( DotNetNuke.Services.Localization.Localization.GetString( "cboStatusRevise.Text", base.LocalResourceFile ), Convert.ToInt32( Security.DocumentModerateStatus.Revise ).ToString() ) );
            this.cboStatus.Items.Add( new ListItem( DotNetNuke.Services.Localization.Localization.GetString( "cboStatusRejected.Text", base.LocalResourceFile ), Convert.ToInt32( Security.DocumentModerateStatus.Rejected ).ToString() ) );
            // Inserted at the top so it is the default selection; its value Int32.MinValue is
            // passed unchanged to the count and paging queries when chosen.
            this.cboStatus.Items.Insert( 0, new ListItem( DotNetNuke.Services.Localization.Localization.GetString( "cboStatus.Text", base.LocalResourceFile ), Int32.MinValue.ToString() ) );

            // User
            this.imgUser.Src = Localization.GetString( "imgUser.ImageUrl", base.LocalResourceFile );
            // Alternate text comes from the resource file, like the image source above it.
            this.imgUser.Alt = Localization.GetString( "imgUser.AlternateText", base.LocalResourceFile );
            string sCulture = System.Threading.Thread.CurrentThread.CurrentCulture.ToString();
            // Opens the user picker in a popup through the client function popUp3 with an absolute
            // URL from GetFullUrl. The query carries tab, portal, resource file, culture and
            // control path, plus the client id of txtUser so the picked name can be written into
            // that box.
            this.cmdUser.Attributes.Add( "href", "javascript:popUp3('" + // Javascript function
                GetFullUrl( ResolveUrl( "/DesktopModules/DrameTra/DocumentLibrary/Components/UserPicker/UserPickerPage.aspx?tabid=" ) ) + TabId + // the UserPicker url
                "&pid=" + PortalId +
                "&lrf=" + base.LocalResourceFile + // Pass the LocalResourceFile for multi language purpose
                "&l=" + sCulture + // Pass the current culture
                "&mcs=" + base.ControlPath + // Pass the path of the module for multi instance purpose
                "&rccid=" + this.txtUser.ClientID + "', 'Statistics');" ); //Pass the client ID of the text box as a JavaScript function parameter

            // Navigation
            Hashtable htTabModuleSetting = Security.GetReturnUrlParameters( this.Page.Request.Url );
            // Defaults to the plain tab URL; when the request URL carries return parameters, a URL
            // built from them replaces it.
            string sReturnUrl = Globals.NavigateURL( base.TabId );
            if ( htTabModuleSetting != null )
            {
                sReturnUrl = Security.GetNavigateUrl( base.TabId, "", htTabModuleSetting );
            }
            // Same return URL as the back entry in ModuleActions.
            this.cmdBack.NavigateUrl = sReturnUrl;

            // Prompts
            string sJSscripts =
                  "	if ( confirm('" + Localization.GetString( "reviseDocConfirm", base.LocalResourceFile ) + "') ){";
            // Builds an onclick body whose confirm returns true or false, and a false return
            // cancels the postback; the localized prompt is placed inside single quotes in the
            // script.
            sJSscripts = sJSscripts +
                        "				return true;";
            sJSscripts = sJSscripts +
                        "		} else{";
            sJSscripts = sJSscripts +
                        "			return false";
            sJSscripts = sJSscripts +
                        "		}";
            // Removing first clears any earlier onclick before the confirm script is attached.
            this.cmdModerateRevise.Attributes.Remove( "onclick" );
            // The Reject and Accept buttons get the same pattern below with their own prompt text.
            this.cmdModerateRevise.Attributes.Add( "onclick", sJSscripts );

            sJSscripts =
                      "	if ( confirm('" + Localization.GetString( "rejectDocConfirm", base.LocalResourceFile ) + "') ){";
            sJSscripts = sJSscripts +
                        "				return true;";
            sJSscripts = sJSscripts +
                        "		} else{";
            sJSscripts = sJSscripts +
                        "			return false";
            sJSscripts = sJSscripts +
                        "		}";
            this.cmdModerateReject.Attributes.Remove( "onclick" );
            this.cmdModerateReject.Attributes.Add( "onclick", sJSscripts );

            sJSscripts =
                  "	if ( confirm('" + Localization.GetString( "acceptDocConfirm", base.LocalResourceFile ) + "') ){";
            sJSscripts = sJSscripts +
                        "				return true;";
            sJSscripts = sJSscripts +
                        "		} else{";
            sJSscripts = sJSscripts +
                        "			return false";
            sJSscripts = sJSscripts +
                        "		}";
            this.cmdModerateAccept.Attributes.Remove( "onclick" );
            this.cmdModerateAccept.Attributes.Add( "onclick", sJSscripts );

            // Captions and help texts for the edit panel, each from its own resource key.
            this.DocumentName.Text = DotNetNuke.Services.Localization.Localization.GetString( "lblDocumentName.Text", base.LocalResourceFile );
            this.DocumentNameHelp.Text = DotNetNuke.Services.Localization.Localization.GetString( "hlpDocumentName.Help", base.LocalResourceFile );
            this.DocumentDescription.Text = DotNetNuke.Services.Localization.Localization.GetString( "lblDocumentDescription.Text", base.LocalResourceFile );
            this.DocumentDescriptionHelp.Text = DotNetNuke.Services.Localization.Localization.GetString( "hlpDocumentDescription.Help", base.LocalResourceFile );
            this.DocumentFolder.Text = DotNetNuke.Services.Localization.Localization.GetString( "lblDocumentFolder.Text", base.LocalResourceFile );
            this.DocumentFolderHelp.Text = DotNetNuke.Services.Localization.Localization.GetString( "hlpDocumentFolder.Help", base.LocalResourceFile );
            this.DocumentCategories.Text = DotNetNuke.Services.Localization.Localization.GetString( "lblDocumentCategories.Text", base.LocalResourceFile );
            this.DocumentCategoriesHelp.Text = DotNetNuke.Services.Localization.Localization.GetString( "hlpDocumentCategories.Help", base.LocalResourceFile );
            this.DocumentUploaded.Text = DotNetNuke.Services.Localization.Localization.GetString( "lblDocumentUploaded.Text", base.LocalResourceFile );
            this.DocumentUploadedHelp.Text = DotNetNuke.Services.Localization.Localization.GetString( "hlpDocumentUploaded.Help", base.LocalResourceFile );
            this.DocumentModified.Text = DotNetNuke.Services.Localization.Localization.GetString( "lblDocumentModified.Text", base.LocalResourceFile );
            this.DocumentModifiedHelp.Text = DotNetNuke.Services.Localization.Localization.GetString( "hlpDocumentModified.Help", base.LocalResourceFile );

            // Keeps the category list editable in the detail panel.
            this.clbDocumentCategories.Enabled = true;
        }
        /// <summary>
        /// On the server side, on the page we only know relative path of files. To call JavaScript popUp and get file loaded (like pdf), we need an absolute path. String provide this absolute path
        /// </summary>
        /// <param name="sRelativeUrl"></param>
        /// <returns>A string with the full path: scheme + host + port + application path + relative path</returns>
        public string GetFullUrl( string sRelativeUrl )
        {
            HttpRequest objRequest = HttpContext.Current.Request;
            Uri url = objRequest.Url;

            // Only a non-default port is written, with its leading colon.
            string port = url.IsDefaultPort ? string.Empty : String.Format( ":{0}", objRequest.Url.Port );
            // Scheme, host, optional port and application path are formatted first and the given
            // path is appended after them.
            return String.Format( "{0}://{1}{2}{3}" + sRelativeUrl, url.Scheme, url.Host, port, objRequest.ApplicationPath );
        }

        /// <summary>
        /// SetupUI configures the user interface of the module
        /// </summary>
        private void SetupUI()
        {
            // JavaScript
            StringBuilder sbJavaScript = new StringBuilder();

            // Script references are resolved against the control's own folder and collected for
            // Page_PreRender to register.
            sbJavaScript.Append( "<script language=\"javascript\" src=\"" + ResolveUrl( "js/utils.js" ) + "\" type=\"text/javascript\"></script>" );
            sbJavaScript.Append( "<script language=\"javascript\" src=\"" + ResolveUrl( "js/help.js" ) + "\" type=\"text/javascript\"></script>" );

            // Replaced on every request, so PreRender always registers the list built for this
            // request.
            this.JavaScript = sbJavaScript;

            // Panels
            this.tbDetails.Visible = false;

        }
        private void SetupSecurity()
        {
            // ***** Security
            // Security context
            Security.PortalRootFolder = base.PortalSettings.HomeDirectoryMapPath.TrimEnd( '\\' );
            Security.UserAdministratorRoleName = base.PortalSettings.AdministratorRoleName;
            Security.UserIsAuthenticated = this.Page.Request.IsAuthenticated;
            Security.UserIsSuperUser = base.UserInfo.IsSuperUser;
            // Splits UserRoles on '|': an admin gives the single entry "#ADMINROLE#" and an
            // anonymous user gives one empty entry.
            Security.UserRoles = this.UserRoles.Split( '|' );
            Security.UserId = base.UserId;
            Security.UserName = base.UserInfo.Username;
            // The full name from the user profile becomes the modifier name that
            // UpdateDocumentModerate stores.
            Security.UserFullName = base.UserInfo.Profile.FullName;
            // System context
            Security.SecureFiles = this.SecureFiles;
            // Mail sent to track downloads
            Hashtable htMailInfo = new Hashtable();
            // Sender address and SMTP settings from portal and host, collected in a Hashtable
            // under fixed keys and handed to Security for the mail it sends.
            htMailInfo[ "MailFrom" ] = base.PortalSettings.Email;
            htMailInfo[ "SMTPServer" ] = DotNetNuke.Entities.Host.Host.SMTPServer;
            htMailInfo[ "SMTPAuthentication" ] = DotNetNuke.Entities.Host.Host.SMTPAuthentication;
            htMailInfo[ "SMTPUsername" ] = DotNetNuke.Entities.Host.Host.SMTPUsername;
            htMailInfo[ "SMTPPassword" ] = DotNetNuke.Entities.Host.Host.SMTPPassword;
            htMailInfo[ "PortalAlias" ] = base.PortalSettings.PortalAlias.HTTPAlias;
            // Replaced on every request, so the current host settings are always the ones used.
            Security.MailInfo = htMailInfo;
            // *****
        }
        /// <summary>
        /// Decorates grid rows while binding: the header gets the sort arrow, and data rows get
        /// localized images and tooltips for the Review, Destroy and Download controls, a confirm
        /// prompt on Destroy and an absolute download link.
        /// </summary>
        protected void dgDocument_ItemDataBound( Object sender, DataGridItemEventArgs e )
        {
            // Sort
            if ( e.Item.ItemType == ListItemType.Header )
            {
                // The header row is handled before the early return below, which skips every row
                // that is not a data row.
                this.SetupDatagridSort( e );
            }

            // Footer, pager and separator rows carry none of the row controls.
            if ( e.Item.ItemType != ListItemType.Item && e.Item.ItemType != ListItemType.AlternatingItem && e.Item.ItemType != ListItemType.SelectedItem )
            {
                return;
            }

            // Review
            if ( e.Item.FindControl( "cmdReview" ) != null )
            {
                // Each row control is looked up by ID and touched only when the column template
                // contains it.
                ImageButton cmdReview = (ImageButton)e.Item.FindControl( "cmdReview" );
                cmdReview.ImageUrl = Localization.GetString( "cmdReview.ImageUrl", base.LocalResourceFile );
                cmdReview.ToolTip = Localization.GetString( "cmdReview.AlternateText", base.LocalResourceFile );
            }
            // Destroy
            if ( e.Item.FindControl( "cmdDestroy" ) != null )
            {
                // Destroy gets a localized image and tooltip plus the confirm prompt set below.
                ImageButton cmdDestroy = (ImageButton)e.Item.FindControl( "cmdDestroy" );
                cmdDestroy.ImageUrl = DotNetNuke.Services.Localization.Localization.GetString( "cmdDestroy.ImageUrl", base.LocalResourceFile );
                cmdDestroy.ToolTip = DotNetNuke.Services.Localization.Localization.GetString( "cmdDestroy.AlternateText", base.LocalResourceFile );

                String prompt = DotNetNuke.Services.Localization.Localization.GetString( "cmdDestroy.Text", base.LocalResourceFile );
                // A cancelled confirm returns false and stops the Destroy postback.
                cmdDestroy.Attributes.Add( "onclick", "if (!confirm('" + prompt + "'))return false;" );
            }
            // Download
            if ( e.Item.FindControl( "lnkDownload" ) != null )
            {
                // The download link is built per row from the row's data key.
                HyperLink objHyperLink = (HyperLink)e.Item.FindControl( "lnkDownload" );
                objHyperLink.ImageUrl = DotNetNuke.Services.Localization.Localization.GetString( "imgDownloadDocument.ImageUrl", base.LocalResourceFile );
                objHyperLink.ToolTip = DotNetNuke.Services.Localization.Localization.GetString( "imgDownloadDocument.Text", base.LocalResourceFile );
                string sCulture = System.Threading.Thread.CurrentThread.CurrentCulture.ToString();
                // The document id is the row's DataKeys value, which is DocumentModerateID because
                // BindData sets DataKeyField before binding. The resource file path has "Moderate"
                // removed, the home directory path is sent as Base64 of its UTF-8 bytes, and im=1
                // marks a request coming from this page.
                objHyperLink.Attributes.Add( "href", GetFullUrl( ResolveUrl( "/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?tabid=" ) ) + this.TabId + // the FileDownloader url + 
                 "&did=" + dgDocument.DataKeys[ e.Item.ItemIndex ] + // the document id
                 "&pid=" + PortalId + // the portal id
                 "&lrf=" + base.LocalResourceFile.Replace( "Moderate", "" ) + // Pass the LocalResourceFile for multi language purpose
                 "&cl=" + sCulture + // Pass the current culture
                 "&mcs=" + Server.UrlEncode( base.ControlPath ) + // Pass the path of the module for multi instance purpose
                 "&uid=" + base.UserId + // Used for Track purpose
                 "&ufn=" + Server.UrlEncode( base.UserInfo.Profile.FullName ) + // Used for Track purpose
                 "&ur=" + Server.UrlEncode( UserRoles ) + // Used to verify the user has the right to access the document 
                 "&uarn=" + base.PortalSettings.AdministratorRoleName + // the administrator role name
                 "&tmid=" + this.TabModuleId + // Used for secure files purpose
                 "&hfp=" + Convert.ToBase64String( Encoding.UTF8.GetBytes( base.PortalSettings.HomeDirectoryMapPath.TrimEnd( '\\' ) ) ) + // the home directory path
                 "&im=1" // From the moderate page
                 + "" );
            }
        }
        #region Events for formatting results based on document status
        /// <summary>
        /// Maps a moderate status to a color name: Submitted is yellow, Revise orange, Rejected
        /// red, anything else an empty string.
        /// </summary>
        public string setupDocumentModerateStatusColor( object oDocumentModerateStatus )
        {
            // The unboxing cast needs a boxed DocumentModerateStatus or its underlying integer
            // type; any other type throws InvalidCastException.
            Security.DocumentModerateStatus objDocumentModerateStatus = (Security.DocumentModerateStatus)oDocumentModerateStatus;

            switch ( objDocumentModerateStatus )
            {
                case Security.DocumentModerateStatus.Submitted:
                    return "yellow";
                case Security.DocumentModerateStatus.Revise:
                    return "orange";
                case Security.DocumentModerateStatus.Rejected:
                    return "red";
                default:
                    // Statuses without a color get an empty string.
                    return "";
            }
        }
        #endregion
        /// <summary>
        /// Handles the two row commands. Review loads the chosen moderate record into the detail
        /// panel and enables moderation buttons by status and by who uploaded it. Destroy deletes
        /// the moderate record and its file, re-inserting the record when the file cannot be
        /// deleted.
        /// </summary>
        protected void dgDocument_ItemCommand( object source, DataGridCommandEventArgs e )
        {
            // Review
            if ( e.CommandName == "Review" )
            {
                // Get the document selected
                int dmid = int.Parse( this.dgDocument.DataKeys[ e.Item.ItemIndex ].ToString() );
                // Stored in ViewState so the moderation buttons on the next postback act on this
                // record.
                this.DocumentModerateID = dmid;
                // Shows the detail table that SetupUI hid earlier in this request.
                this.tbDetails.Visible = true;

                DocumentLibraryController objDocumentLibraryController = new DocumentLibraryController();
                // The record supplies the audit fields, the editable values and the status used to
                // enable buttons below.
                DocumentLibraryInfoDocument objDocumentLibraryInfoDocument = objDocumentLibraryController.SelectDocumentModerate( dmid );

                // Empty formatted dates show a non-breaking space so the cell keeps its layout.
                this.lblDocDateUp.Text = string.IsNullOrEmpty( objDocumentLibraryInfoDocument.DocumentDate_UploadedFormatted ) ? "&nbsp;" : objDocumentLibraryInfoDocument.DocumentDate_UploadedFormatted;
                this.lblDocUsrFlNmUp.Text = objDocumentLibraryInfoDocument.DORVATORUserFullName_Uploaded;
                this.lblDocUsrNmUp.Text = objDocumentLibraryInfoDocument.DORVATORUserName_Uploaded;

                this.lblDocDateMod.Text = string.IsNullOrEmpty( objDocumentLibraryInfoDocument.DocumentDate_ModifiedFormatted ) ? "&nbsp;" : objDocumentLibraryInfoDocument.DocumentDate_ModifiedFormatted;
                this.lblDocUsrFlNmMod.Text = objDocumentLibraryInfoDocument.DORVATORUserFullName_Modified;
                this.lblDocUsrNmMod.Text = objDocumentLibraryInfoDocument.DORVATORUserName_Modified;

                this.txtDocumentName.Text = objDocumentLibraryInfoDocument.DocumentName;
                this.txtDocumentDescription.Text = objDocumentLibraryInfoDocument.DocumentDescription;

                // All folders of the portal, listed in tree order with a level each.
                ArrayList alDocumentLibraryInfoFolder = objDocumentLibraryController.SelectFolderAll( true, base.PortalId );

                ArrayList alTG = new ArrayList();
                foreach ( Object item in alDocumentLibraryInfoFolder )
                {
                    String indentation = "";
                    DocumentLibraryInfoFolder folder = (DocumentLibraryInfoFolder)item;
                    // Indents by level: level 1 gets nothing, level 3 gets "... ... ". The name is
                    // changed on the returned objects themselves.
                    for ( int i = 1; i < folder.FolderLevel; i++ )
                    {
                        indentation += "... ";
                    }
                    // Only the display name changes; the folder id stays the value bound to the
                    // drop-down.
                    folder.FolderName = indentation + folder.FolderName;

                    // Add folder only if it is the one of the document or if the user has the right to add documents into the folder
                    if ( folder.FolderId != objDocumentLibraryInfoDocument.FolderId )
                    {
                        // Folders other than the document's own are listed only when Security
                        // returns rights for them and those rights have "adddoc" set to true.
                        Hashtable htUserFolderSecurity = Security.GetUserFolderSecurity( folder.FolderId );
                        if ( htUserFolderSecurity == null )
                        {
                            continue;
                        }

                        // Rights without document-add permission also skip the folder.
                        if ( ( bool )htUserFolderSecurity[ "adddoc" ] == false )
                        {
                            continue;
                        }

                        // Folders that pass the rights check are added in tree order.
                        alTG.Add( folder );
                    }
                    else
                    {
                        // The document's current folder is always listed, even without add rights,
                        // so its present location can stay selected.
                        alTG.Add( folder );
                    }
                }

                // The drop-down shows the filtered folders in tree order.
                cboDocumentFolder.DataSource = alTG;
                cboDocumentFolder.DataBind();
                try
                {
                    // Selects the document's folder only when it made it into the list.
                    if ( cboDocumentFolder.Items.FindByValue( objDocumentLibraryInfoDocument.FolderId.ToString() ) != null )
                    {
                        cboDocumentFolder.SelectedValue = objDocumentLibraryInfoDocument.FolderId.ToString();
                    }
                }
                catch ( Exception exc )
                {
                    DorvatorLog.Error( exc );
                }

                // binding categories
                ArrayList alDocumentLibraryInfoCategory = objDocumentLibraryController.SelectCategoryAll( true, base.PortalId );

                // Categories get the same level indentation as folders.
                foreach ( object item in alDocumentLibraryInfoCategory )
                {
                    String indentation = "";
                    DocumentLibraryInfoCategory category = (DocumentLibraryInfoCategory)item;
                    for ( int i = 1; i < category.CategoryLevel; i++ )
                    {
                        indentation += "... ";
                    }
                    category.CategoryName = indentation + category.CategoryName;
                }

                // All categories are bound, unfiltered by rights.
                clbDocumentCategories.DataSource = alDocumentLibraryInfoCategory;
                clbDocumentCategories.DataBind();

                // Checks the categories currently attached to the moderate record.
                ArrayList AlCatAttached = objDocumentLibraryController.SelectCategoryByDocumentModerateId( dmid );
                foreach ( object item in AlCatAttached )
                {
                    DocumentLibraryInfoCategory itemCat = (DocumentLibraryInfoCategory)item;
                    try
                    {
                        if ( clbDocumentCategories.Items.FindByValue( itemCat.CategoryId.ToString() ) != null )
                        {
                            // Ids missing from the list are skipped without error.
                            clbDocumentCategories.Items.FindByValue( itemCat.CategoryId.ToString() ).Selected = true;
                        }
                    }
                    catch ( Exception exc )
                    {
                        DorvatorLog.Error( exc );
                    }
                }

                // Every action except Cancel starts disabled; the status checks below enable only
                // what applies.
                this.cmdModerateUpdate.Enabled = false;
                this.cmdModerateCancel.Enabled = true;
                this.cmdModerateRevise.Enabled = false;
                this.cmdModerateSubmit.Enabled = false;
                this.cmdModerateReject.Enabled = false;
                this.cmdModerateAccept.Enabled = false;

                // For Revise only the uploader gets Update and Submit. Anyone else, admins
                // included, falls through to the Submitted check, which does not match, so only
                // Cancel stays enabled.
                if ( objDocumentLibraryInfoDocument.DocumentModerateStatus == Security.DocumentModerateStatus.Revise )
                {
                    // Matched against the uploader id stored on the record.
                    if ( objDocumentLibraryInfoDocument.DORVATORUserId_Uploaded == base.UserId )
                    {
                        this.cmdModerateUpdate.Enabled = true;
                        // Only the Author Is able to submit a document that has been requested Revised....
                        this.cmdModerateSubmit.Enabled = true;
                        // Returns so the Submitted branch below cannot run for a Revise record.
                        return;
                    }
                }

                // For Submitted, someone other than the uploader gets Update, Revise, Reject and
                // Accept. The uploader gets only Update, unless they are an admin or superuser, in
                // which case all four are enabled but the three moderation buttons are shown gray.
                // Any other status, such as Rejected, leaves only Cancel enabled.
                if ( objDocumentLibraryInfoDocument.DocumentModerateStatus == Security.DocumentModerateStatus.Submitted )
                {
                    this.cmdModerateUpdate.Enabled = true;
                    this.cmdModerateRevise.Enabled = false;
                    this.cmdModerateReject.Enabled = false;
                    this.cmdModerateAccept.Enabled = false;

                    bool bDisableReviseAcceptRejectForRegularUser = true;

                    // A different user from the uploader acts as moderator.
                    if ( objDocumentLibraryInfoDocument.DORVATORUserId_Uploaded != base.UserId )
                    {
                        this.cmdModerateUpdate.Enabled = true;
                        this.cmdModerateRevise.Enabled = true;
                        this.cmdModerateReject.Enabled = true;
                        this.cmdModerateAccept.Enabled = true;

                        bDisableReviseAcceptRejectForRegularUser = false;
                    }

                    // Same admin test as UserRoles: the portal administrator role or a superuser.
                    if ( DotNetNuke.Security.PortalSecurity.IsInRole( base.PortalSettings.AdministratorRoleName ) || base.UserInfo.IsSuperUser )
                    {
                        // This is the administrator!
                        if ( bDisableReviseAcceptRejectForRegularUser == true )
                        {
                            this.cmdModerateUpdate.Enabled = true;
                            this.cmdModerateRevise.Enabled = true;
                            this.cmdModerateReject.Enabled = true;
                            this.cmdModerateAccept.Enabled = true;

                            // The gray style only marks the admin's own upload; the buttons still
                            // work.
                            this.cmdModerateRevise.Attributes.Add( "style", "color:gray" );
                            this.cmdModerateReject.Attributes.Add( "style", "color:gray" );
                            this.cmdModerateAccept.Attributes.Add( "style", "color:gray" );
                        }
                    }
                    // Returns after the Submitted branch so Review does not fall through to the
                    // Destroy check.
                    return;
                }
            }

            // Destroy
            if ( e.CommandName == "Destroy" )
            {
                // Get the document selected
                int dmid = int.Parse( this.dgDocument.DataKeys[ e.Item.ItemIndex ].ToString() );
                // Records the destroyed id in ViewState as well, like Review does.
                this.DocumentModerateID = dmid;

                // Stores the grid page in ViewState before rebinding.
                this.CurrentPageIndex = this.dgDocument.CurrentPageIndex;
                DocumentLibraryController objDocumentLibraryController = new DocumentLibraryController();
                // Snapshot taken before deletion, used both for the file path and for re-inserting
                // the record.
                DocumentLibraryInfoDocument objDocumentLibraryInfoDocument = objDocumentLibraryController.SelectDocumentModerate( dmid );
                // Database row first, file second; the inner catch puts the row back when the file
                // cannot be deleted.
                try
                {
                    // Delete in the database
                    objDocumentLibraryController.DeleteDocumentModerate( objDocumentLibraryInfoDocument.DocumentModerateId );

                    // Delete it from the file system
                    string sPath = Security.ModerateFolderPath;
                    // Moderate folder path plus internal name, joined with no separator as
                    // elsewhere in this file.
                    string sFileNameOld = sPath + objDocumentLibraryInfoDocument.DocumentNameInternal;

                    // Destroy now
                    try
                    {
                        // A failed delete sends control to the restore below, which returns
                        // without rebinding.
                        File.Delete( sFileNameOld );
                    }
                    catch ( Exception exc )
                    {
                        // Restore the Database
                        try
                        {
                            // Retrieve the categories
                            ArrayList alDocumentLibraryInfoCategory = objDocumentLibraryController.SelectCategoryByDocumentModerateId( dmid );

                            // Transform this Into a list of CategoryIDs, separated with a comma
                            string sCategoryIds = string.Empty;
                            // Builds the comma list of category ids for the re-insert, trimmed as
                            // in the accept handler.
                            foreach ( DocumentLibraryInfoCategory objDocumentLibraryInfoCategory in alDocumentLibraryInfoCategory )
                            {
                                string sCategoryId = objDocumentLibraryInfoCategory.CategoryId.ToString();
                                sCategoryIds = sCategoryIds + sCategoryId + ",";
                            }
                            sCategoryIds = sCategoryIds.Trim( ',' );

                            // Re-creates the moderate record from the snapshot with int.MinValue
                            // as the first argument, keeping folder, names, size, uploader, status
                            // and expiration.
                            objDocumentLibraryController.InsertDocumentModerate(
                                                                 int.MinValue
                                                               , objDocumentLibraryInfoDocument.FolderId
                                                               , objDocumentLibraryInfoDocument.DocumentName
                                                               , objDocumentLibraryInfoDocument.DocumentNameInternal
                                                               , objDocumentLibraryInfoDocument.DocumentDescription
                                                               , objDocumentLibraryInfoDocument.DocumentSize
                                                               , sCategoryIds
                                                               , objDocumentLibraryInfoDocument.DORVATORUserId_Uploaded
                                                               , objDocumentLibraryInfoDocument.DORVATORUserName_Uploaded
                                                               , objDocumentLibraryInfoDocument.DORVATORUserFullName_Uploaded
                                                               , objDocumentLibraryInfoDocument.DocumentModerateStatus
                                                               , objDocumentLibraryInfoDocument.DocumentDate_Expiration
                                                               );
                        }
                        catch ( Exception exc2 )
                        {
                            // A failed restore is only logged; the original file error is still
                            // shown below.
                            DorvatorLog.Error( exc2 );
                        }
                        // Reports the file error, not the restore error.
                        Skin.AddModuleMessage( this, exc.Message, ModuleMessage.ModuleMessageType.RedError );
                        Exceptions.LogException( exc );
                        // Returns without rebinding, so the grid still shows the row from before
                        // the command.
                        return;
                    }
                }
                catch ( Exception exc )
                {
                    // Failures of the database delete itself are shown and logged, and the grid is
                    // not rebound.
                    Skin.AddModuleMessage( this, exc.Message, ModuleMessage.ModuleMessageType.RedError );
                    Exceptions.LogException( exc );
                    return;
                }

                // Rebinding removes the destroyed entry and keeps the grid on a valid page.
                this.BindData();
            }
        }
        #region Events for repeaters and datagrids
        /// <summary>
        /// Page count by ceiling division: 23 items at 10 per page give 3, 20 give 2, 0 give 0.
        /// </summary>
        private static int TotalPages( DataGrid dg )
        {
            // A remainder means one extra, partly filled page.
            if ( ( dg.VirtualItemCount % dg.PageSize ) != 0 )
            {
                return ( dg.VirtualItemCount / dg.PageSize ) + 1;
            }
            else
            {
                return ( dg.VirtualItemCount / dg.PageSize );
            }
        }
        /// <summary>
        /// Zero-based index of the last page: 23 items at 10 per page give 2, 20 give 1, and 0
        /// items give -1.
        /// </summary>
        private static int LastPage( DataGrid dg )
        {
            // With a remainder the quotient is already the last index; without one it is one too
            // high.
            if ( ( dg.VirtualItemCount % dg.PageSize ) != 0 )
            {
                return ( dg.VirtualItemCount / dg.PageSize );
            }
            else
            {
                return ( ( dg.VirtualItemCount / dg.PageSize ) - 1);
            }
        }
        /// <summary>
        /// Fills the record count, the "page x of y" text, the page-size list and both jump lists
        /// from the grid's current state; BindData calls it after a successful bind.
        /// </summary>
        private void SetupNavigationStatistics()
        {
            lblRecordCount.Text = dgDocument.VirtualItemCount.ToString();
            // {0} becomes the one-based current page, or "0" when there are no pages, and {1} the
            // total: 23 items on index 1 give "2" and "3".
            lblPageCount.Text = Localization.GetString( "lblPageCount.Text", base.LocalResourceFile ).Replace( "{0}", ( TotalPages( dgDocument ) == 0 ? "0" : (dgDocument.CurrentPageIndex + 1).ToString() )).Replace( "{1}", TotalPages( dgDocument ).ToString() );

            // The page-size list is rebuilt on each bind with the fixed choices 10, 25, 50 and
            // 100.
            cboPageSize.Items.Clear();
            cboPageSize.Items.Add( new ListItem( "10", "10" ) );
            cboPageSize.Items.Add( new ListItem( "25", "25" ) );
            cboPageSize.Items.Add( new ListItem( "50", "50" ) );
            cboPageSize.Items.Add( new ListItem( "100", "100" ) );
            try
            {
                // A page size not in the list throws, which is only logged and leaves the list's
                // own default selection.
                cboPageSize.SelectedValue = dgDocument.PageSize.ToString();
            }
            catch ( Exception exc )
            {
                DorvatorLog.Error( exc );
            }

            cboJumpToPageTop.Items.Clear();
            cboJumpToPage.Items.Clear();
            // Jump lists show one-based page numbers with zero-based indices as values, so the
            // handler can assign the value straight to CurrentPageIndex.
            for ( int i = 0; i < TotalPages( dgDocument ); i++ )
            {
                cboJumpToPageTop.Items.Add( new ListItem( (i + 1).ToString(), i.ToString() ) );
                cboJumpToPage.Items.Add( new ListItem( (i + 1).ToString(), i.ToString() ) );
            }
            // Both lists follow the grid's current page.
            cboJumpToPageTop.SelectedIndex = dgDocument.CurrentPageIndex;
            cboJumpToPage.SelectedIndex = dgDocument.CurrentPageIndex;
        }
        /// <summary>
        /// Switches the First, Last, Next and Previous buttons, top and bottom, between active and
        /// off. A button is active only when there is more than one page and the current page is
        /// not at its edge; off buttons get the Off image and an onclick of "return false;" that
        /// blocks the postback. For 23 items at 10 per page on index 2, First and Previous are
        /// active while Next and Last are off, since 2 equals LastPage.
        /// </summary>
        private void SetupNavigationPager()
        {
            string sImageUrl;
            // First is active only past page 0.
            if ( dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex > 0 )
            {
                sImageUrl = Localization.GetString( "imgFirst.ImageUrl", base.LocalResourceFile );
                this.imgFirst.Attributes.Remove( "onclick" );
                this.imgFirstTop.Attributes.Remove( "onclick" );
            }
            else
            {
                sImageUrl = Localization.GetString( "imgFirst.ImageUrlOff", base.LocalResourceFile );
                // Replaces any earlier onclick, including the processRequest handler set on first
                // load.
                this.imgFirst.Attributes.Add( "onclick", "return false;" );
                this.imgFirstTop.Attributes.Add( "onclick", "return false;" );
            }
            this.imgFirst.ImageUrl = sImageUrl;
            this.imgFirstTop.ImageUrl = sImageUrl;

            // Last is active only before the last index.
            if ( dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex < LastPage( dgDocument ) )
            {
                sImageUrl = Localization.GetString( "imgLast.ImageUrl", base.LocalResourceFile );
                this.imgLast.Attributes.Remove( "onclick" );
                this.imgLastTop.Attributes.Remove( "onclick" );
            }
            else
            {
                sImageUrl = Localization.GetString( "imgLast.ImageUrlOff", base.LocalResourceFile );
                this.imgLast.Attributes.Add( "onclick", "return false;" );
                this.imgLastTop.Attributes.Add( "onclick", "return false;" );
            }
            this.imgLast.ImageUrl = sImageUrl;
            this.imgLastTop.ImageUrl = sImageUrl;

            // Next uses the same condition as Last.
            if ( dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex < LastPage( dgDocument ) )
            {
                sImageUrl = Localization.GetString( "imgNext.ImageUrl", base.LocalResourceFile );
                this.imgNext.Attributes.Remove( "onclick" );
                this.imgNextTop.Attributes.Remove( "onclick" );
            }
            else
            {
                sImageUrl = Localization.GetString( "imgNext.ImageUrlOff", base.LocalResourceFile );
                this.imgNext.Attributes.Add( "onclick", "return false;" );
                this.imgNextTop.Attributes.Add( "onclick", "return false;" );
            }
            this.imgNext.ImageUrl = sImageUrl;
            this.imgNextTop.ImageUrl = sImageUrl;

            // Previous uses the same condition as First.
            if ( dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex >= 1 )
            {
                sImageUrl = Localization.GetString( "imgPrevious.ImageUrl", base.LocalResourceFile );
                this.imgPrevious.Attributes.Remove( "onclick" );
                this.imgPreviousTop.Attributes.Remove( "onclick" );
            }
            else
            {
                sImageUrl = Localization.GetString( "imgPrevious.ImageUrlOff", base.LocalResourceFile );
                this.imgPrevious.Attributes.Add( "onclick", "return false;" );
                this.imgPreviousTop.Attributes.Add( "onclick", "return false;" );
            }
            this.imgPrevious.ImageUrl = sImageUrl;
            this.imgPreviousTop.ImageUrl = sImageUrl;
        }
        /// <summary>
        /// The command argument is one letter: F first, P previous, N next, L last.
        /// </summary>
        protected void imgNavigation_Command( object sender, CommandEventArgs e )
        {
            switch ( e.CommandArgument.ToString() )
            {
                case "F":
                    dgDocument.CurrentPageIndex = 0;
                    break;
                case "P":
                    // Previous and Next step without bounds checks; the off buttons cannot post
                    // back at the edges, and BindData lowers an index past the last page.
                    dgDocument.CurrentPageIndex -= 1;
                    break;
                case "N":
                    dgDocument.CurrentPageIndex += 1;
                    break;
                case "L":
                    // Jumps to the zero-based last index from LastPage.
                    dgDocument.CurrentPageIndex = LastPage( dgDocument );
                    break;
            }
            // Rebinding applies the new page index.
            this.BindData();
        }
        /// <summary>
        /// Shared by the top and bottom jump lists; the sender tells which one changed.
        /// </summary>
        protected void cboJumpToPage_SelectedIndexChanged( object sender, EventArgs e )
        {
            // The item value is the zero-based page index set in SetupNavigationStatistics.
            dgDocument.CurrentPageIndex = int.Parse( ( (DropDownList)sender ).SelectedItem.Value );
            this.BindData();
        }
        /// <summary>
        /// Changes the page size and pulls the page index back into range for the new page count
        /// before rebinding.
        /// </summary>
        protected void cboPageSize_SelectedIndexChanged( object sender, EventArgs e )
        {
            #region Total maths are messing things up

            // Reads the record count from the label that SetupNavigationStatistics filled on the
            // last bind.
            int iVirtualItemCount = int.Parse( lblRecordCount.Text );
            dgDocument.PageSize = int.Parse( ( (DropDownList)sender ).SelectedItem.Value );
            // Same ceiling division as TotalPages: 23 records at size 10 leave 3 and give 3 pages.
            int iCheckPageSize = iVirtualItemCount % dgDocument.PageSize;
            int iTotalPages = iVirtualItemCount / dgDocument.PageSize;
            if ( iCheckPageSize > 0 )
            {
                iTotalPages++;
            }
            // Example: index 4 at size 5 with 23 records, switched to size 10, gives 3 pages, so
            // the index drops to 2. With 0 records there are 0 pages and the index is left
            // unchanged.
            if ( dgDocument.CurrentPageIndex >= iTotalPages )
            {
                if ( ( iTotalPages - 1 ) >= 0 )
                {
                    dgDocument.CurrentPageIndex = iTotalPages - 1;
                }
            }
            #endregion

            // BindData reloads the grid with the new page size and index.
            this.BindData();
        }
        /// <summary>
        /// Adds an arrow image after the header cell of the first column whose SortExpression
        /// equals the current sort field; dgArrowU for ascending and dgArrowD otherwise.
        /// </summary>
        private void SetupDatagridSort( DataGridItemEventArgs e )
        {
            // Only an empty field returns here; a null field continues into the loop.
            if ( this.SortFieldName == string.Empty )
            {
                return;
            }

            // Set image Url to either arrowup.png or arrowdown.png depending on sort direction
            string strImageUrl = ResolveUrl( ( SortFieldDirection == "ASC" ) ? "images/dgArrowU.png" : "images/dgArrowD.png" );

            // Add sort direction to column where sort expression occurs
            for ( int i = 0; i <= dgDocument.Columns.Count - 1; i++ )
            {
                // The arrow goes on the first matching column only.
                if ( dgDocument.Columns[ i ].SortExpression == this.SortFieldName )
                {
                    // Appended after the existing header content of that cell.
                    e.Item.Cells[ i ].Controls.Add( new LiteralControl( "&nbsp;<img src='" + strImageUrl + "'>" ) );
                    return;
                }
            }
        }
        /// <summary>
        /// Clicking the sorted column again toggles ASC and DESC; a different column starts at ASC.
        /// </summary>
        protected void dgDocument_SortCommand( object source, DataGridSortCommandEventArgs e )
        {
            // On the first sort the field is null, so this branch runs and, since null differs
            // from the clicked expression, sets "ASC".
            if ( this.SortFieldName != string.Empty )
            {
                if ( this.SortFieldName == e.SortExpression )
                {
                    // Flips the direction when the same column is clicked again.
                    this.SortFieldDirection = ( this.SortFieldDirection == "ASC" ) ? "DESC" : "ASC";
                }
                else
                {
                    this.SortFieldDirection = "ASC";
                }
            }
            // The clicked column becomes the sort field in every case.
            this.SortFieldName = e.SortExpression;

            //Rebind the data

            //Start at the first page index
            dgDocument.CurrentPageIndex = 0;
            // Rebinds from the first page with the new sort.
            this.BindData();
        }
        #endregion
        #region UI server control validator custom functions
        /// <summary>
        /// Server-side check for the user filter box, run from Page.Validate in BindData.
        /// </summary>
        public void ValidateDataUser( object source, ServerValidateEventArgs args )
        {
            // An empty box leaves IsValid at its default, so no user filter is valid.
            if ( this.txtUser.Text.Trim() == string.Empty )
            {
                return;
            }

            // Any other name is valid only when a user with it exists in this portal.
            UserInfo objUserInfo = UserController.GetUserByName( base.PortalId, this.txtUser.Text.Trim() );
            args.IsValid = objUserInfo != null;
        }
        #endregion
        /// <summary>
        /// Reloads the grid from the moderate queries using the user, date-range and status
        /// filters, the sort and the page, and shows the no-documents label instead of the grid and
        /// pagers when nothing comes back. Every handler that changes filters, paging, sort or
        /// records ends by calling it.
        /// </summary>
        protected void BindData()
        {
            // Starts with the grid and both pager tables visible; the empty branches below reverse
            // this.
            this.lblDocument.Visible = false;
            this.dgDocument.Visible = true;
            this.tbNav1.Visible = true;
            this.tbNav2.Visible = true;

            // Check entered values for data type violation
            Page.Validate();
            // Failed validators (date type and comparison, user name) stop the bind and leave the
            // grid as it was.
            if ( !Page.IsValid )
            {
                return;
            }

            // Process user
            UserInfo objUserInfo;
            // Int32.MinValue stands for no user filter and is also passed when the entered name
            // matches no user.
            int iUserId = Int32.MinValue;
            // The "dun" query value fills the user box only while the box is empty.
            if ( this.txtUser.Text.Trim() == string.Empty && this.DORVATORUserName != string.Empty )
            {
                this.txtUser.Text = this.DORVATORUserName;
            }
            if ( this.txtUser.Text.Trim() != string.Empty )
            {
                // The user filter is resolved to an id by exact name in this portal.
                objUserInfo = UserController.GetUserByName( base.PortalId, this.txtUser.Text.Trim() );
                if ( objUserInfo != null )
                {
                    iUserId = objUserInfo.UserID;
                }
            }

            // The count query runs first and the paging query only when it reports rows.
            DocumentLibraryController objDocumentLibraryController = new DocumentLibraryController();
            // Fill the datagrid
            DateTime datetimeStart = ( this.datepickerStartDate.SelectedDate.HasValue ) ? this.datepickerStartDate.SelectedDate.Value : DateTime.MinValue;
            // Unset dates become DateTime.MinValue for both ends of the range.
            DateTime datetimeEnd = ( this.datepickerEndDate.SelectedDate.HasValue ) ? this.datepickerEndDate.SelectedDate.Value : DateTime.MinValue;

            // The count drives VirtualItemCount, which TotalPages, LastPage and the pager logic
            // use.
            dgDocument.VirtualItemCount = objDocumentLibraryController.SelectDocumentModerateCount( iUserId, base.PortalId, datetimeStart, datetimeEnd, int.Parse( this.cboStatus.SelectedValue ), base.UserId, this.UserRoles );
            if ( dgDocument.VirtualItemCount > 0 )
            {
                // Ensure only valid page number are entered
                if ( dgDocument.CurrentPageIndex > 0 )
                {
                    // Lowers an index beyond the data to the last page: 23 rows at 10 per page
                    // give Math.Ceiling(2.3) - 1 = 2, so index 5 becomes 2.
                    double dTotalPages = ( double )( ( double )dgDocument.VirtualItemCount / ( double )dgDocument.PageSize );
                    dTotalPages = Math.Ceiling( dTotalPages ) - 1;
                    if ( ( dgDocument.CurrentPageIndex ) > dTotalPages )
                    {
                        dgDocument.CurrentPageIndex = ( int )dTotalPages;
                    }
                }

                // The query takes a one-based page number, so index 0 is page 1, and a sort string
                // such as "Field DESC", or null when no sort has been chosen.
                ArrayList alDocumentLibraryInfoDocument = objDocumentLibraryController.SelectDocumentModeratePaging( iUserId, base.PortalId, datetimeStart, datetimeEnd, this.SortFieldName != null ? this.SortFieldName + " " + this.SortFieldDirection : null, dgDocument.CurrentPageIndex + 1, dgDocument.PageSize, int.Parse( this.cboStatus.SelectedValue ), base.UserId, this.UserRoles );
                if ( alDocumentLibraryInfoDocument.Count > 0 )
                {
                    dgDocument.DataSource = alDocumentLibraryInfoDocument;
                    // DataKeyField is set before DataBind so DataKeys holds DocumentModerateID for
                    // ItemDataBound and ItemCommand.
                    dgDocument.DataKeyField = "DocumentModerateID";
                    dgDocument.DataBind();

                    this.SetupNavigationPager();
                    this.SetupNavigationStatistics();
                }
                else
                {
                    // A count above zero with an empty page still shows the no-documents label and
                    // hides grid and pagers.
                    this.lblDocument.Visible = true;
                    this.dgDocument.Visible = false;
                    this.tbNav1.Visible = false;
                    this.tbNav2.Visible = false;
                }
            }
            else
            {
                // A count of zero does the same without running the paging query.
                this.lblDocument.Visible = true;
                this.dgDocument.Visible = false;
                this.tbNav1.Visible = false;
                this.tbNav2.Visible = false;
            }
        }
        #endregion
        #region Optional Interfaces
        /// <summary>
        /// Builds a single back action, using the same return URL logic as cmdBack, for users with
        /// Edit access.
        /// </summary>
        public ModuleActionCollection ModuleActions
        {
            get
            {
                // Separate multiple parameters
                Hashtable htTabModuleSetting = Security.GetReturnUrlParameters( this.Page.Request.Url );
                // Defaults to the tab URL and switches to the parameterized return URL when the
                // request URL carries one.
                string sReturnUrl = Globals.NavigateURL( base.TabId );
                if ( htTabModuleSetting != null )
                {
                    sReturnUrl = Security.GetNavigateUrl( base.TabId, "", htTabModuleSetting );
                }

                ModuleActionCollection Actions = new ModuleActionCollection();
                // The action links straight to sReturnUrl; the Edit access level decides who sees
                // it.
                Actions.Add(
                    base.GetNextActionID(),
                    Localization.GetString( "actionBack.Text", base.LocalResourceFile ),
                    "AddContent.Action",
                    "",
                    "",
                    sReturnUrl,
                    false,
                    SecurityAccessLevel.Edit,
                    true,
                    false
                );
                return Actions;
            }
        }
        #endregion
    }
}
