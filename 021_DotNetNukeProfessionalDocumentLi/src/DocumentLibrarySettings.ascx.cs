/*
 * Edits the document library module's settings, reading them into controls on the first request
 * and writing them back when the page saves. LoadSettings calls SetupUI, whose Setup methods each
 * fill one group of controls from tab-module settings (this placement only) or module settings,
 * falling back to defaults; on postbacks SetupUI only re-adds the stylesheet link and script
 * include, so posted control state survives and the event handlers just adjust what is enabled.
 * The root folder is tracked across postbacks in ViewState through RootFolderPrevious and
 * RootFolderCurrent, and sync, enable and save all compare the two. UpdateSettings writes
 * tab-module settings for this placement and module settings for every module of the same desktop
 * module in the portal. It can also rebuild the folder records, start a background sync thread,
 * rename files, rewrite web.config and copy style files before redirecting.
 */
#region "Usings"

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security.Principal;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Xml;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Content;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Instrumentation;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;

#endregion

namespace DotNetNuke.Professional.DocumentLibrary
{
	/// <summary>
	/// The ModuleSettings PortalModuleBase is used to edit the settings for a module.
	/// It is used whenever a user clicks on the 'Edit' link for a module that inherits from
	/// the ModuleSettingsBase.
	/// </summary>
	public class DocumentLibrarySettings : ModuleSettingsBase
	{
		#region "Controls"

		protected Panel pnError;
		protected Label lblError;
		protected UserControl plMode;
		protected DropDownList cboMode;
		protected UserControl plModeToggle;
		protected CheckBox chxModeToggle;
		protected UserControl plRestrictFolder;
		protected DropDownList cboRestrictFolder;
		protected UserControl plRestrictCategory;
		protected DropDownList cboRestrictCategory;
		protected UserControl plTreeStyle;
		protected DropDownList cboTreeStyle;
		protected UserControl plHideTree;
		protected CheckBox chxHideTree;
		protected UserControl plHorizontalScroll;
		protected CheckBox chxHorizontalScroll;
		protected UserControl plDisplayNavigation;
		protected CheckBox chxDisplayNavigation;
		protected UserControl plItemsPerPage;
		protected DropDownList cboItemsPerPage;
		protected UserControl plGridLayout;
		protected DropDownList ddlGridLayout;
		protected UserControl plThumbnailBackColor;
		protected TextBox txtThumbnailBackColor;
		protected Label lblSortBy;
		protected Label lblDisplay;
		protected Label lblSortByAsc;
		protected Label lblSortByDesc;
		protected Label lblDisplayLength;
		protected UserControl plDisplayDocumentName;
		protected HtmlInputRadioButton rdoSortByDocumentNameAsc;
		protected HtmlInputRadioButton rdoSortByDocumentNameDesc;
		protected TextBox txtDisplayLength;
		protected UserControl plDisplayDocumentIcon;
		protected CheckBox chxDisplayDocumentIcon;
		protected UserControl plDisplayDocumentDescription;
		protected CheckBox chxDisplayDocumentDescription;
		protected UserControl plDisplayDocumentSize;
		protected CheckBox chxDisplayDocumentSize;
		protected HtmlInputRadioButton rdoSortByDocumentSizeAsc;
		protected HtmlInputRadioButton rdoSortByDocumentSizeDesc;
		protected UserControl plDisplayDocumentUploaded;
		protected CheckBox chxDisplayDocumentUploaded;
		protected HtmlInputRadioButton rdoSortByDocumentUploadedAsc;
		protected HtmlInputRadioButton rdoSortByDocumentUploadedDesc;
		protected UserControl plDisplayDocumentModified;
		protected CheckBox chxDisplayDocumentModified;
		protected HtmlInputRadioButton rdoSortByDocumentModifiedAsc;
		protected HtmlInputRadioButton rdoSortByDocumentModifiedDesc;
		protected UserControl plRootFolderSync;
		protected ImageButton cmdRootFolderSync;
		protected HyperLink lnkRootFolderSyncLog;
		protected UserControl plRootFolder;
		protected RadioButtonList rdoRootFolderMode;
		protected DropDownList cboRootFolder;
		protected TextBox txtRootFolder;
		protected ImageButton cmdRootFolderEnable;
		protected UserControl plSecureFiles;
		protected CheckBox chxSecureFiles;
		protected UserControl plBigUploads;
		protected CheckBox chxBigUploads;
		protected UserControl plEnableWebDav;
		protected CheckBox chxEnableWebDav;
		protected ImageButton cmdEnableWebDavCheck;
		protected Label lblEnableWebDavCheck;
		protected UserControl plAllowedExtensionsAdd;
		protected RadioButtonList rblExtensions;
		protected Panel pnAllowedExtensions;
		protected Label lbExtensionsDisabled;
		protected Label lbExtensionsEnabled;
		protected ListBox lstDisabledExtensionsList;
		protected ImageButton btnExtensionsAllowAll;
		protected ImageButton btnExtensionsAllowSelected;
		protected ImageButton btnExtensionsBlockSelected;
		protected ImageButton btnExtensionsBlockAll;
		protected ListBox lstAllowedExtensionsList;
		protected Label lblAllowedExtensionsMessage;
		protected UserControl plConfirmDownload;
		protected CheckBox chxConfirmDownload;
		protected UserControl plDisplayMedia;
		protected CheckBox chxDisplayMedia;
		protected UserControl plBoxSize;
		protected DropDownList ddlBoxSize;
		protected UserControl plVersioningEnabled;
		protected CheckBox chxVersioningEnabled;
		protected UserControl plVersioningMaxNumber;
		protected TextBox txtVersioningMaxNumber;
		protected UserControl plDORVATORSearchEnabled;
		protected CheckBox chxDORVATORSearchEnabled;
		protected UserControl plStatsLogDays;
		protected TextBox txtStatsLogDays;
		protected UserControl plModuleStyle;
		protected DropDownList ddlModuleStyle;

		#endregion

		#region "Local Variables"

		/// <summary>
		/// Backing field for PortalRootFolderPath, filled on first read and reused for the rest of
		/// this request.
		/// </summary>
		private string _sPortalRootFolderPath;

		#endregion

		#region "Protected Properties"

		/// <summary>
		/// Set by SetupUI to the script include for js/utils.js and emitted by OnPreRender; stays
		/// null if SetupUI never ran in this request.
		/// </summary>
		protected StringBuilder JavaScript { get; set; }

		#endregion

		#region "Private Properties"

		// saved for history purposes
		private string RootFolderPrevious
		{
			// Returns the ViewState copy when there is one; otherwise it asks the controller for
			// the portal's root folder record. Only a non-empty path is cached, so while the
			// portal has no root path every read queries the database again and returns "".
			get
			{
				if (ViewState["RFP"] != null)
				{
					return ViewState["RFP"].ToString();
				}
				else
				{
					// initialize
					var dc= new DocumentLibraryController();
					var oDLIF = dc.SelectFolderRoot(PortalId);
					string sRootFolderPrevious = "";
					if (oDLIF != null)
					{
						sRootFolderPrevious = oDLIF.FolderPath;
						if (!String.IsNullOrEmpty(sRootFolderPrevious))
						{
							// Caching here is what later makes RootFolderPrevious stable across
							// postbacks even after the stored root changes on disk or in the
							// database.
							ViewState["RFP"] = sRootFolderPrevious;
						}
					}
					return sRootFolderPrevious;
				}
			}
			set { ViewState["RFP"] = value; }
		}

		// current, not saved
		private string RootFolderCurrent
		{
			// Same lookup and caching as RootFolderPrevious, under its own key. Both start from
			// the same database root, so they differ only after a handler assigns
			// RootFolderCurrent from the list or text box.
			get
			{
				if (ViewState["RFC"] != null)
				{
					return ViewState["RFC"].ToString();
				}
				else
				{
					// initialize
					var dc = new DocumentLibraryController();
					var oDLIF = dc.SelectFolderRoot(PortalId);
					string sRootFolderCurrent = "";
					if (oDLIF != null)
					{
						sRootFolderCurrent = oDLIF.FolderPath;
						if (!String.IsNullOrEmpty(sRootFolderCurrent))
						{
							ViewState["RFC"] = sRootFolderCurrent;
						}
					}
					return sRootFolderCurrent;
				}
			}
			set { ViewState["RFC"] = value; }
		}

		#endregion

		#region "Public Properties"

		/// <summary>
		/// Read on first use and cached in _sPortalRootFolderPath, so every caller within one
		/// request gets the same trimmed string.
		/// </summary>
		public string PortalRootFolderPath
		{
			// No trailing backslash, so it compares equal to the list values built
			// by GetRootFolderList.
			get { return _sPortalRootFolderPath ?? (_sPortalRootFolderPath = PortalSettings.HomeDirectoryMapPath.TrimEnd('\\')); }
		}

		/// <summary>
		/// Any index other than 1 counts as portal mode, including -1 when no radio item is
		/// selected, so an unrecognised saved mode behaves as "Portal".
		/// </summary>
		public bool RootFolderModePortal
		{
			// 0 - "Portal" - stores folder name only
			// 1 - "UNC Share" - stores fullname
			get { return rdoRootFolderMode.SelectedIndex != 1; }
		}

		/// <summary>
		/// Reflects the mode saved with the module, not the radio button, so the root folder setup
		/// can tell whether the stored path was written in portal form.
		/// </summary>
		public bool RootFolderModePortalPrevious
		{
			// saved for synchronization purposes
			get
			{
				// A stored "P" or "UNC" is matched ignoring case; a missing, empty or any other
				// value falls through to true.
				if (ModuleSettings["dl_RootFolderMode"] != null
					&& (string)ModuleSettings["dl_RootFolderMode"] != "")
				{
					string sRootFolderModePortalPrevious = ModuleSettings["dl_RootFolderMode"].ToString();
					if (sRootFolderModePortalPrevious.ToUpper() == "P")  // 0 - "Portal" - stores folder name only
					{
						return true;
					}
					else if (sRootFolderModePortalPrevious.ToUpper() == "UNC")  // 1 - "UNC Share" - stores fullname
					{
						return false;
					}
				}
				return true;
			}
		}

		#endregion
		
		#region "Event Handlers"

		/// <summary>
		/// The script registered here is whatever SetupUI last built in this request; every handler
		/// calls SetupUI first, so the include is emitted on postbacks too.
		/// </summary>
		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
			
			if (JavaScript != null)
			{
				Page.ClientScript.RegisterStartupScript(GetType(), "DocumentLibrarySettings", JavaScript.ToString());
			}
		}
		
		/// <summary>
		/// Entry point used by the framework to populate the form; failures never propagate but are
		/// shown in the error panel.
		/// </summary>
		public override void LoadSettings()
		{
			try
			{
				SetupUI();
			}
			catch (Exception exc)
			{
				//Module failed to load
				lblError.Text = exc.Message.Replace(Environment.NewLine, "");
				// Line breaks are stripped from the message before display, and the panel is made
				// visible only on failure.
				pnError.Visible = true;
			}
		}

		/// <summary>
		/// Order matters on the first request: the restrict lists exist before the mode toggle
		/// disables one of them, SetupHideTree runs after the toggle because it overrides it,
		/// SetupHorizontalScroll reads chxHideTree, and SetupRootFolder and SetupSecureFiles run
		/// before SetupEnableWebDav, which reads the root mode and the secure-files box.
		/// </summary>
		private void SetupUI()
		{
			ManageStyleSheets();
			// Rebuilt on every call, so repeated calls in one request simply replace the pending
			// script with an identical one.
			var sb = new StringBuilder();
			sb.Append("<script language=\"javascript\" src=\"" + ResolveUrl("js/utils.js") + "\" type=\"text/javascript\"></script>");
			JavaScript = sb;

			// On first page load
			if (!Page.IsPostBack)
			{
				// dropdown lists: restrict to Folders or Categories
				SetupRestrictFolderList();
				SetupRestrictCategoryList();

				// drop down: mode : Folder or Category, and checkbox toggle
				SetupModeList();
				// Must follow SetupModeList and the two restrict lists, since it reads
				// cboMode.SelectedValue and disables one of the restrict lists.
				SetupModeListToggle();

				// tree style drop down
				SetupTreeStyle();

				// hide the tree on the left
				SetupHideTree();

				// navigator scroll, bar at bottom
				SetupHorizontalScroll();

				// Fills the navigation, paging, grid layout, thumbnail colour, display length,
				// column and sort controls from tab-module settings.
				SetupDisplayGrid();

				// Adds the two mode radio items and then builds the folder list or share box
				// through SetupRootFolderMode.
				SetupRootFolder();

                // Besides the sync button and log link, this rebuilds the root folder controls a
                // second time with the same logic as SetupRootFolderMode; the list is cleared
                // first, so entries are not doubled.
                SetupRootFolderSync();

				SetupAllowedExtensionsList();

				// Must come before SetupEnableWebDav, which only enables WebDAV when the
				// secure-files box is unchecked.
				SetupSecureFiles();

				SetupBigUploads();

				SetupEnableWebDav();

				SetupConfirmDownload();

				SetupDisplayMedia();

				SetupBoxSize();

				SetupSearch();

                SetupVersioning();

                SetupStats();

                SetupModuleStyle();
			}
		}

		/// <summary>
		/// Adds a LINK to module.css beside this control into the page's "CSS" control, if the page
		/// has one. Whether the file exists is remembered in the shared "DLCSS" cache entry keyed
		/// by an ID built from the control's folder, so the disk is checked once per folder.
		/// </summary>
		private void ManageStyleSheets()
		{
			var cssControl = Page.FindControl("CSS");
			// A missing cache entry, or one of another type, starts a fresh empty table.
			var oCon = DataCache.GetCache("DLCSS") as Hashtable ?? new Hashtable();
			if (cssControl != null)
			{
				// For a ControlPath of "/DesktopModules/Lib/" the last "/" is the trailing one, so
				// the ID is built from "/DesktopModules/Lib" and the stylesheet URL becomes
				// "/DesktopModules/Lib/module.css".
				var cssID = Globals.CreateValidID(ControlPath.Substring(0, ControlPath.LastIndexOf("/")));

				if (!oCon.ContainsKey(cssID))
				{
					if ((File.Exists(Server.MapPath(ControlPath.Substring(0, ControlPath.LastIndexOf("/") + 1)) + "module.css")))
					{
						oCon[cssID] = ControlPath.Substring(0, ControlPath.LastIndexOf("/") + 1) + "module.css";
					}
					else
					{
						oCon[cssID] = "";
					}
					// With host caching turned off the table is never stored, so the File.Exists
					// check repeats on every request.
					if (DotNetNuke.Entities.Host.Host.PerformanceSetting != Globals.PerformanceSettings.NoCaching)
					{
						DataCache.SetCache("DLCSS", oCon);
					}
				}
				// An empty entry records that module.css was absent, so no link is added.
				if (oCon[cssID].ToString() != "")
				{
					// Skips adding a second link when one with this ID is already in the CSS
					// control; AddAt(0) puts it ahead of the links already there.
					if (cssControl.FindControl(cssID) == null)
					{
						var oStyle = new HtmlGenericControl("LINK") {ID = cssID};
						oStyle.Attributes["rel"] = "stylesheet";
						oStyle.Attributes["type"] = "text/css";
						oStyle.Attributes["href"] = oCon[cssID].ToString();
						cssControl.Controls.AddAt(0, oStyle);
					}
				}
			}
		}

		/// <summary>
		/// Builds the folder restriction list from every folder of the portal in the order the
		/// controller returns, indenting each name with one "... " per level below the first. For
		/// example a level-3 folder "Reports" is shown as "... ... Reports".
		/// </summary>
		private void SetupRestrictFolderList()
		{
			var controller = new DocumentLibraryController();
			var objFolders = controller.SelectFolderAll(true, PortalId);
			var objFoldersPlus = new ArrayList();
			foreach (DocumentLibraryInfoFolder objFolder in objFolders)
			{
				var sDirectoryLevel = "";
				// Level 1 gets no prefix because the loop starts at 1 and stops before
				// FolderLevel.
				for (int iPtr = 1; iPtr < objFolder.FolderLevel; iPtr++)
				{
					sDirectoryLevel += "... ";
				}
				// The indented name is written onto the returned folder objects themselves, which
				// are used only for binding here.
				objFolder.FolderName = sDirectoryLevel + objFolder.FolderName;
				objFoldersPlus.Add(objFolder);
			}
			cboRestrictFolder.DataSource = objFoldersPlus;
			cboRestrictFolder.DataBind();

			// insert at the top 'All Folders' option to allow a user to completely
			// remove this restriction.
			var oLI = new ListItem(Localization.GetString("cboRestrictFolderAll.Text", LocalResourceFile), "-1") { Selected = true };
			// The "-1" entry means no folder restriction; it is the selection unless a saved id is
			// found in the list.
			cboRestrictFolder.Items.Insert(0, oLI);

			// current setting
			try
			{
				var sRestrictFolderId = (string)TabModuleSettings["dl_RestrictFolderId"];
				// A saved id whose folder no longer exists is not in the list, so the selection
				// falls back to the "-1" entry instead of throwing.
				if (!string.IsNullOrEmpty(sRestrictFolderId) && cboRestrictFolder.Items.FindByValue(sRestrictFolderId) != null) { cboRestrictFolder.SelectedValue = sRestrictFolderId; }
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}
		}

