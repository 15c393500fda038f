/*
 * Edits one document record of a document library inside an Anthem panel that stays hidden on
 * normal page loads and only appears once a callback runs. Client script calls BindData with a
 * document id and an action code. BindData stores the ids and flags in ViewState, loads the record
 * from the regular or the moderate store, fills the folder and category lists according to the
 * user's permissions, and shows the panel. The Update, Delete, Cancel and version buttons then run
 * as callbacks. The Update and Delete handlers first re-run the UI setup through SetupIsCallback.
 * They then write through DocumentLibraryController, move, copy or delete the stored file, and
 * undo the database step if the file step throws. Update, Delete and Cancel close the pane with
 * client script that shows pane 0 and asks the document grid to rebind.
 */
using System;
using System.Collections;
using System.Data;
using System.Text;
using System.IO;
using System.Linq;
 
using DotNetNuke;
using DotNetNuke.Security;
using DotNetNuke.Services.Localization;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.Log.EventLog;
using DotNetNuke.Services.Mail;
using DotNetNuke.Services.FileSystem;
using DotNetNuke.Professional.Anthem;
using DotNetNuke.Entities.Host;
using DotNetNuke.Entities.Controllers;
 
namespace DotNetNuke.Professional.DocumentLibrary
{
	public class EditDocument : System.Web.UI.UserControl
	{
		#region Controls

		/// <summary>
		/// Its client id is written into entry 3 of the client array g_oDetailPanes, which lets
		/// client script show or hide this control's pane.
		/// </summary>
		protected System.Web.UI.HtmlControls.HtmlGenericControl divEditDocument;
		protected Anthem.Panel pnlDL;
		protected System.Web.UI.WebControls.Label lblTitleFileEdition;
		protected System.Web.UI.WebControls.Label lblTitleModerate;
		protected System.Web.UI.WebControls.Label DocumentName;
		protected System.Web.UI.WebControls.Label DocumentNameHelp;
		protected Anthem.TextBox txtDocumentName;
		protected System.Web.UI.WebControls.Label DocumentFolder;
		protected System.Web.UI.WebControls.Label DocumentFolderHelp;
		protected Anthem.DropDownList cboDocumentFolder;
		protected System.Web.UI.WebControls.Label DocumentCategories;
		protected System.Web.UI.WebControls.Label DocumentCategoriesHelp;
		protected Anthem.CheckedListBox clbDocumentCategories;
		protected System.Web.UI.WebControls.Label DocumentDescription;
		protected System.Web.UI.WebControls.Label DocumentDescriptionHelp;
		protected Anthem.TextBox txtDocumentDescription;
		protected System.Web.UI.WebControls.Label DocumentDateExpiration;
		protected System.Web.UI.WebControls.Label DocumentDateExpirationHelp;
		protected Anthem.Calendar calDocumentDateExpiration;
		protected Anthem.LinkButton cmdClearExpirationDate;
		protected Anthem.Label lblExpirationDateCleared;
		protected System.Web.UI.WebControls.Label DocumentUploaded;
		protected System.Web.UI.WebControls.Label DocumentUploadedHelp;
		protected System.Web.UI.WebControls.Label lblDocDateUp;
		protected System.Web.UI.WebControls.Label lblDocUsrNmUp;
		protected System.Web.UI.WebControls.Label lblDocUsrFlNmUp;
		protected System.Web.UI.WebControls.Label DocumentModified;
		protected System.Web.UI.WebControls.Label DocumentModifiedHelp;
		protected System.Web.UI.WebControls.Label lblDocDateMod;
		protected System.Web.UI.WebControls.Label lblDocUsrNmMod;
		protected System.Web.UI.WebControls.Label lblDocUsrFlNmMod;
		protected System.Web.UI.WebControls.Label DocumentVersions;
		protected System.Web.UI.WebControls.Label DocumentVersionsHelp;
		protected Anthem.ImageButton cmdDocVerView;
		protected Anthem.ImageButton cmdDocVerAdd;
		protected Anthem.LinkButton cmdUpdate;
		protected Anthem.LinkButton cmdCancel;
		protected Anthem.LinkButton cmdDelete;

		#endregion
		#region Page Properties

		/// <summary>
		/// Stored in ViewState, so it survives between callbacks. It reads true until
		/// SetupIsCallback sets it to false after the first callback.
		/// </summary>
		protected bool IsFirstCallback
		{ 
			get {

				if(ViewState["IsFC"] == null)
				{
					return true;
				}
				else
				{
					return (bool)ViewState["IsFC"];
				}
			}
			set { ViewState["IsFC"] =value; }
		}
		
		/// <summary>
		/// The cast requires the grandparent control to be a PortalModuleBase, otherwise it throws.
		/// Every Localization lookup in this control depends on it.
		/// </summary>
		private string LocalResourceFile
		{
			get { return ((DotNetNuke.Entities.Modules.PortalModuleBase)Parent.Parent).LocalResourceFile; }
		}

		/// <summary>
		/// Built only on full loads by SetupUIJavascript and emitted in OnPreRender. When it is
		/// null, no startup script is registered.
		/// </summary>
		protected StringBuilder JavaScript { get; set; }
		
		/// <summary>
		/// Reads -1 until BindData sets it. DotNetNuke's Null.NullInteger is -1, so Null.IsNull in
		/// cmdUpdate_Click treats an unset id as null.
		/// </summary>
		protected int DocumentID
		{
			get
			{
				if(ViewState["DId"] == null)
				{ 
					return -1;
				}
				else
				{ 
					return (int)ViewState["DId"];
				}
			}
			set
			{
				ViewState["DId"] = value;
			}
		}
		
		/// <summary>
		/// Set by BindData for the "EUM" action. cmdUpdate_Click also sets it from
		/// InsertDocumentModerate, so the mail sent afterwards refers to the new record.
		/// </summary>
		protected int DocumentModerateID
		{
			get
			{
				if(ViewState["DMId"] == null)
				{ 
					return -1;
				}
				else
				{ 
					return (int)ViewState["DMId"];
				}
			}
			set
			{
				ViewState["DMId"] = value;
			}
		}
		
