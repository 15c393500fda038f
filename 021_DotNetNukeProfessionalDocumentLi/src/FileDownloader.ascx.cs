/*
 * A user control that streams a document library file to the browser after a permission check. Its
 * query-string inputs (ids, flags, resource file) are read lazily by properties. Page_Load first
 * resolves the user, either from the signed-in identity or, for an anonymous request, from un when
 * fn names a multimedia file, and copies user, roles and portal data into Security. It then loads
 * the document record (a version, a moderated copy or the live document, chosen by iv and im). If
 * cd asks for confirmation it enables the button, otherwise it calls Download, which the button
 * click also calls. Download repeats the lookup and check, records stats for live documents, and
 * DownloadFile sends either a WebDAV .lnk shortcut or the file bytes in chunks before ending the
 * response.
 */
namespace DotNetNuke.Professional.DocumentLibrary
{
    using System;
	using System.IO;
    using System.Web;
	using System.Web.UI;
    using System.Web.UI.WebControls;
    using DotNetNuke.Common;
    using DotNetNuke.Services.Localization;

	/// <summary>
	/// Implements the default document download.
	/// </summary>
	public class FileDownloader : UserControl
    {
		#region Controls

		protected Button btnDownload;

		#endregion

		#region Private members

		/// <summary>
		/// For the lazy properties below, false, -1, int.MinValue and "" mean "not read yet", so a
		/// missing or unparsable parameter is looked up again on every call.
		/// </summary>
		private bool _bConfirmDownload;
		private bool _bEnableWebDav;
		private bool _bIsFolderTree;
		private bool _bIsModerated;
        private bool _bIsVersioned;
		private bool _bRootFolderModeUNCShare;
		private int _iCategoryID = -1;
		private int _iDocumentID = -1;
		private int _iDocumentModerateID = -1;
		private int _iDocumentVersionID = -1;
		private int _iPortalAliasID = -1;
		private int _iPortalID = -1;
		private int _iTabID = -1;
		/// <summary>
		/// UserId stays int.MinValue until Page_Load runs; Page_Load then sets either a real user
		/// id or -1 for an anonymous request.
		/// </summary>
		private int _iTabModuleId = int.MinValue;
		private int _iUserId = int.MinValue;
		private string _sLocalResourceFile = "";
		private string _sPortalAlias = "";
		private string _sPortalRootFolder = "";
		private string _sUserAdministratorRoleName = "";
		private string _sUserFullName = "";

	    #endregion

		#region EmbedUserInfo Properties

	    /// <summary>
		/// 
		/// </summary>
		public int TabID
		{
			get
			{
				// Parsed once from tabid and then cached; on a missing or non-numeric value the
				// getter returns -1 and tries again on the next call.
				if (_iTabID == -1)
				{
					if (Page.Request.QueryString["tabid"] != null)
					{
						try
						{
							_iTabID = int.Parse(Page.Request.QueryString["tabid"]);
						}
						catch
						{
							_iTabID = -1;
						}
					}
				}

				return _iTabID;
			}
		}