		/// <summary>
		/// Same indentation and fallback as the folder list, using CategoryLevel; the top "-1"
		/// entry takes its label from the same resource key as the folder list.
		/// </summary>
		private void SetupRestrictCategoryList()
		{
			var controller = new DocumentLibraryController();
			var oCategories = controller.SelectCategoryAll(true, PortalId);
			var categoriesPlus = new ArrayList();
			foreach (DocumentLibraryInfoCategory oCategory in oCategories)
			{
				var sCategoryLevel = "";
				for (int iPtr = 1; iPtr < oCategory.CategoryLevel; iPtr++)
				{
					sCategoryLevel += "... ";
				}
				oCategory.CategoryName = sCategoryLevel + oCategory.CategoryName;
				categoriesPlus.Add(oCategory);
			}
			cboRestrictCategory.DataSource = categoriesPlus;
			cboRestrictCategory.DataBind();

			// insert at the top 'All Categories' option to allow a user to completely
			// remove this restriction.
			var oLI = new ListItem(Localization.GetString("cboRestrictFolderAll.Text", LocalResourceFile), "-1") { Selected = true };
			cboRestrictCategory.Items.Insert(0, oLI);

			// current setting
			try
			{
				var sRestrictCategoryId = (string)TabModuleSettings["dl_RestrictCategoryId"];
				if (!string.IsNullOrEmpty(sRestrictCategoryId) && cboRestrictCategory.Items.FindByValue(sRestrictCategoryId) != null) { cboRestrictCategory.SelectedValue = sRestrictCategoryId; }
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}
		}

		/// <summary>
		/// AutoPostBack makes a change raise cboMode_SelectedIndexChanged at once. "f" (folders) is
		/// the default; a saved value that is neither "f" nor "c" leaves "f" selected.
		/// </summary>
		private void SetupModeList()
		{
			cboMode.AutoPostBack = true;

			// default is to display folders
			var oLI = new ListItem(Localization.GetString("cboModeFolder.Text", LocalResourceFile), "f") { Selected = true };
			cboMode.Items.Add(oLI);
			oLI = new ListItem(Localization.GetString("cboModeCategory.Text", LocalResourceFile), "c");
			cboMode.Items.Add(oLI);

			try
			{
				var sModeId = (string)TabModuleSettings["dl_ModeId"];
				if (!string.IsNullOrEmpty(sModeId) && cboMode.Items.FindByValue(sModeId) != null) { cboMode.SelectedValue = sModeId; }
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}
		}

		/// <summary>
		/// A missing or empty setting checks the box; a value bool.Parse rejects is logged and
		/// leaves the box as it was. When the toggle ends up off, only the restrict list that
		/// matches the current mode stays enabled.
		/// </summary>
		private void SetupModeListToggle()
		{
			chxModeToggle.AutoPostBack = true;

			// default is on
			try
			{
				if (TabModuleSettings["dl_ModeToggle"] != null && (string)TabModuleSettings["dl_ModeToggle"] != "")
				{
					bool bModeToggle = bool.Parse(TabModuleSettings["dl_ModeToggle"].ToString());
					chxModeToggle.Checked = bModeToggle;
				}
				else
				{
					chxModeToggle.Checked = true;
				}
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}

			// based on the selected value, set up the other combo state
			if (!chxModeToggle.Checked)
			{
				// Mode "f" disables the category list; any other mode value disables the folder
				// list.
				if (cboMode.SelectedValue == "f")
				{
					cboRestrictCategory.Enabled = false;
				}
				else
				{
					cboRestrictFolder.Enabled = false;
				}
			}
		}

		/// <summary>
		/// No postback on change; "pm" is the default and a saved value not in the list keeps it.
		/// </summary>
		private void SetupTreeStyle()
		{
			cboTreeStyle.AutoPostBack = false;

			// fill the combo
			// both have the same size images
			// default is 'pm', plus minus
			var oLI = new ListItem(Localization.GetString("cboTreeStylePM.Text", LocalResourceFile), "pm") { Selected = true };
			cboTreeStyle.Items.Add(oLI);
			oLI = new ListItem(Localization.GetString("cboTreeStyleUD.Text", LocalResourceFile), "ud");
			cboTreeStyle.Items.Add(oLI);

			// get the current selection
			try
			{
				var sTreeStyle = (string)TabModuleSettings["dl_TreeStyle"];
				if (!string.IsNullOrEmpty(sTreeStyle) && cboTreeStyle.Items.FindByValue(sTreeStyle) != null) { cboTreeStyle.SelectedValue = sTreeStyle; }
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}
		}


		/// <summary>
		/// A hidden tree forces the mode toggle and horizontal scroll off and locks both. Since the
		/// toggle has just been unchecked, the inner test always passes and one restrict list is
		/// disabled by mode, as in SetupModeListToggle.
		/// </summary>
		private void SetupHideTree()
		{
			// default for HideTree is false
			try
			{
				if (TabModuleSettings["dl_HideTree"] != null && (string)TabModuleSettings["dl_HideTree"] != "")
				{
					bool bHideTree = bool.Parse(TabModuleSettings["dl_HideTree"].ToString());
					chxHideTree.Checked = bHideTree;
				}
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}

			// if hide tree is on, disable the other controls 
			if (chxHideTree.Checked)
			{
				// Forcing the toggle unchecked here overrides whatever SetupModeListToggle read
				// from the settings.
				chxModeToggle.Enabled = false;
				chxModeToggle.Checked = false;

				chxHorizontalScroll.Enabled = false;
				chxHorizontalScroll.Checked = false;

				if (!chxModeToggle.Checked)
				{
					if (cboMode.SelectedValue == "f")
					{
						cboRestrictCategory.Enabled = false;
					}
					else
					{
						cboRestrictFolder.Enabled = false;
					}
				}
			}
		}

		/// <summary>
		/// The saved value is read only while the tree is shown; with the tree hidden the box keeps
		/// the unchecked state SetupHideTree gave it.
		/// </summary>
		private void SetupHorizontalScroll()
		{
			// default to false in case user changed that setting
			// Vertical scroll is default
			try
			{
				if (chxHideTree.Checked == false && TabModuleSettings["dl_HorizontalScroll"] != null && (string)TabModuleSettings["dl_HorizontalScroll"] != "")
				{
					bool bHorizontalScroll = bool.Parse(TabModuleSettings["dl_HorizontalScroll"].ToString());
					chxHorizontalScroll.Checked = bHorizontalScroll;
				}
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}
		}

		/// <summary>
		/// Loads the grid and column display settings. Navigation defaults to shown; a value that
		/// does not parse is logged and the default kept.
		/// </summary>
		private void SetupDisplayGrid()
		{
			// default is to display the nav stuff
			chxDisplayNavigation.Checked = true;
			try
			{
				if (TabModuleSettings["dl_DisplayNavigation"] != null && (string)TabModuleSettings["dl_DisplayNavigation"] != "")
				{
					bool bDisplayNavigation = bool.Parse(TabModuleSettings["dl_DisplayNavigation"].ToString());
					chxDisplayNavigation.Checked = bDisplayNavigation;
				}
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}

			// fixed combo values
			cboItemsPerPage.Items.Clear();
			// Fixed choices; a saved count that is not one of them, such as "20", leaves the first
			// item, "10", selected.
			cboItemsPerPage.Items.Add("10");
			cboItemsPerPage.Items.Add("25");
			cboItemsPerPage.Items.Add("50");
			cboItemsPerPage.Items.Add("100");
			try
			{
				var sItemsPerPage = (string)TabModuleSettings["dl_ItemsPerPage"];
				if (!string.IsNullOrEmpty(sItemsPerPage) && cboItemsPerPage.Items.FindByValue(sItemsPerPage) != null) { cboItemsPerPage.SelectedValue = sItemsPerPage; }
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}

			// Layout choices come from GridDocumentLayout.xml beside the control; without that
			// file the list gets a single default entry with value "".
			if (File.Exists(Server.MapPath(ResolveUrl("GridDocumentLayout.xml"))))
			{
				var objDSX = new DataSet();
				objDSX.ReadXml(Server.MapPath(ResolveUrl("GridDocumentLayout.xml")));
				// If the file holds no table nothing is bound, and Items[0] below throws; the
				// catch logs it and leaves the list empty.
				if (objDSX.Tables.Count > 0)
				{
					ddlGridLayout.DataSource = objDSX;
					ddlGridLayout.DataBind();
				}
				// The first bound layout is labelled as the default by appending the localized
				// suffix to its text.
				try
				{
					// default value
					var oLI = ddlGridLayout.Items[0];
					oLI.Text = oLI.Text + " " + Localization.GetString("ddlGridLayoutDefault.Text", LocalResourceFile);
					// current setting
					var sGridLayout = (string)TabModuleSettings["dl_GridLayout"];
					if (!string.IsNullOrEmpty(sGridLayout) && ddlGridLayout.Items.FindByValue(sGridLayout) != null) { ddlGridLayout.SelectedValue = sGridLayout; }
				}
				catch (Exception ex)
				{
                    DorvatorLog.Error(ex);	// just suppress this issue
				}
			}
			else
			{
				ddlGridLayout.Items.Add(new ListItem(Localization.GetString("ddlGridLayoutDefault.Text", LocalResourceFile), ""));
			}

			// Only a non-empty saved colour replaces the text box; an empty one leaves whatever
			// the markup holds, which IsColorValid treats as transparent.
			var sThumbnailBackColor = (string)TabModuleSettings["dl_ThumbnailBackgroundColor"];
			if (!string.IsNullOrEmpty(sThumbnailBackColor)) { txtThumbnailBackColor.Text = sThumbnailBackColor; }

			// optional fields for management
			var sDisplayLength = (string)TabModuleSettings["dl_DisplayLength"];
			// The value is parsed and printed back, so a saved "040" is shown as "40"; a value
			// that does not parse is logged and the box keeps its markup text.
			if (!string.IsNullOrEmpty(sDisplayLength))
			{
				try
				{
					int iDisplayLength = int.Parse(sDisplayLength);
					txtDisplayLength.Text = iDisplayLength.ToString();
				}
				catch (Exception ex)
				{
                    DorvatorLog.Error(ex);	// just suppress this issue
				}
			}
			// Tracks whether a saved sort found an enabled radio button; if none did, name
			// ascending is chosen below.
			var bSetSortByDocument = false;
			// One try covers all five column flags and the sort. A flag bool.Parse rejects, for
			// example "yes", jumps to the outer catch and skips the rest, including the
			// name-ascending default.
			try
			{
				if (TabModuleSettings["dl_DisplayDocumentIcon"] != null && (string)TabModuleSettings["dl_DisplayDocumentIcon"] != "")
				{
					var bDisplayDocumentIcon = bool.Parse(TabModuleSettings["dl_DisplayDocumentIcon"].ToString());
					chxDisplayDocumentIcon.Checked = bDisplayDocumentIcon;
				}
				else
				{
					chxDisplayDocumentIcon.Checked = true;
				}
				if (TabModuleSettings["dl_DisplayDocumentDescription"] != null && (string)TabModuleSettings["dl_DisplayDocumentDescription"] != "")
				{
					var bDisplayDocumentDescription = bool.Parse(TabModuleSettings["dl_DisplayDocumentDescription"].ToString());
					chxDisplayDocumentDescription.Checked = bDisplayDocumentDescription;
				}
				else
				{
					chxDisplayDocumentDescription.Checked = true;
				}
				if (TabModuleSettings["dl_DisplayDocumentSize"] != null && (string)TabModuleSettings["dl_DisplayDocumentSize"] != "")
				{
					var bDisplayDocumentSize = bool.Parse(TabModuleSettings["dl_DisplayDocumentSize"].ToString());
					chxDisplayDocumentSize.Checked = bDisplayDocumentSize;
				}
				else
				{
					chxDisplayDocumentSize.Checked = true;
				}
				if (TabModuleSettings["dl_DisplayDocumentUploaded"] != null && (string)TabModuleSettings["dl_DisplayDocumentUploaded"] != "")
				{
					var bDisplayDocumentUploaded = bool.Parse(TabModuleSettings["dl_DisplayDocumentUploaded"].ToString());
					chxDisplayDocumentUploaded.Checked = bDisplayDocumentUploaded;
				}
				else
				{
					// Icon, description and size default to shown; uploaded and modified dates
					// default to hidden.
					chxDisplayDocumentUploaded.Checked = false;
				}
				if (TabModuleSettings["dl_DisplayDocumentModified"] != null && (string)TabModuleSettings["dl_DisplayDocumentModified"] != "")
				{
					var bDisplayDocumentModified = bool.Parse(TabModuleSettings["dl_DisplayDocumentModified"].ToString());
					chxDisplayDocumentModified.Checked = bDisplayDocumentModified;
				}
				else
				{
					chxDisplayDocumentModified.Checked = false;
				}

				// The saved sort has the form "Column|direction". For example "DocumentSize|desc"
				// checks the size-descending radio only while the size column is displayed; with
				// the column hidden nothing is checked and name ascending is used.
				if (TabModuleSettings["dl_SortByDocument"] != null && (string)TabModuleSettings["dl_SortByDocument"] != "")
				{
					try
					{
						var sSortByDocument = TabModuleSettings["dl_SortByDocument"].ToString();
						// A value without "|" makes the [1] lookups throw; the inner catch logs it
						// and the default still applies.
						var arrSortByDocument = sSortByDocument.Split('|');
						if (arrSortByDocument[0] == "DocumentName")
						{
							if (arrSortByDocument[1] == "asc")
							{
								rdoSortByDocumentNameAsc.Checked = true;
								bSetSortByDocument = true;
							}
							else if (arrSortByDocument[1] == "desc")
							{
								rdoSortByDocumentNameDesc.Checked = true;
								bSetSortByDocument = true;
							}
						}
						else if (arrSortByDocument[0] == "DocumentSize")
						{
							if (arrSortByDocument[1] == "asc")
							{
								// Sorting by size, upload date or modification date is restored
								// only when that column's checkbox is on; name sorting needs no
								// column check.
								if (chxDisplayDocumentSize.Checked)
								{
									rdoSortByDocumentSizeAsc.Checked = true;
									bSetSortByDocument = true;
								}
							}
							else if (arrSortByDocument[1] == "desc")
							{
								if (chxDisplayDocumentSize.Checked)
								{
									rdoSortByDocumentSizeDesc.Checked = true;
									bSetSortByDocument = true;
								}
							}
						}
						else if (arrSortByDocument[0] == "DocumentDate_Uploaded")
						{
							if (arrSortByDocument[1] == "asc")
							{
								if (chxDisplayDocumentUploaded.Checked)
								{
									rdoSortByDocumentUploadedAsc.Checked = true;
									bSetSortByDocument = true;
								}
							}
							else if (arrSortByDocument[1] == "desc")
							{
								if (chxDisplayDocumentUploaded.Checked)
								{
									rdoSortByDocumentUploadedDesc.Checked = true;
									bSetSortByDocument = true;
								}
							}
						}
						else if (arrSortByDocument[0] == "DocumentDate_Modified")
						{
							if (arrSortByDocument[1] == "asc")
							{
								if (chxDisplayDocumentModified.Checked)
								{
									rdoSortByDocumentModifiedAsc.Checked = true;
									bSetSortByDocument = true;
								}
							}
							else if (arrSortByDocument[1] == "desc")
							{
								if (chxDisplayDocumentModified.Checked)
								{
									rdoSortByDocumentModifiedDesc.Checked = true;
									bSetSortByDocument = true;
								}
							}
						}
					}
					catch (Exception ex)
					{
                        DorvatorLog.Error(ex);	// just suppress this issue
					}
				}
				// Reached when no saved sort applied, so exactly one sort radio ends up checked
				// unless an earlier parse failure skipped this block.
				if (!bSetSortByDocument)
				{
					// default to document name
					rdoSortByDocumentNameAsc.Checked = true;
				}									
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}
		}