		/// <summary>
		/// Folder of the loaded document, set by BindData. It keeps that folder in the dropdown
		/// whatever the permissions, locates the file on delete and is the grid folder used by
		/// HideDetailPane.
		/// </summary>
		protected int FolderID
		{
			get
			{
				if(ViewState["FId"] == null)
				{ 
					return -1;
				}
				else
				{ 
					return (int)ViewState["FId"];
				}
			}
			set
			{
				ViewState["FId"] = value;
			}
		}
		
		/// <summary>
		/// Unlike the other ids, this one defaults to 0 rather than -1 when it has not been set.
		/// </summary>
		public int PortalId
		{
			get
			{
				if(ViewState["PId"] == null)
				{ 
					return 0;
				}
				else
				{ 
					return (int)ViewState["PId"];
				}
			}
			set
			{
				ViewState["PId"] = value;
			}
		}
	
		public int ModuleId
		{
			get
			{
				if(ViewState["MId"] == null)
				{ 
					return -1;
				}
				else
				{ 
					return (int)ViewState["MId"];
				}
			}
			set
			{
				ViewState["MId"] = value;
			}
		}

		/// <summary>
		/// Together with a FolderIDRelativeRoot other than -1, this makes HideDetailPane rebind the
		/// grid on that root instead of on FolderID.
		/// </summary>
		public bool IsFlatView
		{
			get
			{
				if(ViewState["IsFV"] == null)
				{ 
					return false;
				}
				else
				{ 
					return (bool)ViewState["IsFV"];
				}
			}
		
			set
			{
				ViewState["IsFV"] = value;
			}
		}

		public int FolderIDRelativeRoot
		{
			get
			{
				if(ViewState["FIdRR"] == null)
				{ 
					return -1;
				}
				else
				{ 
					return (int)ViewState["FIdRR"];
				}
			}
			set
			{
				ViewState["FIdRR"] = value;
			}
		}

		/// <summary>
		/// Defaults to true. SetupUI shows cmdDocVerAdd only while this is true and the version
		/// controls are visible.
		/// </summary>
		public bool VersioningEnabled
		{
			get
			{
				if(ViewState["VE"] == null)
				{ 
					return true;
				}
				else
				{ 
					return (bool)ViewState["VE"];
				}
			}
			set
			{
				ViewState["VE"] = value;
			}
		}

		/// <summary>
		/// With AllowListModeToggle false, this limits category editing in SetupUI to user
		/// administrators and superusers.
		/// </summary>
		public bool IsFolderTree
		{
			get
			{
				if(ViewState["IsFT"] == null)
				{ 
					return false;
				}
				else
				{ 
					return (bool)ViewState["IsFT"];
				}
			}
			set
			{
				ViewState["IsFT"] = value;
			}
		}

		public bool AllowListModeToggle
		{
			get
			{
				if(ViewState["ALMT"] == null)
				{ 
					return true;
				}
				else
				{ 
					return (bool)ViewState["ALMT"];
				}
			}
			set
			{
				ViewState["ALMT"] = value;
			}
		}

		/// <summary>
		/// Together with IsEditModerated this picks the branch in update and delete. Folder not
		/// moderated: a regular record is edited in place. Both true: a regular record whose edit
		/// goes into a new moderate record. Folder moderated but edit not moderated: an existing
		/// moderate record is edited.
		/// </summary>
		public bool IsFolderModerated
		{
			get
			{
				if(ViewState["IFM"] == null)
				{ 
					return false;
				}
				else
				{ 
					return (bool)ViewState["IFM"];
				}
			}
			set
			{
				ViewState["IFM"] = value;
			}
		}
		