		/// <summary>
		/// 
		/// </summary>
		public int DocumentID
		{
			get
			{
				// did drives the live and moderated lookups; a missing or bad value leaves -1,
				// which Page_Load and Download report as a download error.
				if (_iDocumentID == -1)
				{
					if (Page.Request.QueryString["did"] != null)
					{
						try
						{
							_iDocumentID = int.Parse(Page.Request.QueryString["did"]);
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
		/// 
		/// </summary>
		public int DocumentVersionID
		{
			get
			{
				if (_iDocumentVersionID == -1)
				{
					// Reads the same did parameter as DocumentID, so a version link puts the
					// version id in did.
					if (Page.Request.QueryString["did"] != null)
					{
						try
						{
							_iDocumentVersionID = int.Parse(Page.Request.QueryString["did"]);
						}
						catch
						{
							_iDocumentVersionID = -1;
						}
					}
				}

				return _iDocumentVersionID;
			}
		}

		/// <summary>
		/// 
		/// </summary>
		public int DocumentModerateID
		{
			get
			{
				if (_iDocumentModerateID == -1)
				{
					// Also parsed from did, so it always equals DocumentID.
					if (Page.Request.QueryString["did"] != null)
					{
						try
						{
							_iDocumentModerateID = int.Parse(Page.Request.QueryString["did"]);
						}
						catch
						{
							_iDocumentModerateID = -1;
						}
					}
				}

				return _iDocumentModerateID;
			}
		}

		/// <summary>
		/// 
		/// </summary>
		public int CategoryID
		{
			get
			{
				if (_iCategoryID == -1)
				{
					// cid is only consulted when the link is not a folder-tree link; it selects
					// the category whose rights decide the download.
					if (Page.Request.QueryString["cid"] != null)
					{
						try
						{
							_iCategoryID = int.Parse(Page.Request.QueryString["cid"]);
						}
						catch
						{
							_iCategoryID = -1;
						}
					}
				}

				return _iCategoryID;
			}
		}

		/// <summary>
		/// 
		/// </summary>
		public int TabModuleId
		{
			get
			{
				// Uses int.MinValue rather than -1 as its unset marker; the value is passed to
				// InsertDocumentStats when a live document is downloaded.
				if (_iTabModuleId == int.MinValue)
				{
					if (Page.Request.QueryString["tmid"] != null)
					{
						try
						{
							_iTabModuleId = int.Parse(Page.Request.QueryString["tmid"]);
						}
						catch
						{
							_iTabModuleId = int.MinValue;
						}
					}
				}

				return _iTabModuleId;
			}
		}

		/// <summary>
		/// 
		/// </summary>
		public int PortalID
		{
			get
			{
				if (_iPortalID == -1)
				{
					if (Page.Request.QueryString["pid"] != null)
					{
						try
						{
							_iPortalID = int.Parse(Page.Request.QueryString["pid"]);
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
		/// 
		/// </summary>
		public string LocalResourceFile
		{
			get
			{
				if (_sLocalResourceFile == "")
				{
					if (Page.Request.QueryString["lrf"] != null)
					{
						try
						{
							// The resource file path is decoded with Server.UrlDecode; every
							// localized string in this control is looked up in it.
							_sLocalResourceFile = Server.UrlDecode(Page.Request.QueryString["lrf"]);
						}
						catch
						{
							_sLocalResourceFile = "";
						}
					}
				}

				return _sLocalResourceFile;
			}
		}
		#endregion

		#region UserInfo Properties

	    /// <summary>
		/// 
		/// </summary>
		public int UserId
		{
			get
			{
				return _iUserId;
			}
			set
			{
				_iUserId = value;
			}
		}

		/// <summary>
		/// 
		/// </summary>
		public string UserFullName
		{
			get
			{
				return _sUserFullName;
			}
			set
			{
				_sUserFullName = value;
			}
		}

        /// <summary>
        /// 
        /// </summary>
        public string[] UserRoles { get; set; }

	    /// <summary>
		/// 
		/// </summary>
		public string UserAdministratorRoleName
		{
			get
			{
				if (_sUserAdministratorRoleName == "")
				{
					if (Page.Request.QueryString["uarn"] != null)
					{
						try
						{
							// Decoded the same way as lrf; Page_Load takes the administrator role
							// name from the portal record instead.
							_sUserAdministratorRoleName = Server.UrlDecode(Page.Request.QueryString["uarn"]);
						}
						catch
						{
							_sUserAdministratorRoleName = "";
						}
					}
				}

				return _sUserAdministratorRoleName;
			}
		}

		#endregion

		#region Public Properties

		/// <summary>
		/// Gets a value indicating whether [confirm download].
		/// </summary>
		/// <value><c>true</c> if [confirm download]; otherwise, <c>false</c>.</value>
		public bool ConfirmDownload
		{
			get
			{
				// bool.Parse accepts only true or false (case is ignored), so cd=1 leaves the flag
				// false. Because false is also the unread state, a false flag is parsed again on
				// every call.
				if (_bConfirmDownload == false)
				{
					if (Page.Request.QueryString["cd"] != null)
					{
						try
						{
							_bConfirmDownload = bool.Parse(Page.Request.QueryString["cd"]);
						}
						catch
						{
							_bConfirmDownload = false;
						}
					}
				}

				return _bConfirmDownload;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this instance is versioned.
		/// </summary>
		/// <value><c>true</c> if this instance is versioned; otherwise, <c>false</c>.</value>
		public bool IsVersioned
		{
			get
			{
				if (_bIsVersioned == false)
				{
					// Only the presence of iv counts: iv=0 or iv=false still makes the link a
					// version link.
					if (Page.Request.QueryString["iv"] != null)
					{
						_bIsVersioned = true;
					}
				}

				return _bIsVersioned;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this instance is moderated.
		/// </summary>
		/// <value><c>true</c> if this instance is moderated; otherwise, <c>false</c>.</value>
		public bool IsModerated
		{
			get
			{
				if (_bIsModerated == false)
				{
					if (Page.Request.QueryString["im"] != null)
					{
						_bIsModerated = true;
					}
				}

				return _bIsModerated;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this instance is foldertree.
		/// </summary>
		/// <value><c>true</c> if this instance is foldertree; otherwise, <c>false</c>.</value>
		public bool IsFolderTree
		{
			get
			{
				if (_bIsFolderTree == false)
				{
					if (Page.Request.QueryString["ift"] != null)
					{
						_bIsFolderTree = true;
					}
				}

				return _bIsFolderTree;
			}
		}

		/// <summary>
		/// Gets a value indicating whether [root folder mode UNC share].
		/// </summary>
		/// <value><c>true</c> if [root folder mode UNC share]; otherwise, <c>false</c>.</value>
		public bool RootFolderModeUNCShare
		{
			get
			{
				if (_bRootFolderModeUNCShare == false)
				{
					// As with iv, rfmus only needs to be present; DownloadFile reads it only when
					// WebDAV is enabled.
					if (Page.Request.QueryString["rfmus"] != null)
					{
						_bRootFolderModeUNCShare = true;
					}
				}

				return _bRootFolderModeUNCShare;
			}
		}

		/// <summary>
		/// Gets a value indicating whether [enable web dav].
		/// </summary>
		/// <value><c>true</c> if [enable web dav]; otherwise, <c>false</c>.</value>
		public bool EnableWebDav
		{
			get
			{
				if (_bEnableWebDav == false)
				{
					if (Page.Request.QueryString["ewd"] != null)
					{
						_bEnableWebDav = true;
					}
				}

				return _bEnableWebDav;
			}
		}

		/// <summary>
		/// 
		/// </summary>
		public string PortalRootFolder
		{
			get
			{
				if (_sPortalRootFolder == "")
				{
					// The hfp value is never parsed; its presence makes the getter read the
					// current portal's physical home directory, with any trailing slash or
					// backslash trimmed.
					if (Page.Request.QueryString["hfp"] != null)
					{
						try
						{
							_sPortalRootFolder = DotNetNuke.Entities.Portals.PortalController.GetCurrentPortalSettings().HomeDirectoryMapPath.TrimEnd('\\', '/');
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
		/// 
		/// </summary>
		public int PortalAliasID
		{
			get
			{
				if (_iPortalAliasID == -1)
				{
					if (Page.Request.QueryString["paid"] != null)
					{
						try
						{
							_iPortalAliasID = int.Parse(Page.Request.QueryString["paid"]);
						}
						catch
						{
							_iPortalAliasID = -1;
						}
					}
				}

				return _iPortalAliasID;
			}
		}

		/// <summary>
		/// 
		/// </summary>
		public string PortalAlias
		{
			get
			{
				if (_sPortalAlias == "")
				{
					if (Page.Request.QueryString["pa"] != null)
					{
						try
						{
							_sPortalAlias = Page.Request.QueryString["pa"];
						}
						catch
						{
							_sPortalAlias = "";
						}
					}
				}

				return _sPortalAlias;
			}
		}

		#endregion

        /// <summary>
        /// Handles the Load event of the Page control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		protected void Page_Load(object sender, EventArgs e)
		{
            // UPDATED FOR ANONYMOUS USERS
            if (Page.User.Identity.IsAuthenticated)
            {
                // The signed-in name is resolved against the portal given by pid, so PortalID must
                // be known before any user lookup.
                var user = DotNetNuke.Entities.Users.UserController.GetUserByName(PortalID, Page.User.Identity.Name);
                UserId = user.UserID;
                UserFullName = user.Profile.FullName;

                DotNetNuke.Security.Roles.RoleController role = new DotNetNuke.Security.Roles.RoleController();
                string[] roles = role.GetRolesByUser(user.UserID, PortalID);

                UserRoles = roles;
            }
            else
            {

                // An anonymous request is tied to the user named by un only when it has a user
                // agent, both un and fn are present, and Security.IsMultimedia accepts fn. In
                // every other anonymous case the user becomes -1 with no roles.
                if (this.Page.Request.UserAgent != null && Page.Request.QueryString["un"] != null && Page.Request.QueryString["fn"] != null && Security.IsMultimedia(Page.Request.QueryString["fn"]))
                {
                    // Get username
                    string userName = Security.URLDecode(Page.Request.QueryString["un"]);
                    // Log In
                    var user = DotNetNuke.Entities.Users.UserController.GetUserByName(PortalID, userName);
                    if (null != user)
                    {
                        // UserIsSuperUser is set only in this anonymous multimedia branch.
                        Security.UserIsSuperUser = user.IsSuperUser;

                        UserId = user.UserID;
                        UserFullName = user.Profile.FullName;
                        DotNetNuke.Security.Roles.RoleController role = new DotNetNuke.Security.Roles.RoleController();
                        string[] roles = role.GetRolesByUser(user.UserID, PortalID);

                        UserRoles = roles;
                    }
                    else
                    {
                        // An unknown user name is treated like any other anonymous request.
                        UserId = -1;
                        UserFullName = "";
                        UserRoles = null;
                    }
				}
				else
				{
					UserId = -1;
					UserFullName = "";
					UserRoles = null;
				}
			}

			// These values are given to Security before any of its permission lookups are made
			// below.
			Security.PortalRootFolder = PortalRootFolder;
			Security.UserRoles = UserRoles;
			var oPortalInfo = new DotNetNuke.Entities.Portals.PortalController().GetPortal(PortalID);
			// A portal id with no portal record gives an empty administrator role name rather than
			// an exception.
			Security.UserAdministratorRoleName = oPortalInfo != null ? oPortalInfo.AdministratorRoleName : "";
			Security.UserId = UserId;

			// The button starts disabled; only the confirmation case below enables it.
			btnDownload.Enabled = false;
            btnDownload.Text = Localization.GetString("lblDownloadButton", LocalResourceFile);

			// A missing or non-numeric did ends here, and the message is formatted with -1 as the
			// id.
			if (DocumentID != -1)
			{
				var oDocumentLibraryController = new DocumentLibraryController();
				DocumentLibraryInfoDocument oDocumentLibraryInfoDocument;

				// iv wins over im: a link carrying both is treated as a version link.
				if (IsVersioned)
				{
					oDocumentLibraryInfoDocument = oDocumentLibraryController.SelectDocumentVersion(DocumentVersionID);
				}
				else if (IsModerated)
				{
					oDocumentLibraryInfoDocument = oDocumentLibraryController.SelectDocumentModerate(DocumentID);
				}
				else
				{
					oDocumentLibraryInfoDocument = oDocumentLibraryController.SelectDocument(DocumentID, UserId);
				}

				if (oDocumentLibraryInfoDocument != null)
				{
                    //Revisions/Moderated links carry no folder tree or category flag: Download checks the rights of their folder
				    if (!IsVersioned && !IsModerated)
				    {
				        System.Collections.Hashtable permission1;

				        // With ift present the rights come from the document's own folder; without
				        // it they come from the category in cid.
				        if (IsFolderTree)
				        {
				            permission1 = Security.GetUserFolderSecurity(oDocumentLibraryInfoDocument.FolderId);
				        }
				        else
				        {
				            permission1 = Security.GetUserCategorySecurity(CategoryID);
				        }

				        // A null permission table sends the user to the access-denied page. A
				        // table whose view entry is false does nothing, so the page shows no file,
				        // no error and a disabled button.
				        if (permission1 != null)
				        {
				            // The table must hold a boxed bool under "view"; unboxing a missing
				            // entry would throw.
				            if ((bool) permission1["view"])
				            {
				                //Check for confirm page
				                if (ConfirmDownload == true)
				                {
				                    btnDownload.Enabled = true;
				                }
				                else
				                {
				                    // Download
				                    Download();
				                }
				            }
				        }
				        else
				        {
				            ProcessSecurityError();
				            return;
				        }
				    }
				    else
				    {
				        // Download
				        Download();
				    }
				}
				else
				{
					ProcessDownloadError(string.Format(Localization.GetString("errorDownloadFileDoc", LocalResourceFile), DocumentID));
					return;
				}
			}
			else
			{
				ProcessDownloadError(string.Format(Localization.GetString("errorDownloadFileDoc", LocalResourceFile), DocumentID));
			}
		}

		/// <summary>
		/// Processes the download error.
		/// </summary>
		/// <param name="sErrorMessage">The s error message.</param>
		private void ProcessDownloadError(string sErrorMessage)
		{
			// lblDownload is looked up on the hosting page; if it is not found the message is
			// written straight into the response.
			var lblDownload = (Label) Page.FindControl("lblDownload");
		    if (lblDownload != null)
		    {
		        lblDownload.Text = sErrorMessage;
		        lblDownload.CssClass = "NormalRed";
		    }
		    else
		    {
		        Response.Write(sErrorMessage);
		    }
		}

        /// <summary>
        /// Processes the security error.
        /// </summary>
		private void ProcessSecurityError()
		{
            // Redirect with a single argument ends the response, so the return statements after
            // the calls to this method are not reached.
            Response.Redirect(Globals.AccessDeniedURL(Localization.GetString("errorDownloadFileSec", LocalResourceFile)));
		}

		/// <summary>
		/// Decides access for version and moderated links, which carry no category or folder-tree
		/// flag. A version takes its folder from its parent document and is refused when that
		/// document cannot be loaded. Otherwise the uploader of the record (DORVATORUserId_Uploaded
		/// matching a known user) is let through at once. Everyone else needs view on the folder,
		/// or moderate when the link is a moderated one; moderate is only read when view is false.
		/// </summary>
		private bool CanViewDocument(DocumentLibraryInfoDocument oDocumentInfo)
		{
			int iFolderId = oDocumentInfo.FolderId;
			if (IsVersioned)
			{
				// A version holds no folder: take the folder of its document
				var oDocument = new DocumentLibraryController().SelectDocument(oDocumentInfo.DocumentId, UserId);
				if (oDocument == null)
					return false;
				iFolderId = oDocument.FolderId;
			}
			else if (UserId != -1 && oDocumentInfo.DORVATORUserId_Uploaded == UserId)
			{
				// The author of a moderated document
				return true;
			}
			var permission = Security.GetUserFolderSecurity(iFolderId);
			return permission != null && ((bool) permission["view"] || (IsModerated && (bool) permission["moderate"]));
		}

        /// <summary>
        /// Handles the Click event of the btnDownload control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		protected void btnDownload_Click(object sender, EventArgs e)
		{
			// Download
			Download();
		}

        /// <summary>
        /// Downloads the file.
        /// </summary>
		private void Download()
		{
			// Repeats Page_Load's lookup and check because it also runs on the button postback,
			// where the earlier result is not kept.
			if (DocumentID != -1)
			{
				var oDocumentLibraryController = new DocumentLibraryController();
				DocumentLibraryInfoDocument oDocumentLibraryInfoDocument;

				if (IsVersioned)
				{
					oDocumentLibraryInfoDocument = oDocumentLibraryController.SelectDocumentVersion(DocumentVersionID);
				}
				else if (IsModerated)
				{
					oDocumentLibraryInfoDocument = oDocumentLibraryController.SelectDocumentModerate(DocumentID);
				}
				else
				{
					oDocumentLibraryInfoDocument = oDocumentLibraryController.SelectDocument(DocumentID, UserId);
				}

				if (oDocumentLibraryInfoDocument != null)
				{
                    //Revisions/Moderated links carry no folder tree or category flag, so the rights of their folder are checked
				    if (!IsVersioned && !IsModerated)
				    {
				        System.Collections.Hashtable permission1;

				        if (IsFolderTree)
				        {
				            permission1 = Security.GetUserFolderSecurity(oDocumentLibraryInfoDocument.FolderId);
				        }
				        else
				        {
				            permission1 = Security.GetUserCategorySecurity(CategoryID);
				        }

				        if (permission1 != null)
				        {
				            // Stats are recorded only here, for live documents that pass the view
				            // check; version and moderated downloads below add no stats.
				            if ((bool) permission1["view"])
				            {
				                // Stats
				                oDocumentLibraryController.InsertDocumentStats(DocumentID, TabModuleId, UserId, UserFullName);
				                // Download
				                DownloadFile(oDocumentLibraryInfoDocument);
				            }
				        }
				        else
				        {
				            ProcessSecurityError();
				            return;
				        }
				    }
				    else
				    {
				        // Version and moderated records go through CanViewDocument, which lets a
				        // moderator or the uploader see files that are not yet published.
				        if (!CanViewDocument(oDocumentLibraryInfoDocument))
				        {
				            ProcessSecurityError();
				            return;
				        }
				        // Download
				        DownloadFile(oDocumentLibraryInfoDocument);
				    }
				}
				else
				{
				    ProcessDownloadError(string.Format(Localization.GetString("errorDownloadFileDoc", LocalResourceFile), DocumentID));
				    return;
				}
			}
			else
			{
                ProcessDownloadError(string.Format(Localization.GetString("errorDownloadFileDoc", LocalResourceFile), DocumentID));
			}
		}

        /// <summary>
        /// Downloads the file.
        /// </summary>
        /// <param name="oDocumentInfo">The o document info.</param>
		private void DownloadFile(DocumentLibraryInfoDocument oDocumentInfo)
		{
			// The stream is declared outside the try so that the finally block can close it after
			// a failure.
			FileStream oFileStream = null;
			// The original script timeout is saved so that the finally block can restore it after
			// the long-running transfer.
			int miscTimeOut = HttpContext.Current.Server.ScriptTimeout;
			try
			{
			    // A local copy is used because the UNC branch may switch WebDAV off for this
			    // request only.
			    bool enableWebDav = EnableWebDav;

		        var physicalFolderPath = string.Empty;
		        var fileName = string.Empty;
		        var filePath = string.Empty;
		        // Version and moderated files live in their own storage folders under the internal
		        // name; live files live in their library folder.
		        if (IsVersioned)
		        {
		            physicalFolderPath = Security.VersioningFolderPath;
		            fileName = oDocumentInfo.DocumentNameInternal;
		            filePath = physicalFolderPath + "\\" + fileName;
		        }
		        else if (IsModerated)
		        {
		            physicalFolderPath = Security.ModerateFolderPath;
		            fileName = oDocumentInfo.DocumentNameInternal;
		            filePath = physicalFolderPath + "\\" + fileName;
		        }
		        else
		        {
		            if (enableWebDav)
		            {
		                if (RootFolderModeUNCShare == false)
		                {
		                    // HTTP/WD
		                    physicalFolderPath = PathHelper.PhysicalToAbsolute(Security.GetFolderPath(oDocumentInfo.FolderId));
		                    fileName = oDocumentInfo.DocumentNameInternal;
		                    filePath = physicalFolderPath + "/" + fileName;
		                }
		                else
		                {
		                    // UNC
		                    physicalFolderPath = Security.GetFolderPath(oDocumentInfo.FolderId);
		                    fileName = oDocumentInfo.DocumentNameInternal;
		                    filePath = physicalFolderPath + "\\" + fileName;


		                    // Added a couple of changes in place to make sure WD doesn't activate.
		                    // UNC path must start with '\\' e.g. \\Site\DesktopModules\DotNetNuke.DocumentLibrary\Data\8_0\dmin\1_0\test.lnk
		                    // If not, a 'net use p:' will cause the server to open a broken ... [Desktop Location]\p:\path\file.lnk
		                    if (filePath.IndexOf(@"\\") != 0 && filePath.IndexOf(@"\\") < 0)
		                    {
		                        // The two tests together hold only when the path contains no
		                        // double backslash anywhere, and only then is the shortcut
		                        // replaced by a plain file send.
		                        enableWebDav = false;
		                    }
		                }
		            }
		            else
		            {
		                // HTTP/WD
		                physicalFolderPath = Security.GetFolderPath(oDocumentInfo.FolderId);
		                fileName = oDocumentInfo.DocumentNameInternal;
		                filePath = physicalFolderPath + "\\" + fileName;
		            }
		        }

		        var response = Context.Response;

			    // Clear before writing the binary file
		        response.ClearContent();
                // Content and headers are cleared so that no page markup or earlier header comes
                // before the file bytes.
                response.ClearHeaders();

                // The timeout is lifted to int.MaxValue for large files; the finally block puts
                // the saved value back.
                HttpContext.Current.Server.ScriptTimeout = Int32.MaxValue;

                #region WebDav

		        // WebDav

		        if (enableWebDav)
		        {
		            // WebDAV.Win32Link builds the bytes of a shortcut from the file path and
		            // folder path, and those bytes are sent instead of the file itself.
		            var win32Link = new WebDAV.Win32Link();
		            win32Link.setWebfile("files on Server", filePath, physicalFolderPath);
		            var bytearray = win32Link.getBytes();


                    // The shortcut is named from the internal file name, prefixed with " [WebDav]"
                    // and suffixed with .lnk, not from the display name.
                    response.AddHeader("Content-Disposition", "attachment; filename=\" [WebDav]" + GetDocumentName(fileName) + ".lnk\"");
                    response.AppendHeader("Content-Length", bytearray.Length.ToString());
                    response.ContentType = "application/octet-stream";
                    response.BinaryWrite(bytearray);
		        }
                #endregion
                else
                {
                    // HTTP (System.IO)

                    oFileStream = File.OpenRead(filePath);
                    // Files are sent in 10240-byte blocks, so a large file is never held in memory
                    // in full.
                    var buffer = new byte[10240];

                    var dataLengthToRead = oFileStream.Length; //get the total length of the file to be downloaded

                    // Any browser name containing "IE" (case ignored) gets the percent-encoded
                    // file name; every other browser gets the display name unchanged.
                    if(Request.Browser.Browser.ToUpper().IndexOf("IE") < 0)
                    {
                        //not internet explorer
                        response.AddHeader("Content-Disposition", "attachment; filename=\"" + GetDocumentName(oDocumentInfo.DocumentName) + "\"");
                    }
                    else
                    {
                        //internet explorer
                        response.AddHeader("Content-Disposition", "attachment; filename=\"" + GetDocumentNameEncoded(oDocumentInfo.DocumentName) + "\"");
                    }

                    response.AppendHeader("Content-Length", oFileStream.Length.ToString());
                    // The type is chosen from the extension of the display name, not from the
                    // internal name.
                    response.ContentType = GetContentType(oDocumentInfo.DocumentName);

                    // Example: a 25000-byte file is sent in three passes of 10240, 10240 and 4520
                    // bytes, after which the remaining length reaches 0.
                    while (dataLengthToRead > 0) //this loop will run untill the total size of the file has been served to the client
                    {
                        // If the client disconnects, the remaining length is set to -1 so the loop
                        // stops instead of spinning.
                        if (response.IsClientConnected)
                        {
                            var lengthRead = oFileStream.Read(buffer, 0, 10240); //since the fields are already assigned to a pre defined variable this code just reads the bytes of the filestream that is being served to the client
                            response.OutputStream.Write(buffer, 0, lengthRead);
                            Response.Flush();
                            buffer = new Byte[10240]; //clear the buffer
                            dataLengthToRead = dataLengthToRead - lengthRead;
                        }
                        else
                        {
                            //prevent infinite loop if user disconnects
                            dataLengthToRead = -1;
                        }
                    }

					oFileStream.Close();
					oFileStream.Dispose();
				}

		        response.Flush();
		        response.Close(); //Added to workaround an old .net bug
		        // End stops page processing, so no markup from the control or the hosting page
		        // follows the file bytes.
		        response.End();
		    }
			catch (Exception exc)
			{
				// Any failure (for example a missing file) is reported as its exception message
				// through the page label or the response.
				ProcessDownloadError(exc.Message);
			}
			finally
			{
				HttpContext.Current.Server.ScriptTimeout = miscTimeOut; //reset to the original timeout value
				
				// The stream is closed again here so that an exception during the transfer does
				// not leave the file open.
				if (oFileStream != null)
				{
					oFileStream.Close();
				}
			}
		}

		/// <summary>
		/// Gets the name of the document.
		/// </summary>
		/// <param name="sDocumentName">Name of the s document.</param>
		/// <returns></returns>
		private static string GetDocumentName(string sDocumentName)
		{
		    // Returns the name unchanged; it serves the non-IE header and the WebDAV shortcut
		    // name.
		    return sDocumentName;
		}

		/// <summary>
		/// Gets the name of the document encoded.
		/// </summary>
		/// <param name="sDocumentName">Name of the s document.</param>
		/// <returns></returns>
		private static string GetDocumentNameEncoded(string sDocumentName)
		{
		    var sExtension = Path.GetExtension(sDocumentName);
			// Only the base name is escaped and the extension is kept as is. Example: "Report
			// é.pdf" becomes "Report%20%c3%a9.pdf".
			sDocumentName = ToHexString(Path.GetFileNameWithoutExtension(sDocumentName)) + sExtension;
			return sDocumentName;
		}

		/// <summary>
		/// Escapes the specified string  
		/// </summary>
		/// <param name="s">The string.</param>
		/// <returns></returns>
		public static string ToHexString(string s)
		{
			// Characters are escaped one at a time, and each escaped character becomes one %xx
			// group per UTF-8 byte.
			var chArray = s.ToCharArray();
			var stringBuilder = new System.Text.StringBuilder();
			for (var i = 0; i < chArray.Length; i++)
			{
				var needEscape = NeedToEncode(chArray[i]);
				if (needEscape == true)
				{
					var encodedString = ToHexString(chArray[i]);
					stringBuilder.Append(encodedString);
				}
				else
				{
					stringBuilder.Append(chArray[i]);
				}
			}

			return stringBuilder.ToString();
		}

		/// <summary>
		/// Returns true if the char passed in needs to be encoded.
		/// Based on rfc2068 and ASP UrlEncode
		/// </summary>
		private static bool NeedToEncode(char chr)
		{
		    // Characters in this set, together with ASCII letters and digits, pass through
		    // unchanged; space, %, # and any other ASCII symbol are escaped.
		    const string unsafeString = "$-_.+!*'(),@=&";

			// Every character above 127 is escaped, whatever its category.
			if (chr > 127)
			{
				return true;
			}
			else if (char.IsLetterOrDigit(chr) || unsafeString.IndexOf(chr) >= 0)
			{
				return false;
			}

			return true;
		}

		private static string ToHexString(char chr)
		{
			var utf8 = new System.Text.UTF8Encoding();
			var encodedBytes = utf8.GetBytes(chr.ToString());
			var stringBuilder = new System.Text.StringBuilder();
			for (var i = 0; i < encodedBytes.Length; i++)
			{
				// Bytes are printed in lower-case hex with no zero padding: é gives C3 A9, i.e.
				// "%c3%a9", while a tab (byte 9) gives "%9".
				stringBuilder.AppendFormat("%{0}", Convert.ToString(encodedBytes[i], 16));
			}
			return stringBuilder.ToString();
		}

		/// <summary>
		/// Gets the content type.
		/// </summary>
		/// <returns></returns>
		private string GetContentType(string sDocumentName)
		{
		    var sExtension = Path.GetExtension(sDocumentName);
			var sContentType = "";

			if (sExtension.Length > 0)
			{
				// The extension is lower-cased, so ".PDF" matches the ".pdf" case.
				sExtension = sExtension.ToLower();
			}

			switch (sExtension)
			{
				case ".jpg":
				case ".jpeg":
					sContentType = "image/jpeg";
					break;
				case ".png":
					sContentType = "image/png";
					break;
				case ".gif":
					sContentType = "image/gif";
					break;
				case ".bmp":
					sContentType = "image/bmp";
					break;
				case ".mpg":
				case ".mpeg":
					sContentType = "video/mpeg";
					break;
				case ".avi":
					sContentType = "video/x-msvideo";
					break;
				case ".pdf":
					sContentType = "application/pdf";
					break;
				case ".htm":
				case ".html":
					sContentType = "text/html";
					break;
				case ".vb":
				case ".cs":
				case ".ascx":
				case ".aspx":
				case ".txt":
					sContentType = "text/plain";
					break;
				case ".doc":
				case ".dot":
					sContentType = "application/msword";
					break;
				case ".rtf":
					sContentType = "application/rtf";
					break;
				case ".xlt":
				case ".xls":
					sContentType = "application/vnd.ms-excel";
					break;
				case ".zip":
					sContentType = "application/x-zip-compressed";
					break;
				case ".docx":
					sContentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document";
					break;
				case ".pptx":
					sContentType = "application/vnd.openxmlformats-officedocument.presentationml.presentation";
					break;
				case ".xlsx":
					sContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet";
					break;
				default:
					// Any extension not listed, including a name with no extension, is sent as a
					// generic binary stream.
					sContentType = "application/octet-stream";
					break;
			}

			return sContentType;
		}
	}
}