		/// <summary>
		/// Hides all three root folder controls, then adds the mode items, "P" for portal and "UNC"
		/// for share, and selects from the saved module setting, ignoring case.
		/// </summary>
		private void SetupRootFolder()
		{
			cboRootFolder.Visible = false;
			cmdRootFolderEnable.Visible = false;
			txtRootFolder.Visible = false;
			// define rootfoldermode for all
			rdoRootFolderMode.Items.Add(new ListItem("Portal", "P"));	// 0 : Portal
			// Item order is relied on elsewhere: index 1 is what RootFolderModePortal and the
			// client scripts (ClientID plus "_1") treat as the share mode.
			rdoRootFolderMode.Items.Add(new ListItem("UNC Share", "UNC"));	// 1 : stores fullname
			// A saved value that is neither "P" nor "UNC" selects nothing, which
			// RootFolderModePortal then reads as portal mode.
			if (ModuleSettings["dl_RootFolderMode"] != null && (string)ModuleSettings["dl_RootFolderMode"] != "")
			{
				var sRootFolderMode = ModuleSettings["dl_RootFolderMode"].ToString();
				if (sRootFolderMode.ToUpper() == "P")
				{
					rdoRootFolderMode.Items[0].Selected = true;	// "Selected" - portal - stores folder name only
				}
				else if (sRootFolderMode.ToUpper() == "UNC")
				{
					rdoRootFolderMode.Items[1].Selected = true;	// "Selected" - UNC Share - stores fullname
				}
			}
			else
			{
				rdoRootFolderMode.Items[0].Selected = true;	// "Selected" - "Portal" - stores folder name only
			}
			// Shows and fills the control for the selected mode, the folder list or the share box.
			SetupRootFolderMode();
		}
		
		/// <summary>
		/// Shows only the editor for the selected mode, locked until the enable button is clicked,
		/// and picks the root to show. The root comes from the saved dl_RootFolderPath on the first
		/// request and from RootFolderPrevious on postbacks. When that root is no longer usable,
		/// module settings for every module of this kind are reset and the database's root folder
		/// is shown instead.
		/// </summary>
		private void SetupRootFolderMode()
		{
			cboRootFolder.Visible = false;
			cmdRootFolderEnable.Visible = false;
			txtRootFolder.Visible = false;
			// RootFolderModePortal reads the radio selection made by SetupRootFolder or posted
			// back.
			if (RootFolderModePortal)
			{
                // Portal 
				cboRootFolder.Visible = true;
				cmdRootFolderEnable.Visible = true;
				// The list stays disabled until cmdRootFolderEnable_Click unlocks it, so the root
				// cannot be changed by accident.
				cboRootFolder.Enabled = false;
				cmdRootFolderEnable.ImageUrl = Localization.GetString("cmdRootFolderEnable.ImageUrl", LocalResourceFile);
				// The alert runs on the client before the button posts back;
				// cmdRootFolderEnable_Click removes it while the list is unlocked.
				cmdRootFolderEnable.Attributes.Add("onclick", "alert('" + Localization.GetString("cmdRootFolderEnableAlert.Text", LocalResourceFile) + "');");
				try
				{
					// Cleared first because this list is rebuilt more than once per request.
					cboRootFolder.Items.Clear();
					ListItem oLI;
					oLI = new ListItem
						      {
							      Value = string.Empty,
							      Text = Localization.GetString("cboRootFolderUnspecified.Text", LocalResourceFile)
						      };
					cboRootFolder.Items.Add(oLI);

					// Lists only subfolders of the portal home folder, so the home folder itself
					// never matches a list value; that case falls to the "unspecified" item with
					// value "".
					var directoryInfo = new DirectoryInfo(PortalRootFolderPath);
					GetRootFolderList(directoryInfo, "... ");

					string sRootFolder;
					// On postback the ViewState root is used, so the form keeps showing the root
					// that was current when the page was first served.
					if (!Page.IsPostBack)
					{
						sRootFolder = (string)ModuleSettings["dl_RootFolderPath"];
					}
					else
					{
						sRootFolder = RootFolderPrevious;
					}
					if (!string.IsNullOrEmpty(sRootFolder))
					{
						// Values are full paths without a trailing backslash and are matched
						// exactly, including case.
						if (cboRootFolder.Items.FindByValue(sRootFolder) != null)
						{
							cboRootFolder.SelectedValue = sRootFolder;
						}
						else
						{
							// The saved root is not in the list. If the saved mode was portal,
							// every module of this kind is first reset to the portal home folder
							// with an empty name; the root is then taken from the database folder
							// record if it appears in the list.
							var controller = new ModuleController();
							sRootFolder = PortalRootFolderPath;
							if (RootFolderModePortalPrevious)
							{
								var oModules = GetModulesInfo();
								foreach (ModuleInfo oModule in oModules)
								{
									controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", "");
									controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", PortalRootFolderPath);
								}
							}
							// If the database has no root record, sRootFolder stays the portal
							// home path, which has no list item, so "unspecified" remains
							// selected.
							var dc = new DocumentLibraryController();
							var oDLIF = dc.SelectFolderRoot(PortalId);
							if (oDLIF!=null)
							{
								sRootFolder =oDLIF.FolderPath;
								// The database root is written back only when it is in the list;
								// the name written is the item text as shown, "... " prefixes
								// included.
								if (!String.IsNullOrEmpty(sRootFolder) && cboRootFolder.Items.FindByValue(sRootFolder) != null)
								{
									cboRootFolder.SelectedValue = sRootFolder;
									if (RootFolderModePortalPrevious)
									{
										var oModules = GetModulesInfo();
										foreach (ModuleInfo oModule in oModules)
										{
											controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", cboRootFolder.SelectedItem.Text);
											controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", sRootFolder);
										}
									}
								}
							}
						}
						// The root that was shown, or the fallback path, becomes the baseline that
						// later edits and saves are compared with.
						RootFolderPrevious = sRootFolder;
					}
					else
					{
						// No saved root: the database root is shown and written to every module of
						// this kind if it is in the list. RootFolderPrevious is set whenever the
						// path is non-empty, even when it is not listed.
						var dc = new DocumentLibraryController();
						var oDLIF = dc.SelectFolderRoot(PortalId);
						if (oDLIF != null)
						{
							sRootFolder = oDLIF.FolderPath;
							if (!String.IsNullOrEmpty(sRootFolder))
							{
								if (cboRootFolder.Items.FindByValue(sRootFolder) != null)
								{
									cboRootFolder.SelectedValue = sRootFolder;
									var objController = new ModuleController();
									var oModules = GetModulesInfo();
									foreach (ModuleInfo oModule in oModules)
									{
										objController.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", cboRootFolder.SelectedItem.Text);
										objController.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", sRootFolder);
									}
								}
								RootFolderPrevious = sRootFolder;
							}
						}
					}
				}
				catch (Exception ex)
				{
                    // Any failure while listing folders or writing settings is logged, and the
                    // controls are left as far as they were filled.
                    Exceptions.LogException(ex);	// just suppress this issue
				}
			}
			else
			{
                // UNC Share
				txtRootFolder.Visible = true;
				// Share mode: the text box replaces the list and is locked the same way.
				cmdRootFolderEnable.Visible = true;
				txtRootFolder.Enabled = false;
				cmdRootFolderEnable.ImageUrl = Localization.GetString("cmdRootFolderEnable.ImageUrl", LocalResourceFile);
				cmdRootFolderEnable.Attributes.Add("onclick", "alert('" + Localization.GetString("cmdRootFolderEnableAlert.Text", LocalResourceFile) + "');");
				try
				{
					string sRootFolder;
					// Same source rule as the portal branch: the saved setting first, then
					// ViewState on postbacks.
					if (!Page.IsPostBack)
					{
						sRootFolder = (string)ModuleSettings["dl_RootFolderPath"];
					}
					else
					{
						sRootFolder = RootFolderPrevious;
					}
					if (!String.IsNullOrEmpty(sRootFolder))
					{
						// A share path is accepted when Directory.Exists can see it from the
						// server process; there is no list to match against.
						if (Directory.Exists(sRootFolder))
						{
							txtRootFolder.Text = sRootFolder;
						}
						else
						{
							// Unlike the portal branch, the reset to the portal home folder
							// happens here whatever the previously saved mode was.
							var controller = new ModuleController();
							sRootFolder = PortalRootFolderPath;
							var oModules = GetModulesInfo();
							foreach (ModuleInfo oModule in oModules)
							{
								controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", "");
								controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", PortalRootFolderPath);
							}
							// The database root replaces the missing share only when that
							// directory exists; its last path segment becomes the stored name, so
							// "\\server\share\docs" is stored as "docs".
							var dc = new DocumentLibraryController();
							var oDLIF = dc.SelectFolderRoot(PortalId);
							if (oDLIF != null)
							{
								sRootFolder = oDLIF.FolderPath;
								if (!String.IsNullOrEmpty(sRootFolder) && Directory.Exists(sRootFolder))
								{
									var directoryInfo = new DirectoryInfo(sRootFolder);
									txtRootFolder.Text = sRootFolder;
									oModules = GetModulesInfo();
									foreach (ModuleInfo oModule in oModules)
									{
										controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", directoryInfo.Name);
										controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", sRootFolder);
									}
								}
							}
						}
						// As in the portal branch, the baseline becomes the portal home path when
						// the database offers nothing usable.
						RootFolderPrevious = sRootFolder;
					}
					else
					{
						// No saved share path: the database root is shown and saved when it exists
						// on disk, and becomes the baseline whenever it is non-empty.
						var dc = new DocumentLibraryController();
						var oDLIF = dc.SelectFolderRoot(PortalId);
						if (oDLIF != null)
						{
							sRootFolder = oDLIF.FolderPath;
							if (!String.IsNullOrEmpty(sRootFolder))
							{
								if (Directory.Exists(sRootFolder))
								{
									var directoryInfo = new DirectoryInfo(sRootFolder);
									txtRootFolder.Text = sRootFolder;
									var objController = new ModuleController();
									var oModules = GetModulesInfo();
									foreach (ModuleInfo oModule in oModules)
									{
										objController.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", directoryInfo.Name);
										objController.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", sRootFolder);
									}
								}
								RootFolderPrevious = sRootFolder;
							}
						}
					}
				}
				catch (Exception ex)
				{
                    Exceptions.LogException(ex);	// just suppress this issue
				}
			}
		}

		/// <summary>
		/// Adds every subfolder depth-first, one "... " prefix per level, as in "... a", "... ...
		/// a\b". Values are full paths with no trailing backslash, which matches how
		/// PortalRootFolderPath and the stored paths are compared. A folder that cannot be read is
		/// logged and skipped.
		/// </summary>
		private void GetRootFolderList(DirectoryInfo oDirectory, string sDirectoryLevel)
		{
			// Calls itself for each subfolder, so the list comes out in depth-first order with the
			// deeper "... " prefix.
			var directoryInfo = oDirectory;
			// This read is outside the try, so an unreadable starting folder throws to
			// SetupRootFolderMode's catch, which leaves only the "unspecified" item.
			var oDirs = directoryInfo.GetDirectories();
			foreach (DirectoryInfo oSubDirectory in oDirs)
			{
				var sText = sDirectoryLevel + oSubDirectory.Name;
				// Matches PortalRootFolderPath and the saved paths, which carry no trailing
				// backslash either.
				var sValue = oSubDirectory.FullName.TrimEnd('\\');
				var oLI = new ListItem { Text = sText, Value = sValue };
				cboRootFolder.Items.Add(oLI);
				// The subfolder is already listed before its children are read, so one that denies
				// listing stays selectable but shows no children.
				try
				{
					var oDirsSub = oSubDirectory.GetDirectories();
					// Children are read here only to decide whether to recurse; the recursive call
					// reads them again.
					if (oDirsSub.Length > 0)
					{
						GetRootFolderList(oSubDirectory, sDirectoryLevel + "... ");
					}
				}
				catch (Exception ex)
				{
                    Exceptions.LogException(ex);	// just suppress this issue
				}
			}
		}

		/// <summary>
		/// Sets up the manual sync button, the link to this portal's sync log and the root folder
		/// controls. The log lives at logs/SyncLog_p plus the portal id, so portal 3 uses
		/// logs/SyncLog_p3.htm.
		/// </summary>
		private void SetupRootFolderSync()
		{	
			// Returning the confirm result from onclick cancels the postback when the user answers
			// no.
			string sMessage = Localization.GetString("cmdRootFolderSyncAlert.Text", LocalResourceFile);
			cmdRootFolderSync.Attributes.Remove("onclick");
			// The old handler is removed first, because the enable handler may have replaced it
			// with "return false;".
			cmdRootFolderSync.Attributes.Add("onclick", "return confirm('" + sMessage + "');");
			cmdRootFolderSync.ToolTip = Localization.GetString("cmdRootFolderSync.Text", LocalResourceFile);
			cmdRootFolderSync.ImageUrl = Localization.GetString("cmdRootFolderSync.ImageUrl", LocalResourceFile);
            // Handlers switch this between "hand" and "default" to show whether a sync is allowed.
            cmdRootFolderSync.Style.Add("cursor", "hand");

			// log
			lnkRootFolderSyncLog.ToolTip = Localization.GetString("lnkRootFolderSyncLog.Text", LocalResourceFile);
			lnkRootFolderSyncLog.ImageUrl = Localization.GetString("lnkRootFolderSyncLog.ImageUrl", LocalResourceFile);
			// With a log on disk the link opens it through popUp2; without one the link only shows
			// a localized alert.
			if (File.Exists(Server.MapPath(ResolveUrl("logs/SyncLog_p" + PortalId + ".htm"))))
			{
				lnkRootFolderSyncLog.Attributes.Add("href", "javascript:popUp2('" + ResolveUrl("logs/SyncLog_p" + PortalId + ".htm") + "', 'SyncLog')");
			}
			else
			{
				sMessage = Localization.GetString("lnkRootFolderSyncLogAlert.Text", LocalResourceFile);
				lnkRootFolderSyncLog.Attributes.Add("href", "javascript:alert('" + sMessage + "');");
			}
		
			// The rest repeats SetupRootFolderMode step for step, including the resets of module
			// settings when the saved root cannot be shown.
			cboRootFolder.Visible = false;
			cmdRootFolderEnable.Visible = false;
			txtRootFolder.Visible = false;
			if (RootFolderModePortal)
			{
                // Portal 
				cboRootFolder.Visible = true;
				cmdRootFolderEnable.Visible = true;
				cboRootFolder.Enabled = false;
				cmdRootFolderEnable.ImageUrl = Localization.GetString("cmdRootFolderEnable.ImageUrl", LocalResourceFile);
				cmdRootFolderEnable.Attributes.Add("onclick", "alert('" + Localization.GetString("cmdRootFolderEnableAlert.Text", LocalResourceFile) + "');");
				try
				{
					cboRootFolder.Items.Clear();
					ListItem oLI;
					oLI = new ListItem
						      {
							      Value = string.Empty,
							      Text = Localization.GetString("cboRootFolderUnspecified.Text", LocalResourceFile)
						      };
					cboRootFolder.Items.Add(oLI);

					var directoryInfo = new DirectoryInfo(PortalRootFolderPath);
					GetRootFolderList(directoryInfo, "... ");

					string sRootFolder;
					if (!Page.IsPostBack)
					{
						sRootFolder = (string)ModuleSettings["dl_RootFolderPath"];
					}
					else
					{
						sRootFolder = RootFolderPrevious;
					}
					if (!string.IsNullOrEmpty(sRootFolder))
					{
						// Same exact-match rule on full paths as in SetupRootFolderMode.
						if (cboRootFolder.Items.FindByValue(sRootFolder) != null)
						{
							cboRootFolder.SelectedValue = sRootFolder;
						}
						else
						{
							var controller = new ModuleController();
							sRootFolder = PortalRootFolderPath;
							if (RootFolderModePortalPrevious)
							{
								var oModules = GetModulesInfo();
								foreach (ModuleInfo oModule in oModules)
								{
									controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", "");
									controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", PortalRootFolderPath);
								}
							}
							var dc = new DocumentLibraryController();
							var oDLIF = dc.SelectFolderRoot(PortalId);
							if (oDLIF!=null)
							{
								sRootFolder =oDLIF.FolderPath;
								if (!String.IsNullOrEmpty(sRootFolder) && cboRootFolder.Items.FindByValue(sRootFolder) != null)
								{
									cboRootFolder.SelectedValue = sRootFolder;
									if (RootFolderModePortalPrevious)
									{
										var oModules = GetModulesInfo();
										foreach (ModuleInfo oModule in oModules)
										{
											controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", cboRootFolder.SelectedItem.Text);
											controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", sRootFolder);
										}
									}
								}
							}
						}
						RootFolderPrevious = sRootFolder;
					}
					else
					{
						var dc = new DocumentLibraryController();
						var oDLIF = dc.SelectFolderRoot(PortalId);
						if (oDLIF != null)
						{
							sRootFolder = oDLIF.FolderPath;
							if (!String.IsNullOrEmpty(sRootFolder))
							{
								if (cboRootFolder.Items.FindByValue(sRootFolder) != null)
								{
									cboRootFolder.SelectedValue = sRootFolder;
									var objController = new ModuleController();
									var oModules = GetModulesInfo();
									foreach (ModuleInfo oModule in oModules)
									{
										objController.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", cboRootFolder.SelectedItem.Text);
										objController.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", sRootFolder);
									}
								}
								RootFolderPrevious = sRootFolder;
							}
						}
					}
				}
				catch (Exception ex)
				{
                    Exceptions.LogException(ex);	// just suppress this issue
				}
			}
			else
			{
				// UNC Share
				txtRootFolder.Visible = true;
				cmdRootFolderEnable.Visible = true;
				txtRootFolder.Enabled = false;
				cmdRootFolderEnable.ImageUrl = Localization.GetString("cmdRootFolderEnable.ImageUrl", LocalResourceFile);
				cmdRootFolderEnable.Attributes.Add("onclick", "alert('" + Localization.GetString("cmdRootFolderEnableAlert.Text", LocalResourceFile) + "');");
				try
				{
					string sRootFolder;
					if (!Page.IsPostBack)
					{
						sRootFolder = (string)ModuleSettings["dl_RootFolderPath"];
					}
					else
					{
						sRootFolder = RootFolderPrevious;
					}

					if (!String.IsNullOrEmpty(sRootFolder))
					{
						if (Directory.Exists(sRootFolder))
						{
							txtRootFolder.Text = sRootFolder;
						}
						else
						{
							// Same reset as the share branch of SetupRootFolderMode: every module
							// of this kind goes back to the portal home folder before the database
							// root is tried.
							var controller = new ModuleController();
							sRootFolder = PortalRootFolderPath;
							var oModules = GetModulesInfo();
							foreach (ModuleInfo oModule in oModules)
							{
								controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", "");
								controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", PortalRootFolderPath);
							}
							var dc = new DocumentLibraryController();
							var oDLIF = dc.SelectFolderRoot(PortalId);
							if (oDLIF != null)
							{
								sRootFolder = oDLIF.FolderPath;
								if (!String.IsNullOrEmpty(sRootFolder) && Directory.Exists(sRootFolder))
								{
									var directoryInfo = new DirectoryInfo(sRootFolder);
									txtRootFolder.Text = sRootFolder;
									oModules = GetModulesInfo();
									foreach (ModuleInfo oModule in oModules)
									{
										controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", directoryInfo.Name);
										controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", sRootFolder);
									}
								}
							}
						}
						RootFolderPrevious = sRootFolder;
					}
					else
					{
						var dc = new DocumentLibraryController();
						var oDLIF = dc.SelectFolderRoot(PortalId);
						if (oDLIF != null)
						{
							sRootFolder = oDLIF.FolderPath;
							if (!String.IsNullOrEmpty(sRootFolder))
							{
								if (Directory.Exists(sRootFolder))
								{
									var directoryInfo = new DirectoryInfo(sRootFolder);
									txtRootFolder.Text = sRootFolder;
									var objController = new ModuleController();
									var oModules = GetModulesInfo();
									foreach (ModuleInfo oModule in oModules)
									{
										objController.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", directoryInfo.Name);
										objController.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", sRootFolder);
									}
								}
								RootFolderPrevious = sRootFolder;
							}
						}
					}
				}
				catch (Exception ex)
				{
                    Exceptions.LogException(ex);	// just suppress this issue
				}
			}
		}