		/// <summary>
		/// For regular documents BindData sets this equal to IsFolderModerated. For "EUM" it is
		/// false.
		/// </summary>
		public bool IsEditModerated
		{
			get
			{
				if(ViewState["IEM"] == null)
				{ 
					return false;
				}
				else
				{ 
					return (bool)ViewState["IEM"];
				}
			}
			set
			{
				ViewState["IEM"] = value;
			}
		}
		#endregion
		#region Solution Specific
		
		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
			// Runs only on full page loads, because callback responses do not carry client script
			// blocks. It registers the pane globals, the wysiwyg editor include and the editor's
			// directory globals.
			if (!Manager.IsCallBack && JavaScript != null )
			{
				Page.ClientScript.RegisterStartupScript(GetType(), "EditDocument" , JavaScript.ToString());
				
				Page.ClientScript.RegisterClientScriptBlock(GetType(), "EditDocument2" , "<script language=\"JavaScript\" type=\"text/javascript\" src=\"" + ResolveUrl("Components/HTMLEditor/openwysiwyg/wysiwyg.js") + "\"></script>");
				string sJS = "<script language=\"javascript\">";
				sJS += "_dorvatorImagesDir = '" + ResolveUrl("Components/HTMLEditor/openwysiwyg/") + "icons/';";
				sJS += "_dorvatorCssDir = '" + ResolveUrl("Components/HTMLEditor/openwysiwyg/") + "styles/';";
				sJS += "_dorvatorPopupsDir = '" + ResolveUrl("Components/HTMLEditor/openwysiwyg/") + "popups/';";
				sJS += "_dorvatorWysiwygHeight = 150;";
				sJS += "</script>";
				Page.ClientScript.RegisterStartupScript(GetType(), "htmlEditor2", sJS);}
		}
		
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			try
			{
				// Registering with the Anthem Manager lets the [Method] callbacks and the control
				// events reach this instance.
				Manager.Register(this);
				
				// The panel is hidden on every load. Only a callback that calls SetupIsCallback
				// makes it visible again.
				SetupUIFirstLoad(false);
			
				if (!Manager.IsCallBack)
				{
					SetupUIJavascript();
				}
			}
			catch (Exception exc) //Module failed to load
			{
				DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(this, exc);
			}
		}

		/// <summary>
		/// Each callback handler that changes the form calls this first. It renders the panel,
		/// marks its controls for refresh in the callback response and re-applies the localized
		/// text and the flag-dependent visibility.
		/// </summary>
		private void SetupIsCallback()
		{
			SetupUIFirstLoad(true);
			SetupUICallbacks();
			SetupUI();

			//Initialize the IsFirstCallback flag when one callback is called.
			//This is the default initialize behaviour for a calback function,
			//for the cases we are not using this flag. 
			if(IsFirstCallback)
			{
				IsFirstCallback = false;
			}
		}

		/// <summary>
		/// Visibility, ViewState and callback refresh of the whole panel are switched together by
		/// the one flag.
		/// </summary>
		private void SetupUIFirstLoad(bool bStatus)
		{
			pnlDL.Visible = bStatus;
			pnlDL.EnableViewState = bStatus;
			pnlDL.UpdateAfterCallBack = bStatus;
		}
		
		private void SetupUIJavascript()
		{
			StringBuilder sJavaScript = new StringBuilder();
			
			sJavaScript.Append("<script language=\"javascript\">");
			
			// Exposes this control's client id to client script, which is how the client can reach
			// this control's [Method] functions.
			sJavaScript.Append("var g_sEditDocumentClientId = '" + ClientID + "';");
			
			//Pane 4 is the EditDocumentPane
			sJavaScript.Append("g_oDetailPanes[3]='" + divEditDocument.ClientID + "';");
			sJavaScript.Append("</script>");
			JavaScript = sJavaScript;
		}		

		/// <summary>
		/// UpdateAfterCallBack makes Anthem re-render these controls in the callback response, so
		/// values set on the server reach the page.
		/// </summary>
		private void SetupUICallbacks()
		{
			txtDocumentName.UpdateAfterCallBack = true;
			txtDocumentDescription.UpdateAfterCallBack = true;
			cboDocumentFolder.UpdateAfterCallBack = true;
			clbDocumentCategories.UpdateAfterCallBack = true;
			calDocumentDateExpiration.UpdateAfterCallBack = true;
			cmdDelete.UpdateAfterCallBack = true;
			cmdUpdate.UpdateAfterCallBack = true;
			cmdCancel.UpdateAfterCallBack = true;
			lblExpirationDateCleared.UpdateAfterCallBack = true;
			cmdClearExpirationDate.UpdateAfterCallBack = true;
	
		}

		private void SetupUI()
		{
			
			string sConfirm;

			#region Labels

			// The native confirm guards the delete. Only when the user accepts does the script
			// fire the Anthem callback for cmdDelete itself; otherwise it returns false and the
			// click is cancelled. The localized text sits inside a single-quoted script literal.
			sConfirm = "	if ( confirm('" + Localization.GetString("deleteDocConfirm", LocalResourceFile) + "') ){";
			sConfirm += "				Anthem_FireCallBackEvent(this,event,'" + cmdDelete.ClientID + "','',true,'','','',true,null,null,null,true,true);";
			sConfirm += "		} else{";
			sConfirm += "			return false";
			sConfirm += "		}";

			// Removing the attribute before adding it keeps repeated callbacks from stacking
			// handlers on the button.
			cmdDelete.Attributes.Remove("onclick");
			cmdDelete.Attributes.Add("onclick", sConfirm);

			DocumentName.Text				=  Localization.GetString("DocumentName", LocalResourceFile);
			DocumentNameHelp.Text			=  Localization.GetString("DocumentNameHelp", LocalResourceFile);
			DocumentDescription.Text		=  Localization.GetString("DocumentDescription", LocalResourceFile);
			DocumentDescriptionHelp.Text	=  Localization.GetString("DocumentDescriptionHelp", LocalResourceFile);
			DocumentFolder.Text				=  Localization.GetString("DocumentFolder", LocalResourceFile);
			DocumentFolderHelp.Text			=  Localization.GetString("DocumentFolderHelp", LocalResourceFile);
			DocumentCategories.Text			=  Localization.GetString("DocumentCategories", LocalResourceFile);
			DocumentCategoriesHelp.Text		=  Localization.GetString("DocumentCategoriesHelp", LocalResourceFile);
			DocumentDateExpiration.Text		=  Localization.GetString("DocumentDateExpiration", LocalResourceFile);
			DocumentDateExpirationHelp.Text	=  Localization.GetString("DocumentDateExpirationHelp", LocalResourceFile);
			cmdClearExpirationDate.Text		=  Localization.GetString("cmdClearExpirationDate.Text", LocalResourceFile);
			lblExpirationDateCleared.Text	=  Localization.GetString("lblExpirationDateCleared.Text", LocalResourceFile);
			lblExpirationDateCleared.Visible = false;

			// The version controls are shown only when a regular document record is being edited.
			// They are hidden when an existing moderate record is being edited.
			if(!IsFolderModerated || (IsFolderModerated && IsEditModerated))
			{
				DocumentVersions.Text			=  Localization.GetString("DocumentVersions", LocalResourceFile);
				DocumentVersionsHelp.Text		=  Localization.GetString("DocumentVersionsHelp", LocalResourceFile);
				cmdDocVerView.ImageUrl			=  ResolveUrl(Localization.GetString("cmdDocVerView.ImageUrl", LocalResourceFile));
				cmdDocVerView.AlternateText		=  Localization.GetString("cmdDocVerView.AlternateText", LocalResourceFile);
				if (VersioningEnabled)
				{
					cmdDocVerAdd.Visible			=  true;
					cmdDocVerAdd.ImageUrl			=  ResolveUrl(Localization.GetString("cmdDocVerAdd.ImageUrl", LocalResourceFile));
					cmdDocVerAdd.AlternateText		=  Localization.GetString("cmdDocVerAdd.AlternateText", LocalResourceFile);
				}
				else
				{
					cmdDocVerAdd.Visible		=  false;
				}
			}
			else
			{
				DocumentVersions.Visible  = false;
				DocumentVersionsHelp.Visible  = false;
				cmdDocVerView.Visible  = false;
				cmdDocVerAdd.Visible  = false;
			}
			
			DocumentUploaded.Text			=  Localization.GetString("DocumentUploaded", LocalResourceFile);
			DocumentUploadedHelp.Text		=  Localization.GetString("DocumentUploadedHelp", LocalResourceFile);
			DocumentModified.Text			=  Localization.GetString("DocumentModified", LocalResourceFile);
			DocumentModifiedHelp.Text		=  Localization.GetString("DocumentModifiedHelp", LocalResourceFile);
	
			//if category cascade setting is toggled, then only admin fun users and site owner can change categories on docs
			if(!AllowListModeToggle && IsFolderTree)
			{
				if (!PortalSecurity.IsInRole(Security.UserAdministratorRoleName) && !Security.UserIsSuperUser)
				{
					clbDocumentCategories.Enabled = false;
				}
			}
			else //allow everybody to check or uncheck doc's categories
			{
				clbDocumentCategories.Enabled = true;
			}

			string sOnclick = "";
			lblTitleFileEdition.Text		=  Localization.GetString("lblTitleFileEdition", LocalResourceFile);
			lblTitleModerate.Visible = false;
			
			// In a moderated folder, Update first asks for confirmation, and a refusal returns
			// false before the callback is sent.
			if(IsFolderModerated)
			{
				sOnclick  = "	if (!confirm('" + Localization.GetString("updateDocConfirm", LocalResourceFile) + "') ){";
				sOnclick += "				return false;";
				sOnclick += "		}";
				cmdUpdate.Attributes.Remove("onclick");
				cmdUpdate.Attributes.Add("onclick", sOnclick);
				lblTitleModerate.Visible		=  true;
				lblTitleModerate.Text		=  Localization.GetString("lblTitleModerate", LocalResourceFile);
			}
			
			// On IE the editor sync call is appended to any confirm script, so both run in order
			// before the postback. The wysiwyg editor is then attached to the description box
			// through a callback-safe startup script.
			if (Request.Browser.Browser == "IE")
			{
				sOnclick = sOnclick + "updateTextArea('" + txtDocumentDescription.ClientID + "');";
				cmdUpdate.Attributes.Remove("onclick");
				cmdUpdate.Attributes.Add("onclick", sOnclick);

				sConfirm = "<script type=\"text/javascript\">initialize_wysiwyg();";
				sConfirm += "generate_wysiwyg('" + txtDocumentDescription.ClientID + "');</script>";
				Manager.RegisterStartupScript("htmlEditor", sConfirm);
			}

			#endregion
		}

		#endregion		
		#region Event Handlers - calDocumentDateExpiration
		
		protected void calDocumentDateExpiration_VisibleMonthChanged(object sender, System.Web.UI.WebControls.MonthChangedEventArgs e)
		{
	
			// Changing the calendar month is a callback, so the panel must be rendered again.
			SetupIsCallback();
		}
				
		protected void calDocumentDateExpiration_SelectionChanged(object sender, System.EventArgs e)
		{
			
			SetupIsCallback();
			// Once a date is picked there is something to clear, so the clear button appears.
			cmdClearExpirationDate.Visible = true;
			
		}
		
		#endregion
		#region Event Handlers - cmdClearExpirationDate
		protected void cmdClearExpirationDate_Click(object sender, System.EventArgs e)
		{
			SetupIsCallback();
			
			cmdClearExpirationDate.Visible = false;
			// DateTime.MinValue stands for no expiration date. BindData hides the clear button
			// when it sees this value, and cmdUpdate_Click passes it on unchanged.
			calDocumentDateExpiration.SelectedDate = DateTime.MinValue;
			lblExpirationDateCleared.Visible = true;
		}
		#endregion

		#region Event Handlers - cmdUpdate
		
		/// <summary>
		/// Reads the form, writes the change to the regular or the moderate store, moves or copies
		/// the file when the folder or name changed, restores the old values if the file step
		/// fails, and finally sends notification mail.
		/// </summary>
		protected void cmdUpdate_Click(object sender, System.EventArgs e)
		{
			SetupIsCallback();

			if (Page.IsValid)
			{
				HideDetailPane();
				DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();
				// The values of the selected categories are joined with commas, and the trailing
				// comma is trimmed off. For example, selected 3 and 7 give "3,7," and then "3,7";
				// with nothing selected the result is an empty string.
				string sCategories = clbDocumentCategories.Items.Cast<System.Web.UI.WebControls.ListItem>().Where(oListItem => oListItem.Selected).Aggregate(string.Empty, (current, oListItem) => current + oListItem.Value + ",");
				sCategories = sCategories.Trim(',');

				// The update proceeds when either a regular id or a moderate id has been set by
				// BindData.
				if (!Null.IsNull(DocumentID) || !Null.IsNull(DocumentModerateID))
				{
					
					// The old categories are captured before any write, so the rollback below can
					// restore them.
					ArrayList oCategoriesOld = oDocumentLibraryController.SelectCategoryByDocumentId(DocumentID);
					DocumentLibraryInfoDocument oDocument;
					
					if(!IsFolderModerated || (IsFolderModerated && IsEditModerated))
					{
						oDocument = oDocumentLibraryController.SelectDocument(DocumentID, Security.UserId);
					}
					else
					{
						oDocument = oDocumentLibraryController.SelectDocumentModerate(DocumentModerateID);
					}
					
					// Computed only when the target folder or the name changed. The name
					// comparison ignores case and surrounding spaces, so "Report.PDF" against "
					// report.pdf " counts as unchanged. It tells whether the target folder is
					// moderated.
					bool bIsFolderModerated = false;

					if (int.Parse(cboDocumentFolder.SelectedValue) != oDocument.FolderId || 
						oDocument.DocumentName.ToLower().Trim() != txtDocumentName.Text.ToLower().Trim())
					{
						DocumentLibraryInfoFolder oFolder = oDocumentLibraryController.SelectFolder(int.Parse(cboDocumentFolder.SelectedValue), Security.UserId);
						bIsFolderModerated = oDocumentLibraryController.SelectFolderModerate(oFolder.FolderId, PortalId);
					}

					try
					{	
						// There are four branches. An unmoderated source moving into a moderated
						// target submits a new moderate record that keeps the uploader's details.
						// An unmoderated move or edit updates in place and records the current
						// user as the modifier. A moderated folder with edit moderation submits a
						// new moderate record. Otherwise the existing moderate record is updated
						// and keeps its status.
						if (!IsFolderModerated)
						{
							if (bIsFolderModerated)
							{
								DocumentModerateID = oDocumentLibraryController.InsertDocumentModerate(DocumentID,
								int.Parse(cboDocumentFolder.SelectedValue), 
								txtDocumentName.Text.Trim(), 
								Security.GetFileNameInternal(txtDocumentName.Text.Trim()),
								txtDocumentDescription.Text, 
								oDocument.DocumentSize, 
								sCategories, 
								oDocument.DORVATORUserId_Uploaded, 
								oDocument.DORVATORUserName_Uploaded,
								oDocument.DORVATORUserFullName_Uploaded, 
								Security.DocumentModerateStatus.Submitted,
								calDocumentDateExpiration.SelectedDate);
							}
							else
							{
								oDocumentLibraryController.UpdateDocument(DocumentID, 
								int.Parse(cboDocumentFolder.SelectedValue), 
								txtDocumentName.Text.Trim(), 
								Security.GetFileNameInternal(txtDocumentName.Text.Trim()),
								txtDocumentDescription.Text, sCategories, 
								Security.UserId, 
								Security.UserName,
								Security.UserFullName,
								calDocumentDateExpiration.SelectedDate);
							}
						}
						else 
						{
							
							if(IsEditModerated) //IsFolderModerated && IsEditModerated
							{
								DocumentModerateID = oDocumentLibraryController.InsertDocumentModerate(DocumentID,
								int.Parse(cboDocumentFolder.SelectedValue), 
								txtDocumentName.Text.Trim(), 
								Security.GetFileNameInternal(txtDocumentName.Text.Trim()),
								txtDocumentDescription.Text, 
								oDocument.DocumentSize, 
								sCategories, 
								oDocument.DORVATORUserId_Uploaded, 
								oDocument.DORVATORUserName_Uploaded,
								oDocument.DORVATORUserFullName_Uploaded, 
								Security.DocumentModerateStatus.Submitted,
								calDocumentDateExpiration.SelectedDate);
							}
							else //IsFolderModerated && !IsEditModerated
							{
								oDocumentLibraryController.UpdateDocumentModerate(DocumentModerateID,
								int.Parse(cboDocumentFolder.SelectedValue),	
								txtDocumentName.Text.Trim(), 
								Security.GetFileNameInternal(txtDocumentName.Text.Trim()),
								txtDocumentDescription.Text, 
								sCategories, 
								Security.UserId, 
								Security.UserName,
								Security.UserFullName,
								oDocument.DocumentModerateStatus,
								calDocumentDateExpiration.SelectedDate);
							}
						}
	
					}
					catch (Exception ex)
					{
						// The message passes through GetHtmlSafeText before it goes into the
						// client script. Returning here skips the file step and the mails.
						Manager.AddScriptForClientSideEval("showErrorStatus('" + Security.GetHtmlSafeText(Localization.GetString("errorUpdate", LocalResourceFile) + ex.Message) + "');");
						return;
					}

					//save the file
					try
					{
						//Move the file to another folder only if one of these conditions are cumplled:
						// - The document folder is moved
						// - The document name is changed
						if (int.Parse(cboDocumentFolder.SelectedValue) != oDocument.FolderId || 
							oDocument.DocumentName.ToLower().Trim() != txtDocumentName.Text.ToLower().Trim())
						{
							// Regular files sit under GetFolderPath joined with a backslash.
							// Moderate files sit directly under ModerateFolderPath with no
							// separator added.
							string sFilePathSource;
							string sFilePathTarget;
							
							if (!IsFolderModerated)
							{
								if (bIsFolderModerated)
								{
									sFilePathSource = Security.GetFolderPath(oDocument.FolderId) + "\\" + oDocument.DocumentNameInternal;
									sFilePathTarget = Security.ModerateFolderPath + Security.GetFileNameInternal(txtDocumentName.Text.Trim());
									// Copying with overwrite leaves the regular file in place
									// while the submitted change waits as a moderate record.
									File.Copy(sFilePathSource, sFilePathTarget, true);
								}
								else //folder is not moderated
								{
									sFilePathSource = Security.GetFolderPath(oDocument.FolderId) + "\\" + oDocument.DocumentNameInternal;
									sFilePathTarget = Security.GetFolderPath(int.Parse(cboDocumentFolder.SelectedValue)) + "\\" + Security.GetFileNameInternal(txtDocumentName.Text.Trim());	
									// File.Move throws if the target already exists, and that case
									// ends in the rollback below.
									File.Move(sFilePathSource, sFilePathTarget);
								}
							}	
							else //IsFolderModerated = true
							{
								if (IsEditModerated) //IsFolderModerated && IsEditModerated
								{
									sFilePathSource = Security.GetFolderPath(oDocument.FolderId) + "\\" + oDocument.DocumentNameInternal;
									sFilePathTarget = Security.ModerateFolderPath + Security.GetFileNameInternal(txtDocumentName.Text.Trim());
									File.Copy(sFilePathSource, sFilePathTarget, true);
									
								}
								else //IsFolderModerated = true && IsEditModerated = false
								{
									sFilePathSource = Security.ModerateFolderPath + oDocument.DocumentNameInternal;
									sFilePathTarget = Security.ModerateFolderPath + Security.GetFileNameInternal(txtDocumentName.Text.Trim());
									// The rename stays inside the moderate folder, because the
									// record being edited is itself a moderate one.
									File.Move(sFilePathSource, sFilePathTarget);	
								}
							}
						}
					}
					catch (Exception ex)
					{
						//return of the database update when the file cannot be uploaded
						string sCategoryIDs = (from DocumentLibraryInfoCategory oCategory in oCategoriesOld.Cast<DocumentLibraryInfoCategory>() select oCategory.CategoryId.ToString()).Aggregate(string.Empty, (current, sCategoryID) => current + sCategoryID + ",");
						sCategoryIDs = sCategoryIDs.Trim(',');

						if (!IsFolderModerated)
						{
							oDocumentLibraryController.UpdateDocument(DocumentID,
							oDocument.FolderId,
							oDocument.DocumentName, 
							oDocument.DocumentNameInternal,
							oDocument.DocumentDescription,
							sCategoryIDs, 
							oDocument.DORVATORUserId_Modified, 
							oDocument.DORVATORUserName_Modified,
							oDocument.DORVATORUserFullName_Modified,							
							oDocument.DocumentDate_Expiration);
						}
						else
						{
							// An edit that created a new moderate record is undone by deleting
							// that record, not by updating it.
							if(IsEditModerated) //IsEditModerated && IsFolderModerated)
							{	
								oDocumentLibraryController.DeleteDocumentModerate(DocumentModerateID);
							}
							else //IsFolderModerated && !IsEditModerated)
							{
								oDocumentLibraryController.UpdateDocumentModerate(DocumentModerateID,
								oDocument.FolderId,
								oDocument.DocumentName, 
								oDocument.DocumentNameInternal,
								oDocument.DocumentDescription,
								sCategoryIDs, 
								oDocument.DORVATORUserId_Modified, 
								oDocument.DORVATORUserName_Modified,
								oDocument.DORVATORUserFullName_Modified,		
								oDocument.DocumentModerateStatus,
								oDocument.DocumentDate_Expiration);
							}
							
						}

						Manager.AddScriptForClientSideEval("showErrorStatus('" + Security.GetHtmlSafeText(Localization.GetString("errorUpdate", LocalResourceFile) + ex.Message) + "');");
						return;
					}

					//Send Mails
					try
					{
						// When a moderate record was created or edited, moderators are mailed
						// about DocumentModerateID. Otherwise a track mail is sent, unless the
						// TRACK flag shows that BindData already sent one for "EU". In that case
						// the flag is removed, so the next update mails again.
						if(IsEditModerated || bIsFolderModerated)
						{
							Security.SendModerateMail(DocumentModerateID,
							PortalId, 
							Localization.GetString("moderateSubject.Text", LocalResourceFile),
							Localization.GetString("moderateBody.Text", LocalResourceFile), true);
						}
						else if (ViewState["TRACK"] == null)
						{
							Security.SendTrackMail(DocumentID, Localization.GetString("trackSubject.Text", LocalResourceFile), Localization.GetString("trackBody.Text", LocalResourceFile));
						}
						else
						{
							ViewState.Remove("TRACK");
						}
						
					}
					catch {}//should never happend every mail should be inside a try catch so failure of one mail should not interrupt the others
					
		
				}

			}
		}

		#endregion
		#region Event Handlers - cmdDelete

		/// <summary>
		/// The pane is closed first, so the grid is asked to rebind whatever the outcome. The
		/// record is loaded before deletion so that its file name and fields are still available
		/// for the file step and the rollback.
		/// </summary>
		protected void cmdDelete_Click(System.Object sender, System.EventArgs e)
		{
			HideDetailPane();
			SetupIsCallback();

			DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();

			DocumentLibraryInfoDocument oDocument;
			if(!IsFolderModerated || (IsFolderModerated && IsEditModerated))
			{
				oDocument = oDocumentLibraryController.SelectDocument(DocumentID, Security.UserId);
			}
			else
			{
				oDocument = oDocumentLibraryController.SelectDocumentModerate(DocumentModerateID);
			}
			
			ArrayList oCategories = oDocumentLibraryController.SelectCategoryByDocumentId(DocumentID);
			ArrayList oDocumentVersions = null;

			try
			{
				if(!IsFolderModerated || (IsFolderModerated && IsEditModerated))
				{
					// Versions must be read before DeleteDocument, because their file names are
					// needed later to remove the version files.
					oDocumentVersions = oDocumentLibraryController.SelectDocumentVersionByDocumentId(DocumentID);
					oDocumentLibraryController.DeleteDocument(DocumentID);

				}
				else
				{
					oDocumentLibraryController.DeleteDocumentModerate(DocumentModerateID);
				}

				
			}
			catch (Exception ex)
			{
				// A database failure stops here, before any file is touched.
				Manager.AddScriptForClientSideEval("showErrorStatus('" + Security.GetHtmlSafeText(Localization.GetString("errorDelete", LocalResourceFile) + ex.Message) + "');");
				return;
			}

			string sPathFolder;
			string sFilePath;
			
			// The folder path for regular documents comes from FolderID as set by BindData, not
			// from the loaded record's FolderId.
			if(!IsFolderModerated || (IsFolderModerated && IsEditModerated))
			{
				sPathFolder = Security.GetFolderPath(FolderID);
				sFilePath = sPathFolder + "\\" + oDocument.DocumentNameInternal;
			}
			else
			{
				sPathFolder = Security.ModerateFolderPath;
				sFilePath = sPathFolder + oDocument.DocumentNameInternal;
			}

			try
			{
				// A missing file is skipped, and the delete still counts as successful.
				if (File.Exists(sFilePath))
				{
					File.Delete(sFilePath);
				}

				if(!IsFolderModerated || (IsFolderModerated && IsEditModerated))
				{
					if (oDocumentVersions != null)
					{
						//Delete versions
						foreach (DocumentLibraryInfoDocument oDocumentVersion in oDocumentVersions)
						{
							// Each version file is deleted on its own. A failure is only logged
							// and does not trigger the rollback.
							if (File.Exists(Security.VersioningFolderPath + "\\" + oDocumentVersion.DocumentNameInternal))
							{
								try
								{
									File.Delete(Security.VersioningFolderPath + "\\" + oDocumentVersion.DocumentNameInternal);
								}
								catch(Exception ex)
								{
									DotNetNuke.Instrumentation.DorvatorLog.Error(ex);
								}
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				//return of the database update when the file cannot be erased
				string sCategoryIDs = (from DocumentLibraryInfoCategory oCategory in oCategories select oCategory.CategoryId + ",").Aggregate(string.Empty, (current, sCategoryID) => current + sCategoryID);
				// The rollback writes the record back with InsertDocument or
				// InsertDocumentModerate, using the category ids gathered before the delete.
				sCategoryIDs = sCategoryIDs.Trim(',');

				if(!IsFolderModerated || (IsFolderModerated && IsEditModerated))
				{
					oDocumentLibraryController.InsertDocument(oDocument.FolderId, 
						oDocument.DocumentName, 
						oDocument.DocumentNameInternal,
						oDocument.DocumentDescription, 
						oDocument.DocumentSize, 
						sCategoryIDs, 
						oDocument.DORVATORUserId_Uploaded, 
						oDocument.DORVATORUserName_Uploaded,
						oDocument.DORVATORUserFullName_Uploaded, 
						oDocument.DocumentDate_Expiration);
				}
				else
				{
						oDocumentLibraryController.InsertDocumentModerate(int.MinValue, 
						oDocument.FolderId, 
						oDocument.DocumentName, 
						oDocument.DocumentNameInternal,
						oDocument.DocumentDescription, 
						oDocument.DocumentSize, 
						sCategoryIDs, 
						oDocument.DORVATORUserId_Uploaded, 
						oDocument.DORVATORUserName_Uploaded,
						oDocument.DORVATORUserFullName_Uploaded,
						oDocument.DocumentModerateStatus,
						oDocument.DocumentDate_Expiration);
				}
				Manager.AddScriptForClientSideEval("showErrorStatus('" + Security.GetHtmlSafeText(Localization.GetString("errorDelete", LocalResourceFile) + ex.Message) + "');");
			
			}
		}

		#endregion 
		#region Event Handlers - cmdCancel

		/// <summary>
		/// Nothing is saved. The handler only closes the pane and refreshes the panel.
		/// </summary>
		protected void cmdCancel_Click(object sender, System.EventArgs e)
		{
			HideDetailPane();
			SetupIsCallback();
		}

		#endregion 
		#region Event Handlers - cmdDocVer

		protected void cmdDocVerView_Click(object sender, System.Web.UI.ImageClickEventArgs e)
		{
			// Switches the client to pane 6 and binds the version control, found through the
			// client global g_sEditDocumentVersionClientId, to this document.
			Manager.AddScriptForClientSideEval("displayDetailPanes(6);" + 
			                                   "Anthem_InvokeControlMethod(g_sEditDocumentVersionClientId, 'BindData', [" + DocumentID + "], processCallback);");
		}
		
		protected void cmdDocVerAdd_Click(object sender, System.Web.UI.ImageClickEventArgs e)
		{
			DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();
			// A version is saved only when the regular document is found. The current file path is
			// built from the folder's FolderPath and the internal file name.
			DocumentLibraryInfoDocument oDocument = oDocumentLibraryController.SelectDocument(DocumentID, Security.UserId);

			if (oDocument != null)
			{
				//Save Document Version
				DocumentLibraryInfoFolder oFolder = oDocumentLibraryController.SelectFolder(oDocument.FolderId, Security.UserId);
				string sPathFolder = oFolder.FolderPath;

				string sFilePathOld = sPathFolder + "\\" + oDocument.DocumentNameInternal;
				Security.SaveVersion(oDocument.FolderId, oDocument.DocumentName, sFilePathOld, ModuleId);

				Manager.AddScriptForClientSideEval("displayDetailPanes(6);" + 
				                                   "Anthem_InvokeControlMethod(g_sEditDocumentVersionClientId, 'BindData', [" + DocumentID + "], processCallback);");
			}
			
		}

		#endregion
		#region Call Back Functions
		
		[Method]
		public void SendTrackMails(string sDocumentsIds)
		{
			// The ids arrive pipe-separated, so "12|15" becomes ["12","15"], and they are passed
			// on as strings.
			string[] aDocumentsIds = sDocumentsIds.Split('|');

			Security.SendTrackMail(aDocumentsIds, Localization.GetString("trackSubject.Text", LocalResourceFile), Localization.GetString("trackBody.Text", LocalResourceFile));
		}
		
		
		/// <summary>
		/// The action codes work as follows. "A" loads no record, relabels Update with cmdNext.Text
		/// and hides Delete. "EU" and "EUM" hide Delete, relabel Cancel with cmdFinish.Text and
		/// send a track or moderate mail right away. Any other code edits with Delete shown. For
		/// "EUM" the id is a moderate id.
		/// </summary>
		[Method]
		public void BindData(int iDocumentId, string sActionType)
		{
			DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();

			// Even for "A" the given id is stored as DocumentID.
			if(sActionType != "EUM")
			{
				DocumentID = iDocumentId;
			}
			else
			{
				DocumentModerateID = iDocumentId;
			}

			DocumentLibraryInfoDocument oDocument = null;
				
			if(sActionType != "A")
			{
				if(sActionType != "EUM")
				{
					oDocument = oDocumentLibraryController.SelectDocument(DocumentID, Security.UserId);
					
					// Both flags come from the document's folder. If a pending moderate copy
					// exists whose status is not Rejected, Update and Delete are disabled.
					bool bIsFolderModerated = oDocumentLibraryController.SelectFolderModerate(oDocument.FolderId, PortalId);
					IsFolderModerated = bIsFolderModerated;
					IsEditModerated = bIsFolderModerated;

					if (IsFolderModerated)
					{
						DocumentLibraryInfoDocument oDocumentModerated = oDocumentLibraryController.SelectDocumentModerateByDocumentId(DocumentID);

						if ( oDocumentModerated != null)
						{
							if (oDocumentModerated.DocumentModerateStatus != Security.DocumentModerateStatus.Rejected)
							{
								cmdUpdate.Enabled = false;
								cmdDelete.Enabled = false;
							}
						}
					}
				}
				else
				{
					oDocument = oDocumentLibraryController.SelectDocumentModerate(DocumentModerateID);
					IsFolderModerated = true;
					IsEditModerated = false;
					
				}
			}
			
			// This must run after the flags are set, because SetupUI reads them to show or hide
			// the version and confirm controls.
			SetupIsCallback();

			//using css styling
			cboDocumentFolder.Enabled = true;
			txtDocumentName.Enabled = true;
			txtDocumentDescription.Enabled = true;
			if (sActionType == "A")
			{
				cmdUpdate.Text = Localization.GetString("cmdNext.Text", LocalResourceFile);
				cmdDelete.Visible = false;
			}
			else
			{
				if (sActionType == "EU" || sActionType == "EUM")
				{
					cmdUpdate.Text = Localization.GetString("cmdUpdate.Text", LocalResourceFile);
					cmdCancel.Text = Localization.GetString("cmdFinish.Text", LocalResourceFile);

					cmdDelete.Visible = false;
					if(sActionType == "EU")
					{
						if (ViewState["TRACK"] == null)
						{
							// The flag tells the next cmdUpdate_Click that a track mail was
							// already sent here.
							ViewState.Add("TRACK", 1);
						}
						Security.SendTrackMail(iDocumentId, Localization.GetString("trackSubject.Text", LocalResourceFile), Localization.GetString("trackBody.Text", LocalResourceFile));
					}
					else if (sActionType == "EUM")
					{
						Security.SendModerateMail(iDocumentId, PortalId, Localization.GetString("moderateSubject.Text", LocalResourceFile),Localization.GetString("moderateBody.Text", LocalResourceFile), true);
					}
				}
				else
				{
					cmdUpdate.Text = Localization.GetString("cmdUpdate.Text", LocalResourceFile);
					cmdDelete.Visible = true;
				}
			}
			
			
			if (sActionType != "A")
			{
				if (oDocument != null)
				{
					FolderID = oDocument.FolderId;
					txtDocumentName.Text = oDocument.DocumentName;
					txtDocumentDescription.Text = oDocument.DocumentDescription;

					lblDocDateUp.Text = oDocument.DocumentDate_UploadedFormatted;
					lblDocUsrNmUp.Text = oDocument.DORVATORUserName_Uploaded;
					lblDocUsrFlNmUp.Text = oDocument.DORVATORUserFullName_Uploaded;
					lblDocDateMod.Text = oDocument.DocumentDate_ModifiedFormatted;
					lblDocUsrNmMod.Text = oDocument.DORVATORUserName_Modified;
					lblDocUsrFlNmMod.Text = oDocument.DORVATORUserFullName_Modified;

					calDocumentDateExpiration.SelectedDate = oDocument.DocumentDate_Expiration;
				}
				
				// With no expiration date set there is nothing to clear, so the clear button is
				// hidden.
				if(calDocumentDateExpiration.SelectedDate == DateTime.MinValue)
				{
					cmdClearExpirationDate.Visible = false;
				}
			}


			// Folders

			ArrayList oFolders = oDocumentLibraryController.SelectFolderAll(true, PortalId);
			// Each level above 1 adds a "... " prefix, so a level 3 folder shows as "... ...
			// Name". The document's current folder is always listed. Other folders need the
			// "adddoc" permission.
			ArrayList oFolders2 = new ArrayList();
			foreach (DocumentLibraryInfoFolder oFolder in oFolders)
			{
				//Padding Level
				string sPadding = "";
				for (int i = 1; i < oFolder.FolderLevel; i++)
				{
					sPadding += "... ";
				}
				oFolder.FolderName = sPadding + oFolder.FolderName;

				if(oFolder.FolderId == FolderID)
				{
					oFolders2.Add(oFolder);
				}
				else
				{
					Hashtable oFolderPermissions = Security.GetUserFolderSecurity(oFolder.FolderId);
					if (oFolderPermissions != null)
					{
						if ((bool)oFolderPermissions["adddoc"])
						{
							oFolders2.Add(oFolder);
						}
					}
				}
			}

			cboDocumentFolder.DataSource = oFolders2;
			cboDocumentFolder.DataBind();
			
			if (sActionType != "A")
			{
				try
				{
					if (oDocument != null)
					{
						// The folder is selected only if it survived the permission filter.
						if(cboDocumentFolder.Items.FindByValue(oDocument.FolderId.ToString()) != null)
						{
							cboDocumentFolder.SelectedValue = oDocument.FolderId.ToString();
						}
					}
				}
				catch (Exception exc) //control failure
				{
					Instrumentation.DorvatorLog.Error(exc);
				}
			}		
			
			//Categories
			ArrayList oCategories = oDocumentLibraryController.SelectCategoryAll(true, PortalId);
			// Only categories with the "view" permission are listed, indented by level the same
			// way as the folders.
			ArrayList oCategories2 = new ArrayList();
			foreach (DocumentLibraryInfoCategory oCategory in oCategories)
			{
				//Padding Level
				string sPadding = "";

				Hashtable oCategoryPermissions = Security.GetUserCategorySecurity(oCategory.CategoryId);
				if (oCategoryPermissions != null)
				{
					if ((bool)oCategoryPermissions["view"])
					{
						for (int i = 1; i < oCategory.CategoryLevel; i++)
						{
							sPadding += "... ";
						}
						oCategory.CategoryName = sPadding + oCategory.CategoryName;
						oCategories2.Add(oCategory);
					}
					
				}
			}

			clbDocumentCategories.DataSource = oCategories2;
			clbDocumentCategories.DataBind();
			
			
			if (sActionType != "A")
			{
				ArrayList oCategoriesForDoc;
				// The categories already on the record are checked, read from the moderate store
				// for "EUM". Categories the user cannot view are not in the list and stay
				// unchecked.
				if(sActionType != "EUM")
				{
					oCategoriesForDoc = oDocumentLibraryController.SelectCategoryByDocumentId(DocumentID);
				}
				else
				{
					oCategoriesForDoc = oDocumentLibraryController.SelectCategoryByDocumentModerateId(DocumentModerateID);
				}
				
				foreach (DocumentLibraryInfoCategory oCategory in oCategoriesForDoc)
				{
					try
					{
						if(clbDocumentCategories.Items.FindByValue(oCategory.CategoryId.ToString()) != null)
						{
							clbDocumentCategories.Items.FindByValue(oCategory.CategoryId.ToString()).Selected = true;
						}
					}
					catch (Exception exc) //control failure
					{
						Instrumentation.DorvatorLog.Error(exc);
					}
				}
			}	

			// Runs the client-side setup once the refreshed controls are in the page.
			Manager.AddScriptForClientSideEval("setUpDorvatorEditDocument();");
		}

		#endregion
		#region Solution Related
		/// <summary>
		/// Shows pane 0 and asks the document grid to rebind on the chosen folder. The true
		/// argument is passed through to the grid's BindDataAfterEdit method.
		/// </summary>
		private void HideDetailPane()
		{
			int iFolderId;
			if(IsFlatView && FolderIDRelativeRoot != -1)
			{
				iFolderId = FolderIDRelativeRoot;
			}
			else
			{
				iFolderId = FolderID;
			}
			
			Manager.AddScriptForClientSideEval("displayDetailPanes(0);" + 
			                                   "Anthem_InvokeControlMethod(g_sGridDocumentClientId, 'BindDataAfterEdit'," + 
			                                   "[" + iFolderId + ",true], " + 
			                                   "processCallback);");
		}
		#endregion
	}
}