		/// <summary>
		/// Fills the two extension lists when the module is limited to chosen extensions; otherwise
		/// only "All" is selected. The host's allowed extensions, sorted, are the only candidates,
		/// so a module entry the host no longer allows is dropped.
		/// </summary>
		private void SetupAllowedExtensionsList()
		{
			btnExtensionsAllowAll.ImageUrl = ResolveUrl("images/dgArrowRR.png");
			btnExtensionsAllowSelected.ImageUrl = ResolveUrl("images/dgArrowR.png");
			btnExtensionsBlockSelected.ImageUrl = ResolveUrl("images/dgArrowL.png");
			btnExtensionsBlockAll.ImageUrl = ResolveUrl("images/dgArrowLL.png");
			
			var enabledExtensionsSetting = (string)ModuleSettings["dl_EnabledExtensions"];
			// Only the exact value "Selected" turns the restriction on; an empty or other value
			// means all extensions.
			if (!string.IsNullOrEmpty(enabledExtensionsSetting) && enabledExtensionsSetting == "Selected")
			{
				rblExtensions.SelectedValue = "Selected";
				pnAllowedExtensions.Enabled = true;

				// Sorted with the default string order so both lists start alphabetical.
				var hostExtensionList = DotNetNuke.Entities.Host.Host.AllowedExtensionWhitelist.AllowedExtensions.Select(e => e).OrderBy(e => e).ToList();
				// With no host extensions there is nothing to move, so all four move buttons are
				// disabled and a message explains why.
				if (hostExtensionList.Count == 0)
				{
					btnExtensionsAllowAll.Enabled = false;
					btnExtensionsAllowSelected.Enabled = false;
					btnExtensionsBlockSelected.Enabled = false;
					btnExtensionsBlockAll.Enabled = false;
					lblAllowedExtensionsMessage.Text = Localization.GetString("ExtensionsNoHostExtensions", LocalResourceFile);
				}
				else
				{
					var moduleAllowedExtensions = (string)ModuleSettings["dl_AllowedExtensions"];
					if (!string.IsNullOrEmpty(moduleAllowedExtensions))
					{
						// The saved list is split on commas and matched exactly, so "pdf, zip"
						// would keep " zip" with its space, and "PDF" would not match "pdf".
						var allowedExtensionsList = new List<string>(moduleAllowedExtensions.Split(','));
						hostExtensionList.ForEach(hostExtension =>
							                          {
								                          // For example host extensions doc, pdf and zip with
								                          // a saved "pdf,zip" give allowed pdf and zip and
								                          // disabled doc.
								                          if (allowedExtensionsList.Contains(hostExtension))
								                          {
									                          lstAllowedExtensionsList.Items.Add(hostExtension);
								                          }
								                          else
								                          {
									                          lstDisabledExtensionsList.Items.Add(hostExtension);
								                          }
							                          });
						// Each pair of move buttons is enabled only when its source list has
						// items.
						btnExtensionsBlockAll.Enabled = btnExtensionsBlockSelected.Enabled = lstAllowedExtensionsList.Items.Count > 0;
						btnExtensionsAllowAll.Enabled = btnExtensionsAllowSelected.Enabled = lstDisabledExtensionsList.Items.Count > 0;
					}
					else
					{
						// No saved selection: everything starts disabled, so only the allow
						// buttons are usable.
						lstDisabledExtensionsList.DataSource = hostExtensionList;
						lstDisabledExtensionsList.DataBind();

						btnExtensionsBlockSelected.Enabled = false;
						btnExtensionsBlockAll.Enabled = false;
					}
				}
			}
			else
			{
				// The panel's enabled state is left as the markup sets it in this case.
				rblExtensions.SelectedValue = "All";
			}
		}

		/// <summary>
		/// Defaults to unchecked, keeping false when the setting is missing or bool.Parse rejects
		/// it. The client script keeps WebDAV consistent without a postback: clicking this box
		/// unchecks the WebDAV box and disables it while secure files or share mode is on.
		/// </summary>
		private void SetupSecureFiles()
		{
			chxSecureFiles.Checked = false;
			string sScript = "";
			// ClientID is used so the script finds the rendered element, whatever prefix the
			// naming containers add.
			sScript = sScript + "var oEWD = document.getElementById('" + chxEnableWebDav.ClientID + "');";
			// A RadioButtonList renders each item with its index appended, so "_1" is the
			// share-mode radio.
			sScript = sScript + "var oUNC = document.getElementById('" + rdoRootFolderMode.ClientID + "_1');";
			// The parent element is checked too because a disabled checkbox can render inside a
			// disabled wrapper.
			sScript += "if (oEWD != null){oEWD.checked = false;oEWD.disabled = this.checked || oUNC.checked;if (oEWD.parentNode.disabled) oEWD.parentNode.disabled = oEWD.disabled;}";
			sScript = sScript + "alert('" + Localization.GetString("chxSecureFilesAlert.Text", LocalResourceFile) + "');";
			chxSecureFiles.Attributes.Add("onclick", sScript);
			// A parse failure is swallowed without logging, leaving the box unchecked.
			try
			{
				var sSecureFiles = (string)ModuleSettings["dl_SecureFiles"];
				if (sSecureFiles != null)
				{
					bool bSecureFiles = bool.Parse(sSecureFiles);
					chxSecureFiles.Checked = bSecureFiles;
				}
			}
			catch
			{
				// just suppress this issue
			}
		}

		/// <summary>
		/// Defaults to unchecked and shows a localized alert on click; unlike most settings here a
		/// failed parse is not logged. Turning this on or off in UpdateSettings rewrites
		/// web.config.
		/// </summary>
		private void SetupBigUploads()
		{
			chxBigUploads.Checked = false;
			string sScript = "alert('" + Localization.GetString("chxBigUploadsAlert.Text", LocalResourceFile) + "');";
			chxBigUploads.Attributes.Add("onclick", sScript);
			try
			{
				var sBigUploads = (string)ModuleSettings["dl_BigUploads"];
				if (sBigUploads != null)
				{
					bool bBigUploads = bool.Parse(sBigUploads);
					chxBigUploads.Checked = bBigUploads;
				}
			}
			catch
			{
				// just suppress this issue
			}
		}

		/// <summary>
		/// WebDAV can be chosen only in portal mode with secure files off; in any other case the
		/// box is unchecked and disabled whatever was saved. Relies on SetupSecureFiles and
		/// SetupRootFolder having already run.
		/// </summary>
		private void SetupEnableWebDav()
		{
			lblEnableWebDavCheck.Visible = false;
			lblEnableWebDavCheck.Text = "";
			cmdEnableWebDavCheck.ImageUrl = Localization.GetString("cmdEnableWebDavCheck.ImageUrl", LocalResourceFile);
			cmdEnableWebDavCheck.AlternateText = Localization.GetString("cmdEnableWebDavCheck.Text", LocalResourceFile);
			// Forced off first so a saved true cannot show through when the conditions below fail.
			chxEnableWebDav.Checked = false;
			chxEnableWebDav.Enabled = false;
			if (!chxSecureFiles.Checked && RootFolderModePortal)
			{
				chxEnableWebDav.Enabled = true;
				string scriptstring = "";
				scriptstring = scriptstring + "var oSF = document.getElementById('" + chxSecureFiles.ClientID + "');";
				scriptstring = scriptstring + "var oEWD = document.getElementById('" + chxEnableWebDav.ClientID + "');";
				scriptstring += "if (oSF != null && oEWD != null){";
				// Returning false from onclick cancels the click, so the box cannot be checked
				// while secure files is on; checking it otherwise shows the localized confirmation
				// alert.
				scriptstring = scriptstring + "if (oSF.checked){alert('" + Localization.GetString("chxEnableWebDavAlertNo.Text", LocalResourceFile) + "');return false;}";
				scriptstring = scriptstring + "else if (oEWD.checked){alert('" + Localization.GetString("chxEnableWebDavAlertYes.Text", LocalResourceFile) + "');}";
				scriptstring += "}";
				chxEnableWebDav.Attributes.Add("onclick", scriptstring);
				try
				{
					var sEnableWebDav = (string)ModuleSettings["dl_EnableWebDav"];
					if (sEnableWebDav != null)
					{
						bool bEnableWebDav = bool.Parse(sEnableWebDav);
						chxEnableWebDav.Checked = bEnableWebDav;
					}
				}
				catch
				{
					// just suppress this issue
				}
			}
		}
						
		/// <summary>
		/// Defaults to unchecked; a missing or unparsable setting keeps that default.
		/// </summary>
		private void SetupConfirmDownload()
		{
			chxConfirmDownload.Checked = false;
			try
			{
				var sConfirmDownload = (string)ModuleSettings["dl_ConfirmDownload"];
				if (sConfirmDownload != null)
				{
					bool bConfirmDownload = bool.Parse(sConfirmDownload);
					chxConfirmDownload.Checked = bConfirmDownload;
				}
			}
			catch
			{
				// just suppress this issue
			}
		}

		/// <summary>
		/// The only one of these module-level flags that defaults to on; a failed parse is logged.
		/// </summary>
		private void SetupDisplayMedia()
		{
			chxDisplayMedia.Checked = true;
			try
			{
				var sDisplayMedia = (string)ModuleSettings["dl_DisplayMedia"];
				if (sDisplayMedia != null)
				{
					var bDisplayMedia = bool.Parse(sDisplayMedia);
					chxDisplayMedia.Checked = bDisplayMedia;
				}
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}
		}

		/// <summary>
		/// Defaults to enabled with at most 5 versions. The maximum is read only while versioning
		/// is on, and a value that does not parse keeps "5".
		/// </summary>
		private void SetupVersioning()
		{
			chxVersioningEnabled.Checked = true;
			txtVersioningMaxNumber.Text = "5";
			try
			{
				string sVersioningEnabled = (string)ModuleSettings["dl_VersioningEnabled"];
				if (sVersioningEnabled != null)
				{
					bool bVersioningEnabled = bool.Parse(sVersioningEnabled);
					chxVersioningEnabled.Checked = bVersioningEnabled;
				}
				// If the enabled flag failed to parse, the catch skips this, and the box's enabled
				// state stays as the markup sets it.
				if (chxVersioningEnabled.Checked)
				{
					txtVersioningMaxNumber.Enabled = true;
					string sVersioningMaxNumber = (string)ModuleSettings["dl_VersioningMaxNumber"];
					if (sVersioningMaxNumber != null)
					{
						int iVersionsMaxNumer = int.Parse(sVersioningMaxNumber);
						txtVersioningMaxNumber.Text = iVersionsMaxNumer.ToString();
					}
				}
				else
				{
					txtVersioningMaxNumber.Enabled = false;
				}
			}
			catch
			{
				// just suppress this issue
			}
		}

		/// <summary>
		/// Defaults to unchecked; a missing or unparsable setting keeps that default.
		/// </summary>
		private void SetupSearch()
		{
			chxDORVATORSearchEnabled.Checked = false;
			try
			{
				var sDORVATORSearchEnabled = (string)ModuleSettings["dl_DORVATORSearchEnabled"];
				if (sDORVATORSearchEnabled != null)
				{
					bool bDORVATORSearchEnabled = bool.Parse(sDORVATORSearchEnabled);
					chxDORVATORSearchEnabled.Checked = bDORVATORSearchEnabled;
				}
			}
			catch
			{
				// just suppress this issue
			}
		}

		/// <summary>
		/// Days default to 120; a saved number is parsed and printed back, so "0090" shows as "90".
		/// </summary>
		private void SetupStats()
		{
			txtStatsLogDays.Text = "120";
			try
			{
				string sStatsLogDays = (string)ModuleSettings["dl_StatsLogDays"];
				if (sStatsLogDays != null)
				{
					// A value that is not a number is ignored silently and 120 stays.
					int iStatsLogDays = int.Parse(sStatsLogDays);
					txtStatsLogDays.Text = iStatsLogDays.ToString();
				}
			}
			catch
			{
				// just suppress this issue
			}
		}

        /// <summary>
        /// Style choices come from ModuleStyle.xml beside the control; a default item with value ""
        /// is always first, so saving it changes nothing on disk.
        /// </summary>
        private void SetupModuleStyle()
        {
			if (File.Exists(Server.MapPath(ResolveUrl("ModuleStyle.xml"))))
			{
				var objDSX = new DataSet();
                objDSX.ReadXml(Server.MapPath(ResolveUrl("ModuleStyle.xml")));
				if (objDSX.Tables.Count > 0)
				{
					ddlModuleStyle.DataSource = objDSX;
					ddlModuleStyle.DataBind();
				}
				// Inserted after binding so it stays at index 0 whatever the file holds.
				ddlModuleStyle.Items.Insert(0, new ListItem(Localization.GetString("ddlModuleStyleDefault.Text", LocalResourceFile), ""));
				try
				{
					// current setting
					var sModuleStyle = (string)ModuleSettings["dl_ModuleStyle"];
					if (!string.IsNullOrEmpty(sModuleStyle) && ddlModuleStyle.Items.FindByValue(sModuleStyle) != null) { ddlModuleStyle.SelectedValue = sModuleStyle; }
				}
				catch (Exception ex)
				{
                    DorvatorLog.Error(ex);	// just suppress this issue
				}
			}
			else
			{
				ddlModuleStyle.Items.Add(new ListItem(Localization.GetString("ddlModuleStyleDefault.Text", LocalResourceFile), ""));
			}
        }

        /// <summary>
        /// Box sizes come from BoxSize.xml, whose "value" column supplies both text and value;
        /// without the file only the default remains.
        /// </summary>
        private void SetupBoxSize()
        {
			string sFilename = Server.MapPath(ResolveUrl("BoxSize.xml"));
			if (File.Exists(sFilename))
			{
				var objDSX = new DataSet();
				objDSX.ReadXml(sFilename);
				if (objDSX.Tables.Count > 0)
				{
					ddlBoxSize.DataSource = objDSX;
					// Text and value come from the same column, so the stored setting is the size
					// string itself.
					ddlBoxSize.DataTextField = "value";
					ddlBoxSize.DataValueField = "value";
					ddlBoxSize.DataBind();
				}
				// The default's value "320x240" is inserted first, so a saved "320x240" selects it
				// even if the file lists that size as well, since FindByValue returns the first
				// match.
				ddlBoxSize.Items.Insert(0, new ListItem(Localization.GetString("ddlBoxSizeDefault.Text", LocalResourceFile), "320x240"));
				try
				{
					// current setting
					var sBoxSize = (string)ModuleSettings["dl_BoxSize"];
					if (!string.IsNullOrEmpty(sBoxSize) && ddlBoxSize.Items.FindByValue(sBoxSize) != null) { ddlBoxSize.SelectedValue = sBoxSize; }
				}
				catch (Exception ex)
				{
                    DorvatorLog.Error(ex);	// just suppress this issue
				}
			}
			else
			{
				ddlBoxSize.Items.Add(new ListItem(Localization.GetString("ddlBoxSizeDefault.Text", LocalResourceFile), "320x240"));
			}
        }
		
		/// <summary>
		/// Runs on the mode postback. SetupUI only re-adds script and CSS here, so the posted
		/// values stay; both restrict lists are enabled again and, with the toggle off, the one
		/// that does not match the mode is disabled.
		/// </summary>
		protected void cboMode_SelectedIndexChanged(object sender, EventArgs e)
		{
			// Needed so the script include and stylesheet are registered in this postback's
			// response.
			SetupUI();

			// enable both
			cboRestrictCategory.Enabled = true;
			cboRestrictFolder.Enabled = true;

			// based on the selected value, set up the other combo state
			if (!chxModeToggle.Checked)
			{
				if (cboMode.SelectedValue == "f")
				{
					// viewing folders, dont care which folder we are in, so category combobox can be safely disabled
					cboRestrictCategory.Enabled = false;
				}
				else
				{
					// viewing categories, dont care which category we are in, folder combobox can be safely disabled
					cboRestrictFolder.Enabled = false;
				}
			}
		}

		/// <summary>
		/// Same enable and disable rule as the mode handler, applied when the toggle itself
		/// changes.
		/// </summary>
		protected void chxModeToggle_CheckedChanged(object sender, EventArgs e)
		{
			SetupUI();

			// enable both
			cboRestrictCategory.Enabled = true;
			cboRestrictFolder.Enabled = true;

			// based on the selected value, set up the other combo state
			if (!chxModeToggle.Checked)
			{
				if (cboMode.SelectedValue == "f")
				{
					// viewing folders, dont care which folder we are in, so category combobox can be safely disabled
					cboRestrictCategory.Enabled = false;
				}
				else
				{
					// viewing categories, dont care which category we are in, folder combobox can be safely disabled
					cboRestrictFolder.Enabled = false;
				}
			}
		}

		/// <summary>
		/// Clearing "hide tree" turns the mode toggle back on and re-enables horizontal scroll
		/// without checking it; setting it repeats the forcing done in SetupHideTree.
		/// </summary>
		protected void chxHideTree_CheckedChanged(object sender, EventArgs e)
		{
			SetupUI();

			// enable
			chxModeToggle.Enabled = true;
			// The toggle is switched on before the test below, so showing the tree again always
			// leaves it on, whatever it was before the tree was hidden.
			chxModeToggle.Checked = true;
			chxHorizontalScroll.Enabled = true;

			cboRestrictCategory.Enabled = true;
			cboRestrictFolder.Enabled = true;


			// From here on it matches SetupHideTree: toggle and scroll off and locked, and one
			// restrict list disabled by mode.
			if (chxHideTree.Checked)
			{
				// automatically disable the mode toggle - and force to restrict by folder
				// its no use having category radio button selected
				chxModeToggle.Checked = false;
				chxModeToggle.Enabled = false;

				chxHorizontalScroll.Enabled = false;
				chxHorizontalScroll.Checked = false;

				// based on the selected value, set up the other combo state
				if (!chxModeToggle.Checked)
				{
					if (cboMode.SelectedValue == "f")
					{
						// viewing folders, dont care which folder we are in, so category combobox can be safely disabled
						cboRestrictCategory.Enabled = false;
					}
					else
					{
						// viewing categories, dont care which category we are in, folder combobox can be safely disabled
						cboRestrictFolder.Enabled = false;
					}
				}
			}
		}

		/// <summary>
		/// Switches between all extensions and a chosen subset. Moving to "All" empties both lists
		/// and disables the panel; any value other than "Selected" does the same.
		/// </summary>
		protected void rblExtensions_SelectedIndexChanged(object sender, EventArgs e)
		{
			
			switch (rblExtensions.SelectedValue)
			{
				case "All" :
					lstDisabledExtensionsList.Items.Clear();
					lstAllowedExtensionsList.Items.Clear();
					pnAllowedExtensions.Enabled = false;
					break;
				// Every host extension starts as disabled; binding replaces the disabled list's
				// items, and the allowed list starts empty because choosing "All" cleared it.
				case "Selected" :
					
					var hostExtensionList = DotNetNuke.Entities.Host.Host.AllowedExtensionWhitelist.AllowedExtensions.Select(ex => ex).OrderBy(ex => ex).ToList();
			        // With no host extensions the allow buttons are disabled and a message shown
			        // instead of binding.
			        if (hostExtensionList.Count > 0)
					{
						lstDisabledExtensionsList.DataSource = hostExtensionList;
						lstDisabledExtensionsList.DataBind();
					}
					else
					{
						// no Host File Extensions set
						btnExtensionsAllowAll.Enabled = false;
						btnExtensionsAllowSelected.Enabled = false;
						lblAllowedExtensionsMessage.Text = Localization.GetString("ExtensionsNoHostExtensions", LocalResourceFile);
					}

					// The allowed list starts empty after this switch, so the block buttons are
					// always disabled here.
					btnExtensionsBlockSelected.Enabled = false;
					btnExtensionsBlockAll.Enabled = false;
					pnAllowedExtensions.Enabled = true;
					
					break;
				// Treated as "All".
				default :
					lstDisabledExtensionsList.Items.Clear();
					lstAllowedExtensionsList.Items.Clear();
					pnAllowedExtensions.Enabled = false;
					break;
			}
		}

		/// <summary>
		/// Shared by all four move buttons and dispatched on the clicked button's CommandName. The
		/// allowedExtensions list is scratch space for whichever direction is moving; after each
		/// move the target list is rebuilt sorted and the button states are recomputed from the
		/// list counts.
		/// </summary>
		protected void btnExtensionsMove_Click(object sender, ImageClickEventArgs e)
		{
			var imageButton = sender as ImageButton;
			// A sender that is not an ImageButton moves nothing and only refreshes the button
			// states below.
			var allowedExtensions = new List<string>();
			if (imageButton != null)
			{
				switch (imageButton.CommandName)
				{
					// Merges both lists, sorts them and rebinds them all to the allowed list,
					// leaving the disabled list empty.
					case "AllowAll" :
						allowedExtensions.AddRange(lstAllowedExtensionsList.Items.Cast<ListItem>().Select(item => item.Text));
						allowedExtensions.AddRange(lstDisabledExtensionsList.Items.Cast<ListItem>().Select(item => item.Text));
						lstDisabledExtensionsList.Items.Clear();
						lstAllowedExtensionsList.Items.Clear();
						allowedExtensions.Sort();
						lstAllowedExtensionsList.DataSource = allowedExtensions;
						lstAllowedExtensionsList.DataBind();
						lblAllowedExtensionsMessage.Text = Localization.GetString("ExtensionsEnabled", LocalResourceFile);
						break;
					case "AllowSelected" :
						// SelectedIndex is -1 when nothing is selected, in which case a prompt is
						// shown and nothing moves.
						if (lstDisabledExtensionsList.SelectedIndex > -1)
						{
							allowedExtensions.AddRange(lstDisabledExtensionsList.Items.Cast<ListItem>().Where(item => item.Selected).Select(item => item.Text));
							// Remove by string takes out the item whose text and value equal it,
							// which holds for these lists because they were bound from plain
							// strings. For example disabled doc, pdf and zip with pdf selected and
							// allowed txt gives disabled doc, zip and allowed pdf, txt.
							allowedExtensions.ForEach(extension => lstDisabledExtensionsList.Items.Remove(extension));
							allowedExtensions.AddRange(lstAllowedExtensionsList.Items.Cast<ListItem>().Select(item => item.Text));
							allowedExtensions.Sort();
							lstAllowedExtensionsList.Items.Clear();
							lstAllowedExtensionsList.DataSource = allowedExtensions;
							lstAllowedExtensionsList.DataBind();
							lblAllowedExtensionsMessage.Text = Localization.GetString("ExtensionsEnabled", LocalResourceFile);
						}
						else
						{
							lblAllowedExtensionsMessage.Text = Localization.GetString("ExtensionsSelectDisabledExtension", LocalResourceFile);
						}
						break;
					case "BlockSelected" :
						if (lstAllowedExtensionsList.SelectedIndex > -1)
						{
							allowedExtensions.AddRange(lstAllowedExtensionsList.Items.Cast<ListItem>().Where(item => item.Selected).Select(item => item.Text));
							allowedExtensions.ForEach(extension => lstAllowedExtensionsList.Items.Remove(extension));
							allowedExtensions.AddRange(lstDisabledExtensionsList.Items.Cast<ListItem>().Select(item => item.Text));
							allowedExtensions.Sort();
							lstDisabledExtensionsList.Items.Clear();
							lstDisabledExtensionsList.DataSource = allowedExtensions;
							lstDisabledExtensionsList.DataBind();
							lblAllowedExtensionsMessage.Text = Localization.GetString("ExtensionsDisabled", LocalResourceFile);
						}
						else
						{
							lblAllowedExtensionsMessage.Text = Localization.GetString("ExtensionsSelectAllowedExtension", LocalResourceFile);
						}
						break;
					case "BlockAll" :
						allowedExtensions.AddRange(lstAllowedExtensionsList.Items.Cast<ListItem>().Select(item => item.Text));
						allowedExtensions.AddRange(lstDisabledExtensionsList.Items.Cast<ListItem>().Select(item => item.Text));
						lstDisabledExtensionsList.Items.Clear();
						lstAllowedExtensionsList.Items.Clear();
						allowedExtensions.Sort();
						lstDisabledExtensionsList.DataSource = allowedExtensions;
						lstDisabledExtensionsList.DataBind();
						lblAllowedExtensionsMessage.Text = Localization.GetString("ExtensionsDisabled", LocalResourceFile);
						break;
				}
			}
			// Each pair of buttons is enabled only when its source list still has items, so an
			// empty list cannot be moved from.
			btnExtensionsBlockAll.Enabled = btnExtensionsBlockSelected.Enabled = lstAllowedExtensionsList.Items.Count > 0;
			btnExtensionsAllowAll.Enabled = btnExtensionsAllowSelected.Enabled = lstDisabledExtensionsList.Items.Count > 0;
		}

		/// <summary>
		/// Rebuilds the root folder editor for the newly chosen mode and records what it shows as
		/// the current root. On this postback the shown root comes from RootFolderPrevious, and the
		/// sync button goes back to asking for confirmation.
		/// </summary>
		protected void rdoRootFolderMode_SelectedIndexChanged(object sender, EventArgs e)
		{
			SetupUI();
			// Called again after SetupUI because on a postback SetupUI does not touch the root
			// folder controls.
			SetupRootFolderMode();
			if (RootFolderModePortal)
			{
				// Portal
				RootFolderCurrent = cboRootFolder.SelectedValue;
				// In portal mode WebDAV follows the secure-files box; in share mode it is forced
				// off and locked, matching SetupEnableWebDav.
				chxEnableWebDav.Enabled = !chxSecureFiles.Checked;
			}
			else
			{
                // UNC Share
				RootFolderCurrent = txtRootFolder.Text;
				chxEnableWebDav.Enabled = false;
				chxEnableWebDav.Checked = false;
			}

			// Restores the confirm prompt, undoing any "return false;" the enable handler put on
			// the sync button.
			string sMessage = Localization.GetString("cmdRootFolderSyncAlert.Text", LocalResourceFile);
		 	cmdRootFolderSync.Attributes.Remove("onclick");
			cmdRootFolderSync.Attributes.Add("onclick", "return confirm('" + sMessage + "');");
			cmdRootFolderSync.AlternateText = Localization.GetString("cmdRootFolderSync.Text", LocalResourceFile);
			cmdRootFolderSync.ImageUrl = Localization.GetString("cmdRootFolderSync.ImageUrl", LocalResourceFile);
		}

		/// <summary>
		/// Records the list selection as the current root, which UpdateSettings and the sync
		/// handler compare with RootFolderPrevious.
		/// </summary>
		protected void cboRootFolder_SelectedIndexChanged(object sender, EventArgs e)
		{
			SetupUI();
			RootFolderCurrent = cboRootFolder.SelectedValue;
		}

		/// <summary>
		/// Locks or unlocks the root editor. Unlocking, or locking with a choice different from
		/// RootFolderPrevious, disables syncing; locking with no change restores the confirm
		/// prompt. Locking with a different choice puts the saved root back: with previous "A" and
		/// list choice "B" the list returns to "A" and RootFolderCurrent becomes "A".
		/// </summary>
		protected void cmdRootFolderEnable_Click(object sender, ImageClickEventArgs e)
		{
			SetupUI();
			cmdRootFolderSync.Style.Add("cursor", "hand");
			string sMessage;
			if (RootFolderModePortal)
			{
				// Captured before the lock flips, so the comparison below sees what was chosen
				// while the list was unlocked.
				RootFolderCurrent = cboRootFolder.SelectedValue;
				cboRootFolder.Enabled = !cboRootFolder.Enabled;
				// Enabled here means the click just unlocked the list.
				if (cboRootFolder.Enabled || RootFolderCurrent != RootFolderPrevious)
				{
					if (!cboRootFolder.Enabled)
					{
						// Assigning a SelectedValue that is not in the list throws, so a previous
						// root with no list item falls to the catch.
						try
						{
							cmdRootFolderEnable.Attributes.Add("onclick", "alert('" + Localization.GetString("cmdRootFolderEnableAlert.Text", LocalResourceFile) + "');");
							cboRootFolder.SelectedValue = RootFolderPrevious;
							RootFolderCurrent = RootFolderPrevious;
						}
						catch
						{
							// Fallback: the "unspecified" item is shown and the current root
							// becomes the portal home path.
							cboRootFolder.SelectedIndex = 0;
							RootFolderCurrent = PortalRootFolderPath;
						}
					}
					else
					{
						cmdRootFolderEnable.Attributes.Remove("onclick");
						cmdRootFolderEnable.ImageUrl = Localization.GetString("cmdRootFolderEnable2.ImageUrl", LocalResourceFile);
					}
					// While a change is pending the sync button is disabled on the client and
					// shown with its off image and a plain cursor.
					cmdRootFolderSync.Attributes.Add("onclick", "return false;");
					cmdRootFolderSync.AlternateText = Localization.GetString("cmdRootFolderSyncOff.Text", LocalResourceFile);
					cmdRootFolderSync.ImageUrl = Localization.GetString("cmdRootFolderSyncOff.ImageUrl", LocalResourceFile);
					cmdRootFolderSync.Style.Add("cursor", "default");
				}
				else
				{
					// Unchanged and locked: the lock image and alert come back and sync is allowed
					// again after confirmation.
					cmdRootFolderEnable.ImageUrl = Localization.GetString("cmdRootFolderEnable.ImageUrl", LocalResourceFile);
					cmdRootFolderEnable.Attributes.Add("onclick", "alert('" + Localization.GetString("cmdRootFolderEnableAlert.Text", LocalResourceFile) + "');");
					sMessage = Localization.GetString("cmdRootFolderSyncAlert.Text", LocalResourceFile);
					cmdRootFolderSync.Attributes.Remove("onclick");
					cmdRootFolderSync.Attributes.Add("onclick", "return confirm('" + sMessage + "');");
					cmdRootFolderSync.AlternateText = Localization.GetString("cmdRootFolderSync.Text", LocalResourceFile);
					cmdRootFolderSync.ImageUrl = Localization.GetString("cmdRootFolderSync.ImageUrl", LocalResourceFile);
				}
			}
			else
			{
				// Same three cases for the share box; RootFolderPrevious is at worst "", so the
				// ToLower calls below always have a value.
				RootFolderCurrent = txtRootFolder.Text;
				txtRootFolder.Enabled = !txtRootFolder.Enabled;
				// The share path is compared case-insensitively. The portal branch compares
				// exactly, its values keeping the case of the disk.
				if (txtRootFolder.Enabled || RootFolderCurrent.ToLower() != RootFolderPrevious.ToLower())
				{
					if (!txtRootFolder.Enabled)
					{
						cmdRootFolderEnable.Attributes.Add("onclick", "alert('" + Localization.GetString("cmdRootFolderEnableAlert.Text", LocalResourceFile) + "');");
						txtRootFolder.Text = RootFolderPrevious;
						RootFolderCurrent = RootFolderPrevious;
					}
					else
					{
						cmdRootFolderEnable.Attributes.Remove("onclick");
						cmdRootFolderEnable.ImageUrl = Localization.GetString("cmdRootFolderEnable2.ImageUrl", LocalResourceFile);
					}
					cmdRootFolderSync.Attributes.Add("onclick", "return false;");
					cmdRootFolderSync.AlternateText = Localization.GetString("cmdRootFolderSyncOff.Text", LocalResourceFile);
					cmdRootFolderSync.ImageUrl = Localization.GetString("cmdRootFolderSyncOff.ImageUrl", LocalResourceFile);
					cmdRootFolderSync.Style.Add("cursor", "default");
				}
				else
				{
					cmdRootFolderEnable.ImageUrl = Localization.GetString("cmdRootFolderEnable.ImageUrl", LocalResourceFile);
					cmdRootFolderEnable.Attributes.Add("onclick", "alert('" + Localization.GetString("cmdRootFolderEnableAlert.Text", LocalResourceFile) + "');");
					sMessage = Localization.GetString("cmdRootFolderSyncAlert.Text", LocalResourceFile);
					cmdRootFolderSync.Attributes.Remove("onclick");
					cmdRootFolderSync.Attributes.Add("onclick", "return confirm('" + sMessage + "');");
					cmdRootFolderSync.AlternateText = Localization.GetString("cmdRootFolderSync.Text", LocalResourceFile);
					cmdRootFolderSync.ImageUrl = Localization.GetString("cmdRootFolderSync.ImageUrl", LocalResourceFile);
				}
			}
		}

        /// <summary>
        /// Syncs only when no root change is pending: the current and previous roots must be equal
        /// and the editor locked. Otherwise the click does nothing, which backs up the client-side
        /// "return false;".
        /// </summary>
        protected void cmdRootFolderSync_Click(object sender, ImageClickEventArgs e)
		{
			SetupUI();
			// The editor that matters depends on the mode: the list in portal mode, the text box
			// for a share.
			var bEditRootFolder = RootFolderModePortal ? cboRootFolder.Enabled : txtRootFolder.Enabled;
			// Exact comparison, so in share mode a root differing only in case counts as pending
			// here even though the enable handler ignores case.
			if (RootFolderCurrent == RootFolderPrevious && !bEditRootFolder)
			{
                SyncThreadStart();
			}
		}

		/// <summary>
		/// Tests whether the web server accepts WebDAV-style writes on the selected portal folder
		/// by sending it an OPTIONS request. For a share, only a fixed message is shown.
		/// </summary>
		protected void cmdEnableWebDavCheck_Click(object sender, ImageClickEventArgs e)
		{
			SetupUI();
			string sValidate;
			if (RootFolderModePortal)
			{
				try
				{
					// The physical folder path is turned into an absolute URL by PathHelper; an
					// empty selection or a path it cannot convert throws, and the catch shows that
					// message.
					var objWebRequest = (HttpWebRequest)WebRequest.Create(new Uri(PathHelper.PhysicalToAbsolute(cboRootFolder.SelectedValue)));
					objWebRequest.Method = "OPTIONS";
					objWebRequest.Timeout = 5000;
					WebResponse objWebResponse = objWebRequest.GetResponse();
					// If the response has no Allow header this is null, and the test below throws
					// into the catch.
					string sAllowedVerbs = objWebResponse.Headers["Allow"];
					// Substring test ignoring case: an Allow header of "GET, HEAD, PUT" passes
					// because it contains "PUT"; MOVE or COPY alone also pass.
					if (sAllowedVerbs.ToUpper().IndexOf("PUT") >= 0
						|| sAllowedVerbs.ToUpper().IndexOf("MOVE") >= 0
						|| sAllowedVerbs.ToUpper().IndexOf("COPY") >= 0)
					{
						sValidate = Localization.GetString("cmdEnableWebDavCheckOK.Text", LocalResourceFile);
					}
					else
					{
						sValidate = Localization.GetString("cmdEnableWebDavCheckKO.Text", LocalResourceFile);
					}
				}
				catch (Exception ex)
				{
					// Timeouts, error status codes and the cases above all end here, showing the
					// exception message HTML-encoded instead of a verdict.
					sValidate = Security.GetHtmlSafeText(ex.Message);
				}
			}
			else
			{
                // UNC Share
				sValidate = Localization.GetString("cmdEnableWebDavCheckKOUNCShare.Text", LocalResourceFile);
			}
			// The label starts hidden from SetupEnableWebDav and is shown only after a check.
			lblEnableWebDavCheck.Visible = true;
			lblEnableWebDavCheck.Text = sValidate;
		}

		/// <summary>
		/// Unchecking shows "0" and locks the box. UpdateSettings does not save that "0": with
		/// versioning off it saves its own default of 5.
		/// </summary>
		protected void chxVersioningEnabled_CheckedChanged(object sender, EventArgs e)
		{
			SetupUI();
			txtVersioningMaxNumber.Enabled = true;
			if (chxVersioningEnabled.Checked== false)
			{
				// The text box's enabled state is reset first, so checking again unlocks it with
				// whatever value it last had.
				txtVersioningMaxNumber.Text = "0";
				txtVersioningMaxNumber.Enabled = false;
			} 
		}

		/// <summary>
		/// The null directory and int.MinValue folder id mark a manual sync;
		/// GetManualSynchronizationParameter then takes the directory from the root folder control.
		/// </summary>
		private void SyncThreadStart()
		{
			// !!! manual synchronization
			SyncThreadStart(null, int.MinValue);
		}

		/// <summary>
		/// Starts the sync on a new thread and returns without waiting, so the page response goes
		/// out while the sync runs. A new Thread is a foreground thread unless IsBackground is set.
		/// </summary>
		private void SyncThreadStart( FileSystemInfo directoryInfo, Int32 folderId)
		{
			RegisterSyncPopup();
			var oSynchronizationParameter = GetManualSynchronizationParameter(directoryInfo, folderId);
			var objScheduleItem = new Synchronization(oSynchronizationParameter);
			// The thread runs SyncThread on a Synchronization built from a parameter object that
			// already holds every request value it needs.
			var oThread = new Thread(objScheduleItem.SyncThread);
			oThread.Start();
		}

		/// <summary>
		/// Defines popUp2 and calls it immediately, so the browser opens this portal's sync log as
		/// soon as the page loads after the sync starts. The window is 340 by 390 pixels at 50, 50.
		/// </summary>
		private void RegisterSyncPopup()
		{
			string sScript = "";
			sScript += "<script language='javascript'>";
			sScript += "\tfunction popUp2(sUrl, sTitle) {";
			sScript += "\t\tvar oWin = window.open(sUrl, sTitle, 'toolbar=0,scrollbars=1,location=0,statusbar=0,menubar=0,resizable=1,width=340,height=390,left=50,top=50');";
			sScript += "\t\toWin.focus();";
			sScript += "\t}";
			// The log URL has the same form as in SetupRootFolderSync, logs/SyncLog_p plus the
			// portal id.
			sScript += "\tpopUp2('" + ResolveUrl("logs/SyncLog_p" + PortalId + ".htm") + "', 'SyncLog')";
			sScript += "</script>";
			// This is a client script block, registered separately from the startup script that
			// OnPreRender adds under the same key.
			Page.ClientScript.RegisterClientScriptBlock(GetType(), "DocumentLibrarySettings", sScript);
		}

		/// <summary>
		/// Copies everything the sync thread needs out of the request: portal, module, user,
		/// secure-files flag, mode, the mapped logs folder and, where possible, the Windows
		/// identity token. A missing directory is filled from the root folder control for the
		/// current mode.
		/// </summary>
		private SynchronizationParameter GetManualSynchronizationParameter(FileSystemInfo directoryInfo, Int32 folderId)
		{
			// SecureFiles and RootFolderModePortal come from the controls as they stand, so they
			// may differ from what is saved if the form was edited without saving.
			var oSynchronizationParameter = new SynchronizationParameter
				                          {
					                          DirectoryInfo = directoryInfo,
					                          FolderId = folderId,
					                          PortalRootFolder = PortalSettings.HomeDirectoryMapPath.TrimEnd('\\'),
					                          PortalId = PortalId,
					                          TabModuleId = TabModuleId,
					                          ModuleId = ModuleId,
					                          RootFolderModePortal = RootFolderModePortal,
					                          UserId = UserId,
					                          UserName = UserInfo.Username,
					                          UserFullName = UserInfo.Profile.FullName,
					                          SecureFiles = chxSecureFiles.Checked,
					                          LogsFolderPath = Server.MapPath(ResolveUrl("logs"))
				                          };

			try
			{
				// The token is passed only when the current Windows identity is not the system
				// account; any failure reading it is logged and the parameter goes without a
				// token.
				if (!WindowsIdentity.GetCurrent().IsSystem)
				{
					oSynchronizationParameter.WindowsIdentityToken = WindowsIdentity.GetCurrent().Token;
				}
			}
			catch (Exception ex)
			{
                DorvatorLog.Error(ex);	// just suppress this issue
			}

			// Set only for manual syncs; UpdateSettings passes its own directory.
			if (oSynchronizationParameter.DirectoryInfo == null)
			{
				if (oSynchronizationParameter.RootFolderModePortal)
				{
					// In portal mode an "unspecified" selection leaves DirectoryInfo null; in
					// share mode the text box is used as is, even if empty.
					if (cboRootFolder.SelectedValue != "") { oSynchronizationParameter.DirectoryInfo = new DirectoryInfo(cboRootFolder.SelectedValue); }
				}
				else
				{
					oSynchronizationParameter.DirectoryInfo = new DirectoryInfo(txtRootFolder.Text);
				}
			}
			return oSynchronizationParameter;
		}

		#endregion

		#region "Base Method Implementations"

		/// <summary>
		/// Saves the form: tab-module settings for this placement first, then module settings for
		/// every module of this kind. The order matters because a share path that cannot be listed
		/// returns early, keeping the tab-module values already written and skipping everything
		/// after. The root folder rebuild, file renames, web.config edits and style copies run only
		/// when their setting actually changed.
		/// </summary>
		public override void UpdateSettings()
		{
			// save secure folders setting (if not done so already) for
			// security base class itself
			Security.SecureFiles = chxSecureFiles.Checked;
			// Security gets the portal home path with its trailing backslash trimmed, the same
			// form PortalRootFolderPath and the list values use.
			var portalRootFolderLowerCase = PortalSettings.HomeDirectoryMapPath;
			Security.PortalRootFolder = portalRootFolderLowerCase.TrimEnd('\\');

			try
			{
				var controller = new ModuleController();
				// These settings apply to this placement of the module only.
				controller.UpdateTabModuleSetting(TabModuleId, "dl_ModeId", cboMode.SelectedValue);
				controller.UpdateTabModuleSetting(TabModuleId, "dl_ModeToggle", chxModeToggle.Checked.ToString());
				// With the toggle off only the restriction that matches the mode is kept and the
				// other is cleared; with it on both are saved as selected.
				if (!chxModeToggle.Checked)
				{
					if (cboMode.SelectedValue == "f")
					{
						// restrict by folder
						controller.UpdateTabModuleSetting(TabModuleId, "dl_RestrictFolderId", cboRestrictFolder.SelectedValue);
						controller.UpdateTabModuleSetting(TabModuleId, "dl_RestrictCategoryId", "");
					}
					else
					{
						// restrict by category
						controller.UpdateTabModuleSetting(TabModuleId, "dl_RestrictFolderId", "");
						controller.UpdateTabModuleSetting(TabModuleId, "dl_RestrictCategoryId", cboRestrictCategory.SelectedValue);
					}
				}
				else
				{
					controller.UpdateTabModuleSetting(TabModuleId, "dl_RestrictFolderId", cboRestrictFolder.SelectedValue);
					controller.UpdateTabModuleSetting(TabModuleId, "dl_RestrictCategoryId", cboRestrictCategory.SelectedValue);
				}
				// Tree, navigation and paging settings are saved as posted, with booleans written
				// as "True" or "False".
				controller.UpdateTabModuleSetting(TabModuleId, "dl_TreeStyle", cboTreeStyle.SelectedValue);
				controller.UpdateTabModuleSetting(TabModuleId, "dl_HideTree", chxHideTree.Checked.ToString());
				controller.UpdateTabModuleSetting(TabModuleId, "dl_HorizontalScroll", chxHorizontalScroll.Checked.ToString());

				controller.UpdateTabModuleSetting(TabModuleId, "dl_DisplayNavigation", chxDisplayNavigation.Checked.ToString());
				controller.UpdateTabModuleSetting(TabModuleId, "dl_ItemsPerPage", cboItemsPerPage.SelectedValue);
				// Empty or non-numeric text saves "" and clears the setting; "007" is saved as
				// "7".
				var sDisplayLength = string.Empty;
				try
				{
					var iDisplayLength = int.Parse(txtDisplayLength.Text);
					sDisplayLength = iDisplayLength.ToString();
				}
				catch (Exception ex)
				{
                    DorvatorLog.Error(ex);	// just suppress this issue
				}
				controller.UpdateTabModuleSetting(TabModuleId, "dl_DisplayLength", sDisplayLength);
				controller.UpdateTabModuleSetting(TabModuleId, "dl_DisplayDocumentIcon", chxDisplayDocumentIcon.Checked.ToString());
				controller.UpdateTabModuleSetting(TabModuleId, "dl_DisplayDocumentDescription", chxDisplayDocumentDescription.Checked.ToString());
				controller.UpdateTabModuleSetting(TabModuleId, "dl_DisplayDocumentSize", chxDisplayDocumentSize.Checked.ToString());
				controller.UpdateTabModuleSetting(TabModuleId, "dl_DisplayDocumentUploaded", chxDisplayDocumentUploaded.Checked.ToString());
				controller.UpdateTabModuleSetting(TabModuleId, "dl_DisplayDocumentModified", chxDisplayDocumentModified.Checked.ToString());

				// Written only when changed; if the write throws, the old value is written back.
				var sGridLayout = (string)TabModuleSettings["dl_GridLayout"];
				if (sGridLayout != ddlGridLayout.SelectedValue)
				{
					try
					{
						controller.UpdateTabModuleSetting(TabModuleId, "dl_GridLayout", ddlGridLayout.SelectedValue);
					}
					catch
					{
						// A failure here is not caught locally, so it would end the save through
						// the outer catch.
						controller.UpdateTabModuleSetting(TabModuleId, "dl_GridLayout", sGridLayout);
					}
				}
				var sThumbnailBackColor = (string)TabModuleSettings["dl_ThumbnailBackgroundColor"];
				// An invalid colour leaves the stored one untouched without any message; see
				// IsColorValid for what passes.
				if (IsColorValid(txtThumbnailBackColor.Text))
				{
					if (sThumbnailBackColor != txtThumbnailBackColor.Text)
					{
						try
						{
							// A new colour deletes this placement's cached thumbnails, the files
							// starting with TabModuleId and "_" (for example "412_*.*" for tab
							// module 412), before the colour is saved; a delete failure is logged
							// and the save goes on.
							var sThumbnailFolderPath = Security.ThumbnailFolderPath;
							foreach (var sFilename in Directory.GetFiles(sThumbnailFolderPath, TabModuleId + "_*.*"))
							{
								File.Delete(sFilename);
							}
						}
						catch (Exception ex)
						{
                            DorvatorLog.Error(ex);	// just suppress this issue
						}
						controller.UpdateTabModuleSetting(TabModuleId, "dl_ThumbnailBackgroundColor", txtThumbnailBackColor.Text);
					}
				}
				
				// Encodes the checked radio in the "Column|direction" form SetupDisplayGrid parses
				// back.
				var sSortByDocument = string.Empty;
				if (rdoSortByDocumentNameAsc.Checked)
				{
					sSortByDocument = "DocumentName|asc";
				}
				else if (rdoSortByDocumentNameDesc.Checked)
				{
					sSortByDocument = "DocumentName|desc";
				}
				else if (rdoSortByDocumentSizeAsc.Checked)
				{
					sSortByDocument = "DocumentSize|asc";
				}
				else if (rdoSortByDocumentSizeDesc.Checked)
				{
					sSortByDocument = "DocumentSize|desc";
				}
				else if (rdoSortByDocumentUploadedAsc.Checked)
				{
					sSortByDocument = "DocumentDate_Uploaded|asc";
				}
				else if (rdoSortByDocumentUploadedDesc.Checked)
				{
					sSortByDocument = "DocumentDate_Uploaded|desc";
				}
				else if (rdoSortByDocumentModifiedAsc.Checked)
				{
					sSortByDocument = "DocumentDate_Modified|asc";
				}
				else if (rdoSortByDocumentModifiedDesc.Checked)
				{
					sSortByDocument = "DocumentDate_Modified|desc";
				}
				// If no radio is checked the previous sort is kept.
				if (sSortByDocument != string.Empty)
				{
					controller.UpdateTabModuleSetting(TabModuleId, "dl_SortByDocument", sSortByDocument);
				}

				// Fetched once and reused for every module-level write below.
				var oModules = GetModulesInfo();
				if (!RootFolderModePortal)
				{
					// Forward slashes become backslashes, so "//server/share/docs" is stored as
					// "\\server\share\docs".
					txtRootFolder.Text = txtRootFolder.Text.Replace("/", "\\");
					try
					{
						var directoryInfo = new DirectoryInfo(txtRootFolder.Text);
						// Listing the folder proves the server process can read it; any failure
						// flags dl_RootFolderError on this placement and returns before any module
						// setting is written.
						directoryInfo.GetFileSystemInfos();
					}
					catch
					{
						controller.UpdateTabModuleSetting(TabModuleId, "dl_RootFolderError", "true");
						return;
					}
					RootFolderCurrent = txtRootFolder.Text;
				}

				// A new, non-empty root rebuilds the folder records: every folder record of the
				// portal is deleted, one record for the new root is inserted and a sync from it is
				// started on a background thread. An empty current root (the "unspecified" item)
				// changes nothing.
				if (RootFolderCurrent != RootFolderPrevious && RootFolderCurrent != "")
				{
					var objController = new DocumentLibraryController();
			        // This is portal-wide and happens before the new root is inserted, so the sync
			        // thread repopulates the records under the new root.
			        objController.DeleteFolderAll(PortalId);

					// Portal : cboRootFolder.SelectedValue ; UNC Share : txtRootFolder.Text
					var directoryInfo = RootFolderModePortal ? new DirectoryInfo(cboRootFolder.SelectedValue) : new DirectoryInfo(txtRootFolder.Text);
					// The id returned for the new root record goes to the sync thread together
					// with the directory.
					var iFolderId = objController.InsertFolder(-1, directoryInfo.Name.Trim(), directoryInfo.FullName, false, false, "", PortalId);
					SyncThreadStart(directoryInfo, iFolderId);

					// Stored versions belong to the old folder tree, so the whole versioning
					// folder is deleted; a failure is logged and ignored.
					try {if(Directory.Exists(Security.VersioningFolderPath)) Directory.Delete(Security.VersioningFolderPath, true);} 
					catch (Exception ex) {DorvatorLog.Error(ex);}	// just suppress this issue

					// A folder restriction may point at a record that no longer exists after the
					// rebuild; if the lookup finds nothing, the restriction is cleared on every
					// module of this kind.
					if (TabModuleSettings["dl_RestrictFolderId"] != null && (string)TabModuleSettings["dl_RestrictFolderId"] != "")
					{
						var iRestrictFolderId = int.Parse(TabModuleSettings["dl_RestrictFolderId"].ToString());
						DocumentLibraryInfoFolder objFolder = objController.SelectFolder(iRestrictFolderId, UserId);
						if (objFolder == null)
						{
							// Written through each module's TabModuleID, so every placement loses
							// the stale restriction, not just this one.
							foreach (ModuleInfo oModule in oModules)
							{
								controller.UpdateTabModuleSetting(oModule.TabModuleID, "dl_RestrictFolderId", "");
							}
						}
					}
				}

				// Used only in share mode, to take the share folder's last path segment as the
				// stored name.
				DirectoryInfo oRootFolderPortalOld = null;
				if (!RootFolderModePortal)
				{
					oRootFolderPortalOld = new DirectoryInfo(txtRootFolder.Text);
				}
				// Portal mode stores the list text with every "... " removed, so "... ... Docs" is
				// saved as "Docs", plus the full path; share mode stores the folder name and the
				// typed path. The mode is stored as "P" or "UNC" for every module of this kind.
				foreach (ModuleInfo oModule in oModules)
				{
					// Portal : cboRootFolder.SelectedValue ; UNC Share : txtRootFolder.Text
					if (rdoRootFolderMode.SelectedIndex == 0)
					{
						// "Portal" - "P" - stores folder name only
						controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", cboRootFolder.SelectedItem.Text.Replace("... ", ""));
						controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", cboRootFolder.SelectedValue);
					}
					if (!RootFolderModePortal)
					{
						// "UNC Share" - "UNC" - stores fullname
						if (oRootFolderPortalOld != null) { controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderName", oRootFolderPortalOld.Name); }
						controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderPath", txtRootFolder.Text);
					}
					// Saving the mode here is what RootFolderModePortalPrevious reads on the next
					// load.
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_RootFolderMode", rdoRootFolderMode.SelectedValue);
				}

				// "All" saves an empty list; "Selected" joins the allowed list's values with
				// commas, so pdf and zip give "pdf,zip" and an empty allowed list gives "".
				var sEnabledExtensions = rblExtensions.SelectedValue;
				var sAllowedExtensions = string.Empty;
				if (sEnabledExtensions == "Selected")
				{
					// Aggregate leaves a trailing comma after each value, which Trim(',') removes.
					sAllowedExtensions = 
						lstAllowedExtensionsList.Items.Cast<ListItem>().Aggregate(sAllowedExtensions,
				                                                                  (current, listItem) =>
				                                                                  current + (listItem.Value + ",")).Trim(',');
				}
				// Both values go to every module of this kind, so all of them share one extension
				// policy.
				foreach (ModuleInfo oModule in oModules)
				{
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_EnabledExtensions", sEnabledExtensions);
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_AllowedExtensions", sAllowedExtensions);
				}

				// secure folders
				var bSecureFiles = chxSecureFiles.Checked;
				// The old flag is read from this module's settings; an unparsable old value counts
				// as false, so switching to true from it triggers a rename.
				var bSecureFilesOld = false;
				if (ModuleSettings["dl_SecureFiles"] != null && ModuleSettings["dl_SecureFiles"].ToString() != "")
				{
					try
					{
						bSecureFilesOld = bool.Parse(ModuleSettings["dl_SecureFiles"].ToString());
					}
					catch (Exception ex)
					{
                        DorvatorLog.Error(ex);	// just suppress this issue
					}
				}
				foreach (ModuleInfo oModule in oModules)
				{
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_SecureFiles", bSecureFiles.ToString());
				}
				// A changed flag renames the files on disk and in the database and then syncs,
				// after all modules have the new value.
				if (bSecureFiles != bSecureFilesOld)
				{
					// save it agian since it is use in renaming file
					Security.SecureFiles = bSecureFiles;
					// RenameFiles uses the root folder controls as posted, so the rename runs
					// under the root being saved.
					RenameFiles();
				}

				// http uploads
				var bBigUploads = false;
				// The old value is parsed the same way as for secure files; only a change in
				// either direction edits web.config.
				if (ModuleSettings["dl_BigUploads"] != null && ModuleSettings["dl_BigUploads"].ToString() != "")
				{
					try
					{
						bBigUploads = bool.Parse(ModuleSettings["dl_BigUploads"].ToString());
					}
					catch (Exception ex)
					{
                        DorvatorLog.Error(ex);	// just suppress this issue
					}
				}
				// The new value is saved for every module before web.config is touched, so a
				// failure below still leaves the setting saved.
				var bBigUploadsNew = chxBigUploads.Checked;
				foreach (ModuleInfo oModule in oModules)
				{
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_BigUploads", bBigUploadsNew.ToString());
				}
				// Turning big uploads on adds the upload module's configuration to web.config.
				// Each element is added only when missing, so running this again changes nothing.
				// Saving web.config makes ASP.NET restart the application.
				if (bBigUploadsNew && !bBigUploads)
				{
					#region "Add DotNetNuke.Professional.Brettle.Web.NeatUpload.dll to modules"
					// add "DotNetNuke.Professional.Brettle.Web.NeatUpload.dll" to modules chained
					var sWebConfigFilenameLog = Globals.ApplicationMapPath + "\\web.config";
					// A timestamped copy is made before the file is loaded and rewritten; see
					// CopyWebConfig.
					CopyWebConfig(sWebConfigFilenameLog);
					var objXmlDocument = new XmlDocument();
					// A null XmlResolver keeps loading from resolving any external DTD or entity.
					objXmlDocument.XmlResolver = null;
					objXmlDocument.Load(sWebConfigFilenameLog);
					// Elements are added in this order: the config section declaration, the config
					// element, the classic httpModules entry, then under system.webServer the
					// request limits, the integrated-mode module and validation.
					if (objXmlDocument.DocumentElement != null)
					{
						// 1 configSections
						// 2 section
						// <section name="dorvatorNeatUpload" type="DotNetNuke.Professional.Brettle.Web.NeatUpload.ConfigSectionHandler, DotNetNuke.Professional.Brettle.Web.NeatUpload" allowLocation="true" />
						if (objXmlDocument.DocumentElement.SelectSingleNode("configSections/section[@name=\"dorvatorNeatUpload\"]") == null)
						{
							var objXmlNode = objXmlDocument.CreateElement("section");
							var objXmlAttributeName = objXmlDocument.CreateAttribute("name");
							var objXmlAttributeType = objXmlDocument.CreateAttribute("type");
							var objXmlAttributeAllowLocation = objXmlDocument.CreateAttribute("allowLocation");
							objXmlAttributeName.Value = "dorvatorNeatUpload";
							objXmlAttributeType.Value = "DotNetNuke.Professional.Brettle.Web.NeatUpload.ConfigSectionHandler, DotNetNuke.Professional.Brettle.Web.NeatUpload";
							objXmlAttributeAllowLocation.Value = "true";
							if (objXmlNode.Attributes != null)
							{
								objXmlNode.Attributes.Append(objXmlAttributeName);
								objXmlNode.Attributes.Append(objXmlAttributeType);
								objXmlNode.Attributes.Append(objXmlAttributeAllowLocation);
							}
							// If web.config has no configSections element, SelectSingleNode
							// returns null and this throws; the outer catch ends the save with the
							// backup made but the file unchanged.
							objXmlDocument.DocumentElement.SelectSingleNode("configSections").AppendChild(objXmlNode);
						}
						// 3 section
						// <dorvatorNeatUpload xmlns="http://www.brettle.com/neatupload/config/2008" useHttpModule="false" />
						var objXmlNamespaceManager = new XmlNamespaceManager(objXmlDocument.NameTable);
						// The prefix only serves the lookup; the element is created below with a
						// literal xmlns attribute, which puts it in the same namespace once the
						// file is reloaded.
						objXmlNamespaceManager.AddNamespace("nu", "http://www.brettle.com/neatupload/config/2008");
						if (objXmlDocument.DocumentElement.SelectSingleNode("nu:dorvatorNeatUpload", objXmlNamespaceManager) == null)
						{
							var objXmlNode = objXmlDocument.CreateElement("dorvatorNeatUpload");
							var objXmlAttributeXmlns = objXmlDocument.CreateAttribute("xmlns");
							var objXmlAttributeUseHttpModule = objXmlDocument.CreateAttribute("useHttpModule");
							objXmlAttributeXmlns.Value = "http://www.brettle.com/neatupload/config/2008";
							objXmlAttributeUseHttpModule.Value = "false";
							if (objXmlNode.Attributes != null)
							{
								objXmlNode.Attributes.Append(objXmlAttributeXmlns);
								objXmlNode.Attributes.Append(objXmlAttributeUseHttpModule);
							}
							objXmlDocument.DocumentElement.AppendChild(objXmlNode);
						}
						// 4 httpModules
						// <add name="DORVATORUploadHttpModule" type="DotNetNuke.Professional.Brettle.Web.NeatUpload.UploadHttpModule, DotNetNuke.Professional.Brettle.Web.NeatUpload" />
						if (objXmlDocument.DocumentElement.SelectSingleNode("system.web/httpModules/add[@name=\"DORVATORUploadHttpModule\"]") == null)
						{
							var objXmlNode = objXmlDocument.CreateElement("add");
							var objXmlAttributeName = objXmlDocument.CreateAttribute("name");
							var objXmlAttributeType = objXmlDocument.CreateAttribute("type");
							objXmlAttributeName.Value = "DORVATORUploadHttpModule";
							objXmlAttributeType.Value = "DotNetNuke.Professional.Brettle.Web.NeatUpload.UploadHttpModule, DotNetNuke.Professional.Brettle.Web.NeatUpload";
							if (objXmlNode.Attributes != null)
							{
								objXmlNode.Attributes.Append(objXmlAttributeName);
								objXmlNode.Attributes.Append(objXmlAttributeType);
							}
							// Prepended so this module comes before the other httpModules entries;
							// as with configSections, a missing httpModules element throws.
							objXmlDocument.DocumentElement.SelectSingleNode("system.web/httpModules").PrependChild(objXmlNode);
						}
						// 5 system.webServer
						var objXmlNodeWebServer = objXmlDocument.DocumentElement.SelectSingleNode("system.webServer");
						// system.webServer, security, requestFiltering and modules are each
						// created when missing and reused when present.
						if (objXmlNodeWebServer == null)
						{
							objXmlNodeWebServer = objXmlDocument.CreateElement("system.webServer");
							objXmlDocument.DocumentElement.AppendChild(objXmlNodeWebServer);
						}
						// 6 security
						XmlNode objXmlNodeSecurity = objXmlNodeWebServer.SelectSingleNode("security");
						if (objXmlNodeSecurity == null)
						{
							objXmlNodeSecurity = objXmlDocument.CreateElement("security");
							objXmlNodeWebServer.AppendChild(objXmlNodeSecurity);
						}
						// 7 requestFiltering
						XmlNode objXmlNodeRequestFiltering = objXmlNodeSecurity.SelectSingleNode("requestFiltering");
						if (objXmlNodeRequestFiltering == null)
						{
							objXmlNodeRequestFiltering = objXmlDocument.CreateElement("requestFiltering");
							objXmlNodeSecurity.AppendChild(objXmlNodeRequestFiltering);
						}
						// 8 requestLimits
						XmlNode objXmlNodeRequestLimits = objXmlNodeRequestFiltering.SelectSingleNode("requestLimits");
						// An existing requestLimits element is left as it is; the attribute below
						// is set only on a newly created one.
						if (objXmlNodeRequestLimits == null)
						{
							objXmlNodeRequestLimits = objXmlDocument.CreateElement("requestLimits");
							var objXmlAttributeMaxAllowedContentLength = objXmlDocument.CreateAttribute("maxAllowedContentLength");
							// The content-length limit is written as this literal string.
							objXmlAttributeMaxAllowedContentLength.Value = "2147483648";
							if (objXmlNodeRequestLimits.Attributes != null)
							{
								objXmlNodeRequestLimits.Attributes.Append(objXmlAttributeMaxAllowedContentLength);
							}
							objXmlNodeRequestFiltering.AppendChild(objXmlNodeRequestLimits);
						}
						// 9 modules
						var objXmlNodeModules = objXmlNodeWebServer.SelectSingleNode("modules");
						if (objXmlNodeModules == null)
						{
							objXmlNodeModules = objXmlDocument.CreateElement("modules");
							objXmlNodeWebServer.AppendChild(objXmlNodeModules);
						}
						// 10 module - <add name="DORVATORUploadHttpModule" type="DotNetNuke.Professional.Brettle.Web.NeatUpload.UploadHttpModule, DotNetNuke.Professional.Brettle.Web.NeatUpload" />
						var objXmlNode1 = objXmlNodeModules.SelectSingleNode("add[@name=\"DORVATORUploadHttpModule\"]");
						if (objXmlNode1 == null)
						{
							objXmlNode1 = objXmlDocument.CreateElement("add");
							var objXmlAttributeName = objXmlDocument.CreateAttribute("name");
							var objXmlAttributeType = objXmlDocument.CreateAttribute("type");
							var objXmlAttributePreCondition = objXmlDocument.CreateAttribute("preCondition");
							objXmlAttributeName.Value = "DORVATORUploadHttpModule";
							objXmlAttributeType.Value = "DotNetNuke.Professional.Brettle.Web.NeatUpload.UploadHttpModule, DotNetNuke.Professional.Brettle.Web.NeatUpload";
							objXmlAttributePreCondition.Value = "managedHandler";
							if (objXmlNode1.Attributes != null)
							{
								objXmlNode1.Attributes.Append(objXmlAttributeName);
								objXmlNode1.Attributes.Append(objXmlAttributeType);
								objXmlNode1.Attributes.Append(objXmlAttributePreCondition);
							}
							objXmlNodeModules.AppendChild(objXmlNode1);
						}
						// 11 validation
						XmlNode objXmlNodeValidation = objXmlNodeWebServer.SelectSingleNode("validation");
						if (objXmlNodeValidation == null)
						{
							objXmlNodeValidation = objXmlDocument.CreateElement("validation");
							var objXmlAttributeValidateIntegratedModeConfiguration = objXmlDocument.CreateAttribute("validateIntegratedModeConfiguration");
							objXmlAttributeValidateIntegratedModeConfiguration.Value = "false";
							if (objXmlNodeValidation.Attributes != null)
							{
								objXmlNodeValidation.Attributes.Append(objXmlAttributeValidateIntegratedModeConfiguration);
							}
							objXmlNodeWebServer.AppendChild(objXmlNodeValidation);
						}
					}
					// The document is written back over web.config with indentation; the finally
					// closes the writer even if the write fails.
					var oXmlTextWriter = new XmlTextWriter(sWebConfigFilenameLog, null) {Formatting = Formatting.Indented};
					try
					{
						objXmlDocument.WriteTo(oXmlTextWriter);
						oXmlTextWriter.Flush();
					}
					finally
					{
						oXmlTextWriter.Close();
					}
					// The upload component's files are copied from the module's component folder
					// into a DORVATORNeatUpload folder at the application root; see CreateFolder
					// for what is copied.
					var sSourcePath = Globals.ApplicationMapPath + "\\DesktopModules\\DrameTra\\DocumentLibrary\\Components\\FileUploader\\NeatUpload";
					var sDestinationPath = Globals.ApplicationMapPath + "\\DORVATORNeatUpload";
					CreateFolder(sSourcePath, sDestinationPath);
					#endregion
				}
				else if (bBigUploads && !bBigUploadsNew)
				{
					#region "Remove DotNetNuke.Professional.Brettle.Web.NeatUpload.dll to modules"
					// remove "DotNetNuke.Professional.Brettle.Web.NeatUpload.dll" to modules chained
					var sWebConfigFilenameLog = Globals.ApplicationMapPath + "\\web.config";
					// Turning big uploads off backs up web.config, removes the four elements added
					// for the module and deletes the copied folder. requestLimits and validation
					// stay in the file.
					CopyWebConfig(sWebConfigFilenameLog);
					var objXmlDocument = new XmlDocument();
					objXmlDocument.XmlResolver = null;
					objXmlDocument.Load(sWebConfigFilenameLog);
					if (objXmlDocument.DocumentElement != null)
					{
						// 1 configSections
						// 2 section
						var objXmlNode = objXmlDocument.DocumentElement.SelectSingleNode("configSections/section[@name=\"dorvatorNeatUpload\"]");
						// Each element is removed only when found, so a partly edited file is
						// handled without errors.
						if (objXmlNode != null && objXmlNode.ParentNode != null)
						{
							objXmlNode.ParentNode.RemoveChild(objXmlNode);
						}
						// 3 section
						var objXmlNamespaceManager = new XmlNamespaceManager(objXmlDocument.NameTable);
						objXmlNamespaceManager.AddNamespace("nu", "http://www.brettle.com/neatupload/config/2008");
						var objXmlNode1 = objXmlDocument.DocumentElement.SelectSingleNode("nu:dorvatorNeatUpload", objXmlNamespaceManager);
						if (objXmlNode1 != null)
						{
							objXmlDocument.DocumentElement.RemoveChild(objXmlNode1);
						}
						// 4 httpModules
						var objXmlNode2 = objXmlDocument.DocumentElement.SelectSingleNode("system.web/httpModules/add[@name=\"DORVATORUploadHttpModule\"]");
						if (objXmlNode2 != null && objXmlNode2.ParentNode != null)
						{
							objXmlNode2.ParentNode.RemoveChild(objXmlNode2);
						}
						// 5 system.webServer
						var objXmlNodeSecurity = objXmlDocument.DocumentElement.SelectSingleNode("system.webServer/modules/add[@name=\"DORVATORUploadHttpModule\"]");
						// Despite its name, objXmlNodeSecurity holds the module's add element
						// under system.webServer/modules, and objXmlNodeRequestFiltering its
						// parent modules element, which is removed as well once it has no children
						// left.
						if (objXmlNodeSecurity != null)
						{
							var objXmlNodeRequestFiltering = objXmlNodeSecurity.ParentNode;
							if (objXmlNodeRequestFiltering != null)
							{
								objXmlNodeRequestFiltering.RemoveChild(objXmlNodeSecurity);
								if (!objXmlNodeRequestFiltering.HasChildNodes && objXmlNodeRequestFiltering.ParentNode != null)
								{
									objXmlNodeRequestFiltering.ParentNode.RemoveChild(objXmlNodeRequestFiltering);
								}
							}
						}
					}
					var oXmlTextWriter = new XmlTextWriter(sWebConfigFilenameLog, null) {Formatting = Formatting.Indented};
					try
					{
						objXmlDocument.WriteTo(oXmlTextWriter);
						oXmlTextWriter.Flush();
					}
					finally
					{
						oXmlTextWriter.Close();
					}
					// Deletes the copied upload folder and everything in it, if present.
					RemoveFolder(Globals.ApplicationMapPath + "\\DORVATORNeatUpload");
					#endregion
				}
				// Enable WebDav
				foreach (ModuleInfo oModule in oModules)
				{
					// WebDAV, download confirmation, media display, search and stats are written
					// to every module of this kind on each save, changed or not.
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_EnableWebDav", chxEnableWebDav.Checked.ToString());
				}
				// download confirmation
				var bConfirmDownload = chxConfirmDownload.Checked;
				foreach (ModuleInfo oModule in oModules)
				{
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_ConfirmDownload", bConfirmDownload.ToString());
				}
				// Media display of videos
				var bDisplayMedia = chxDisplayMedia.Checked;
				foreach (ModuleInfo oModule in oModules)
				{
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_DisplayMedia", bDisplayMedia.ToString());
				}
				// Media display of video size dimensions
				var sBoxSize = (string)ModuleSettings["dl_BoxSize"];
				// Box size is written only when it differs from this module's saved value; a
				// failure partway through is logged, and modules already updated keep the new
				// size.
				if (sBoxSize != ddlBoxSize.SelectedValue)
				{
					try
					{
						foreach (ModuleInfo oModule in oModules)
						{
							controller.UpdateModuleSetting(oModule.ModuleID, "dl_BoxSize", ddlBoxSize.SelectedValue);
						}
					}
					catch (Exception ex)
					{
                        DorvatorLog.Error(ex);	// just suppress this issue
					}
				}
				// Versioning
				var iVersioningMaxNumber = 5;
				// 5 is the fallback kept when the text does not parse and the value saved when
				// versioning is off.
				var bVersioningEnabled = chxVersioningEnabled.Checked;
				if (bVersioningEnabled)
				{
					try
					{
						iVersioningMaxNumber = int.Parse(txtVersioningMaxNumber.Text);
					}
					catch (Exception ex)
					{
                        DorvatorLog.Error(ex);	// just suppress this issue
					}
					// Lowering the maximum trims stored versions by calling DeleteExtraVersions
					// with the new count, for example from 5 to 3.
					if (ModuleSettings["dl_VersioningMaxNumber"] != null)
					{
						// A saved maximum that is not a number throws here, ending the save
						// through the outer catch before any later setting is written.
						var iVersioningMaxNumberPrevious = int.Parse((string) ModuleSettings["dl_VersioningMaxNumber"]);
						if (iVersioningMaxNumber < iVersioningMaxNumberPrevious)
						{
							var objController = new DocumentLibraryController();
							objController.DeleteExtraVersions(iVersioningMaxNumber);
						}
					}
				}
				// The enabled flag and maximum are saved together, so with versioning off the
				// maximum is saved as 5.
				foreach (ModuleInfo oModule in oModules)
				{
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_VersioningEnabled", bVersioningEnabled.ToString());
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_VersioningMaxNumber", iVersioningMaxNumber.ToString());
				}
				var bDORVATORSearchEnabled = chxDORVATORSearchEnabled.Checked;
				foreach (ModuleInfo oModule in oModules)
				{
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_DORVATORSearchEnabled", bDORVATORSearchEnabled.ToString());
				}
				
				// Falls back to 120 when the text is not a whole number, matching the default in
				// SetupStats.
				var iStatsLogDays = 120;
				try
				{
					iStatsLogDays = int.Parse(txtStatsLogDays.Text);
				}
				catch (Exception ex)
				{
                    DorvatorLog.Error(ex);	// just suppress this issue
				}
				foreach (ModuleInfo oModule in oModules)
				{
					controller.UpdateModuleSetting(oModule.ModuleID, "dl_StatsLogDays", iStatsLogDays.ToString());
				}
				
				// apply module css
				var sModuleStyle = (string)ModuleSettings["dl_ModuleStyle"];
				// A changed style is saved for every module, and its stylesheet is copied over
				// module.css beside the control. The same value also names a folder under images
				// whose files, if the folder exists, overwrite those in images. Any failure here
				// writes the old style back to every module.
				if (sModuleStyle != ddlModuleStyle.SelectedValue)
				{
					try
					{
						foreach (ModuleInfo oModule in oModules)
						{
							controller.UpdateModuleSetting(oModule.ModuleID, "dl_ModuleStyle", ddlModuleStyle.SelectedValue);
						}
						// The default value "" maps to a folder, not a file, so choosing the
						// default saves the setting but copies nothing.
						if (File.Exists(Server.MapPath(ResolveUrl(ddlModuleStyle.SelectedValue))))
						{
							File.Copy(Server.MapPath(ResolveUrl(ddlModuleStyle.SelectedValue)), Server.MapPath(ResolveUrl("module.css")), true);
							// Removes the "CSS" cache entry; the "DLCSS" entry used by
							// ManageStyleSheets holds only the module.css path, which does not
							// change.
							DataCache.RemoveCache("CSS");
							if (Directory.Exists(Server.MapPath(ResolveUrl("images/" + ddlModuleStyle.SelectedValue))))
							{
								try
								{
									var styleFolder = new DirectoryInfo(Server.MapPath(ResolveUrl("images/" + ddlModuleStyle.SelectedValue)));
									var d = Server.MapPath(ResolveUrl("images"));
									foreach (var sysStyleFolder in styleFolder.GetFileSystemInfos())
									{
										// Only files are copied; subfolders of the style's image
										// folder are skipped, and a file that cannot be copied is
										// logged while the rest continue.
										if ((sysStyleFolder.Attributes & FileAttributes.Directory) <= 0)
										{
											try
											{
												File.Copy(sysStyleFolder.FullName, d + "\\" + sysStyleFolder.Name, true);
											}
											catch (Exception ex)
											{
                                                DorvatorLog.Error(ex);	// just suppress this issue
											}
										}
									}
								}
								catch (Exception ex)
								{
                                    DorvatorLog.Error(ex);	// just suppress this issue
								}
							}
						}
					}
					catch (Exception)
					{
						// Reached when the module settings update or the stylesheet copy throws;
						// files already copied stay in place.
						foreach (ModuleInfo oModule in oModules)
						{
							controller.UpdateModuleSetting(oModule.ModuleID, "dl_ModuleStyle", sModuleStyle);
						}
					}
				}
				// Redirect with true ends the request by throwing ThreadAbortException, so the
				// catch below is entered on every completed save as well.
				Response.Redirect(Globals.NavigateURL(), true);
			}
			catch (Exception ex)
			{
				// Any failure in the save is reported through the framework's module exception
				// handling, after whatever was written before it.
				Exceptions.ProcessModuleLoadException(this, ex);
			}
		}

		#endregion

		#region "Methods"

		
		/// <summary>
		/// Copies the file beside itself with the current local time to the second and ".bu"
		/// appended, giving a name like web.config.yyyyMMddHHmmss.bu; a second copy in the same
		/// second overwrites the first.
		/// </summary>
		private static void CopyWebConfig(string sPath)
		{
			File.Copy(sPath, sPath + "." + DateTime.Now.ToString("yyyyMMddHHmmss") + ".bu", true);
		}

		/// <summary>
		/// Creates the destination when missing and copies only the top-level files of the source
		/// into it, overwriting files with the same name; subfolders are not copied. A missing
		/// source folder throws to the caller.
		/// </summary>
		private static void CreateFolder(string sSourcePath, string sDestinationPath)
		{
			// Create New folder
			if (!Directory.Exists(sDestinationPath))
				Directory.CreateDirectory(sDestinationPath);
			// Copy the files and overwrite old files
			var directoryInfo = new DirectoryInfo(sSourcePath);
			var fileInfos = directoryInfo.GetFiles();
			foreach (FileInfo fileInfo in fileInfos)
			{
				fileInfo.CopyTo(Path.Combine(sDestinationPath,fileInfo.Name),true);
			}
		}

		/// <summary>
		/// Deletes the folder and all its contents; a missing folder is not an error.
		/// </summary>
		private static void RemoveFolder(string sPath)
		{
			if (Directory.Exists(sPath))
			{
				Directory.Delete(sPath,true);
			}
		}

		/// <summary>
		/// Empty or whitespace-only text passes and means a transparent background. Otherwise it
		/// must start with "#", and the upper-cased rest must contain six hex digits in a row
		/// somewhere: "#1a2b3c" passes, "#FFF" and "1A2B3C" fail.
		/// </summary>
		private static bool IsColorValid(string sThumbnailBackColor)
		{
			// empty color -> transparent
			if (sThumbnailBackColor.Trim().Length > 0)
			{
				if (!sThumbnailBackColor.StartsWith("#"))
				{
					return false;
				}
				// The pattern is not anchored, so any text after "#" that contains six hex digits
				// in a row passes, such as "#1234567".
				if (!Regex.IsMatch(sThumbnailBackColor.Substring(1).ToUpper(), "[A-F0-9]{6}"))
				{
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Returns every module in the portal whose desktop module has the same friendly name as
		/// this one, compared ignoring case, this module included. Module-level settings are
		/// written to each of them, so all library modules in the portal share them.
		/// </summary>
		private ArrayList GetModulesInfo()
		{
			// all info in all modules
			var controller = new ModuleController();
			// Looks up this module to find its desktop module and, from that, the friendly name to
			// match.
			var oMo = controller.GetModule(ModuleId, TabId);
			var oDt = DesktopModuleController.GetDesktopModule(oMo.DesktopModuleID, PortalId);
			var alM = controller.GetModules(PortalId);
			var alO = new ArrayList();
			foreach (ModuleInfo oMod in alM)
			{
				// An instance whose DesktopModule is null would throw here and end the save
				// through UpdateSettings' catch.
				if (oMod.DesktopModule.FriendlyName.ToLower() == oDt.FriendlyName.ToLower())
				{
					alO.Add(oMod);
				}
			}
			return alO;
		}

		/// <summary>
		/// Renames on disk first, then updates the stored names, then starts a manual sync so the
		/// folder records reflect the renamed files.
		/// </summary>
		private void RenameFiles()
		{
			// Portal : cboRootFolder.SelectedValue, or the library's root when none is chosen (the portal's home folder) ; UNC Share : txtRootFolder.Text
			var directoryInfo = RootFolderModePortal ? new DirectoryInfo(cboRootFolder.SelectedValue != "" ? cboRootFolder.SelectedValue : RootFolderPrevious) : new DirectoryInfo(txtRootFolder.Text);
			// Walks every folder below the chosen root; see RenameFilesDisk.
			RenameFilesDisk(directoryInfo);
			RenameFilesDatabase();
			// The manual sync reads its directory from the same root folder controls used for the
			// rename.
			SyncThreadStart();
		}

		/// <summary>
		/// Recurses through subfolders and moves each file to the name Security derives under the
		/// current secure-files setting, keeping the case of its path (the stored names keep it too). A move that fails is skipped, so the disk
		/// may end up partly renamed.
		/// </summary>
		private static void RenameFilesDisk(FileSystemInfo oFileParentSystemInfo)
		{
			// Re-created from the full path so files and subfolders are handled the same way.
			var directoryInfo = new DirectoryInfo(oFileParentSystemInfo.FullName);		// DirectoryInfo
			foreach (var oFileSystemInfo in directoryInfo.GetFileSystemInfos())
			{
				// The Directory attribute bit picks folders to recurse into; everything else is
				// treated as a file.
				if ((oFileSystemInfo.Attributes & FileAttributes.Directory) > 0)
				{
					// folder
					RenameFilesDisk(oFileSystemInfo); // use recursion method for folder
				}
				else
				{
					// document : oFileSystemInfo
					var sFileName = Security.GetFileName(oFileSystemInfo.FullName.TrimEnd());
					// The target name is derived from the name read from the current path under
					// the secure-files setting Security now holds.
					var sOriginalFilenameMapNew = Security.GetFileNameInternal(sFileName);
					try
					{
						// The comparison ignores case, so a file whose target differs from its
						// current path only in case is not moved.
						if (oFileSystemInfo.FullName.ToLower() != sOriginalFilenameMapNew.ToLower())
						{
							File.Move(oFileSystemInfo.FullName, sOriginalFilenameMapNew);
						}
					}
					catch
					{
						// just suppress this issue
					}					
				}
			}
		}

		/// <summary>
		/// Updates the stored document names for the whole portal in one call, using Security's
		/// file extension and secure-files flag as just set by UpdateSettings.
		/// </summary>
		private void RenameFilesDatabase()
		{
			var controller = new DocumentLibraryController();
			// Runs after the disk pass whether or not every file on disk was moved.
			controller.UpdateDocumentNames(PortalId, Security.FileExtension, Security.SecureFiles);
		}

		#endregion
	}
}
