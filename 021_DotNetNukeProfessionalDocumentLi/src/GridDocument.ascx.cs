/*
 * Shows one folder's or category's documents as a paged, sortable grid in a DotNetNuke module,
 * using Anthem callbacks so paging, sorting and tracking rebind without a full postback.
 * BindData(id, isFolderTree) records view statistics and calls the parameterless BindData. That
 * method runs SetupIsCallback and SetupUI to rebuild localization, navigation and permission
 * flags, then checks rights, counts rows, fetches one page and binds. dgDocument_ItemDataBound
 * builds each row's links and buttons from those flags, so SetupUI must come before binding on
 * every request. Folder id, sort and page state live in ViewState; when no document shows,
 * DisplayNoItems lists viewable child folders or categories.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using System.Threading;

using DotNetNuke.Entities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.FileSystem;
using DotNetNuke.Services.Log.EventLog;

using DotNetNuke.Security;
using DotNetNuke.Security.Roles;

using DotNetNuke.Services.Localization;
using DotNetNuke.Instrumentation;

namespace DotNetNuke.Professional.DocumentLibrary
{
	public class GridDocument : UserControl
	{
        #region Controls

        /// <summary>
        /// Every pager control has a Top twin for the navigation bar above the grid, and each
        /// method that sets one of a pair sets the other the same way.
        /// </summary>
        protected Anthem.DropDownList cboJumpToPage;
        protected Anthem.DropDownList cboJumpToPageTop;
        protected Anthem.DropDownList cboPageSize;
        protected ImageButton cmdEdit;
        protected Anthem.DataGrid dgDocument;
        protected HtmlGenericControl divGridDocument;
        protected Anthem.ImageButton imgFirst;
        protected Anthem.ImageButton imgFirstTop;
        protected Anthem.ImageButton imgLast;
        protected Anthem.ImageButton imgLastTop;
        protected Anthem.ImageButton imgNext;
        protected Anthem.ImageButton imgNextTop;
        protected Anthem.ImageButton imgPrevious;
        protected Anthem.ImageButton imgPreviousTop;
        protected Label lblDocumentGrid;
        protected Label lblPageCount;
        protected Label lblPageSize;
        protected Label lblRecordCount;
        protected Label lblTotalRecords;
        protected HyperLink lnkDownload;
        protected Anthem.Panel pnlDL;
        protected Repeater repCategory;
        protected Repeater repFolder;
        protected HtmlTable tbNav1;
        protected HtmlTable tbNav2;
        protected HtmlTableRow trNav2;

        #endregion

        #region Private Members

        /// <summary>
        /// Position of the grid column headed Track, found while localizing in SetupUI.
        /// int.MinValue means no such column was found, and the header handler then skips toggling
        /// it. As a plain field it starts at int.MinValue on each request.
        /// </summary>
        private int _iTrackColumnIndex = int.MinValue;
        private int _iDownloadColumnIndex = int.MinValue;
        private bool _bDisplayNavigation = true;
        /// <summary>
        /// int.MaxValue keeps SetDisplayLength from ever shortening a name unless the host sets a
        /// smaller limit.
        /// </summary>
        private int _iDisplayLength = int.MaxValue;
        private bool _bDisplayDocumentIcon = true;
        private bool _bDisplayDocumentDescription = true;
        private bool _bDisplayDocumentSize = true;
        private bool _bVersioningEnabled = true;

        /// <summary>
        /// The icon table is read from GridDocumentIcon.xml at most once per control instance. The
        /// DataSet holds the raw rows and the Hashtable maps each extension to an icon URL.
        /// </summary>
        private DataSet _oDocumentIconsDS;
        private Hashtable _oDocumentIconsHT;

        #endregion

        #region Private Properties

        /// <summary>
        /// True until the grid columns have been localized once; a missing ViewState entry counts
        /// as true, so the first SetupUI localizes. SetupUI clears it, and BindData(int,bool) sets
        /// it again when column 0 has lost its '.' footer marker.
        /// </summary>
        protected bool LocalizeDataGrid
        {
            get { return ((ViewState["LDG"] == null) || ((bool) ViewState["LDG"])); }
            set { ViewState["LDG"] = value; }
        }

        /// <summary>
        /// Resource file passed to every Localization.GetString call and forwarded as the lrf value
        /// of the download URLs; null until the host sets it.
        /// </summary>
        public string LocalResourceFile
        {
            get
            {
                if (ViewState["LRF"] != null)
                    return (string) ViewState["LRF"];
                else
                    return null;
            }
            set { ViewState["LRF"] = value; }
        }

        /// <summary>
        /// Startup script built by SetupUIJavascript during Page_Load and emitted in
        /// Page_PreRender. It stays null on Anthem callbacks, so nothing is registered then.
        /// </summary>
        protected StringBuilder JavaScript { get; set; }

        #endregion

        #region Public Properties

        /// <summary>
        /// -1 means no folder or category has been chosen, and SetupUIFirstLoad then binds nothing.
        /// The value is read as a folder id when IsFolderTree is true and as a category id
        /// otherwise.
        /// </summary>
        public int FolderOrCategoryID
        {
            get
            {
                if (ViewState["FCId"] != null)
                    return (int) ViewState["FCId"];
                else
                    return -1;
            }
            set { ViewState["FCId"] = value; }
        }

        /// <summary>
        /// False by default, so a control whose mode was never set treats FolderOrCategoryID as a
        /// category.
        /// </summary>
        public bool IsFolderTree
        {
            get { return ((ViewState["IsFT"] != null) && (bool) ViewState["IsFT"]); }
            set { ViewState["IsFT"] = value; }
        }

        /// <summary>
        /// Passed to the count and paging queries. When true, DisplayNoItems shows an empty grid
        /// instead of child folders or categories.
        /// </summary>
        public bool IsFlatView
        {
            get { return ((ViewState["IsFV"] != null) && (bool) ViewState["IsFV"]); }
            set { ViewState["IsFV"] = value; }
        }

        public bool BigUploads
        {
            get { return ((ViewState["BU"] != null) && (bool) ViewState["BU"]); }
            set { ViewState["BU"] = value; }
        }

        /// <summary>
        /// Turns on the media scripts in SetupUIJavascript, the Videobox init on callbacks, and the
        /// live play links in each row.
        /// </summary>
        public bool DisplayMedia
        {
            get { return ((ViewState["DM"] != null) && (bool) ViewState["DM"]); }
            set { ViewState["DM"] = value; }
        }

        /// <summary>
        /// Expected as width and height joined by 'x', such as 640x480. The play link turns it into
        /// the rel value vidbox 640 480 and splits it to cap picture size.
        /// </summary>
        public string BoxSize
        {
            get
            {
                if (ViewState["BS"] != null)
                    return (string) ViewState["BS"];
                else
                    return null;
            }
            set { ViewState["BS"] = value; }
        }

        /// <summary>
        /// Passed unchanged as the width value of the thumbnail URL; ThumbnailHeight does the same
        /// for height.
        /// </summary>
        public string ThumbnailWidth
        {
            get
            {
                if (ViewState["TW"] != null)
                    return (string) ViewState["TW"];
                else
                    return null;
            }
            set { ViewState["TW"] = value; }
        }

        public string ThumbnailHeight
        {
            get
            {
                if (ViewState["TH"] != null)
                    return (string) ViewState["TH"];
                else
                    return null;
            }
            set { ViewState["TH"] = value; }
        }

        public string GridLayout
        {
            get
            {
                if (ViewState["GL"] != null)
                    return (string) ViewState["GL"];
                else
                    return null;
            }
            set { ViewState["GL"] = value; }
        }

        /// <summary>
        /// Null until the first sort, and BindData then sends no sort expression to the paging
        /// query.
        /// </summary>
        public string SortFieldName
        {
            get
            {
                if (ViewState["SFN"] != null)
                    return ViewState["SFN"].ToString();
                else
                    return null;
            }
            set { ViewState["SFN"] = value; }
        }

        /// <summary>
        /// Only ASC and DESC are ever written here, and a missing entry reads as ASC.
        /// </summary>
        public string SortFieldDirection
        {
            get
            {
                if (ViewState["SFD"] != null)
                    return ViewState["SFD"].ToString();
                else
                    return "ASC";
            }
            set { ViewState["SFD"] = value; }
        }

        /// <summary>
        /// The four permission flags are auto-properties, not ViewState, so they start false on
        /// every request and are set only by SetupUI. Row binding that ran before SetupUI would see
        /// no rights.
        /// </summary>
        protected bool AllowDocumentAdd { get; set; }

        protected bool AllowDocumentEdit { get; set; }

        protected bool AllowDocumentTrack { get; set; }

        protected bool AllowTrack { get; set; }

        public int TrackColumnIndex
        {
            get { return _iTrackColumnIndex; }
            set { _iTrackColumnIndex = value; }
        }

        public int DownloadColumnIndex
        {
            get { return _iDownloadColumnIndex; }
            set { _iDownloadColumnIndex = value; }
        }

        /// <summary>
        /// The openDocument script and the per-row open links both require EnableWebDav true and
        /// RootFolderModeUNCShare false.
        /// </summary>
        public bool RootFolderModeUNCShare { get; set; }

        public bool EnableWebDav { get; set; }

        /// <summary>
        /// A plain field, so the host must set it on each request. When false the pager tables are
        /// hidden and BindData fetches up to 999 rows as one page.
        /// </summary>
        public bool DisplayNavigation
        {
            get { return _bDisplayNavigation; }
            set { _bDisplayNavigation = value; }
        }

        /// <summary>
        /// Page size kept across postbacks. It defaults to 10 and is overwritten by the page-size
        /// drop-down.
        /// </summary>
        public int ItemsPerPage
        {
            get
            {
                if (ViewState["IPP"] != null)
                    return (int) ViewState["IPP"];
                else
                    return 10;
            }
            set { ViewState["IPP"] = value; }
        }

        /// <summary>
        /// Maximum shown length of a document name; see SetDisplayLength.
        /// </summary>
        public int DisplayLength
        {
            get { return _iDisplayLength; }
            set { _iDisplayLength = value; }
        }

        public bool DisplayDocumentIcon
        {
            get { return _bDisplayDocumentIcon; }
            set { _bDisplayDocumentIcon = value; }
        }

        public bool DisplayDocumentDescription
        {
            get { return _bDisplayDocumentDescription; }
            set { _bDisplayDocumentDescription = value; }
        }

        public bool DisplayDocumentSize
        {
            get { return _bDisplayDocumentSize; }
            set { _bDisplayDocumentSize = value; }
        }

        public bool DisplayDocumentUploaded { get; set; }

        public bool DisplayDocumentModified { get; set; }

        /// <summary>
        /// When false the versions button is hidden on every row.
        /// </summary>
        public bool VersioningEnabled
        {
            get { return _bVersioningEnabled; }
            set { _bVersioningEnabled = value; }
        }

        /// <summary>
        /// Grid page saved before the add, edit and tracking actions so BindDataAfterEdit can
        /// return to it. It is kept apart from dgDocument.CurrentPageIndex, which
        /// BindData(int,bool) resets when the folder changes.
        /// </summary>
        protected int CurrentPageIndex
        {
            get
            {
                if (ViewState["CPI"] != null)
                    return (int) ViewState["CPI"];
                else
                    return 0;
            }
            set { ViewState["CPI"] = value; }
        }

        /// <summary>
        /// Defaults to 0 and is forwarded as pid in the download and thumbnail URLs.
        /// </summary>
        public int PortalId
        {
            get
            {
                if (ViewState["PId"] != null)
                    return (int) ViewState["PId"];
                else
                    return 0;
            }
            set { ViewState["PId"] = value; }
        }

        public int TabModuleId
        {
            get
            {
                if (ViewState["TMId"] != null)
                    return (int) ViewState["TMId"];
                else
                    return int.MinValue;
            }
            set { ViewState["TMId"] = value; }
        }

        /// <summary>
        /// Used to load document records in the tracking toggle and the picture-path lookup, while
        /// the tracking inserts and deletes use Security.UserId.
        /// </summary>
        public int UserId
        {
            get
            {
                if (ViewState["UId"] != null)
                    return (int) ViewState["UId"];
                else
                    return int.MinValue;
            }
            set { ViewState["UId"] = value; }
        }

        public string UserFullName
        {
            get
            {
                if (ViewState["UFN"] != null)
                    return ViewState["UFN"].ToString();
                else
                    return "";
            }
            set { ViewState["UFN"] = value; }
        }

        public string UserRoles
        {
            get
            {
                if (ViewState["UR"] != null)
                    return ViewState["UR"].ToString();
                else
                    return "";
            }
            set { ViewState["UR"] = value; }
        }

        /// <summary>
        /// Forwarded as the uarn value of every download URL; an empty string when unset.
        /// </summary>
        public string UserAdministratorRoleName
        {
            get
            {
                if (ViewState["UARN"] != null)
                    return ViewState["UARN"].ToString();
                else
                    return "";
            }
            set { ViewState["UARN"] = value; }
        }

        #endregion

        #region Page Events

        /// <summary>
        /// Emits the script built in Page_Load. Both the callback check and the null check skip
        /// Anthem callbacks, where SetupUIJavascript does not run.
        /// </summary>
        protected void Page_PreRender(Object sender, EventArgs e)
        {
            if (!Anthem.Manager.IsCallBack && (JavaScript != null))
                Page.ClientScript.RegisterStartupScript(GetType(), "GridDocument", JavaScript.ToString());
        }

        /// <summary>
        /// Registration comes first so Anthem can route client calls to the [Anthem.Method]
        /// members. SetupUIFirstLoad(false) then binds on a first visit or hides the panel
        /// otherwise, and the startup script is built only for full requests.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                Anthem.Manager.Register(this);

                SetupUIFirstLoad(false);
                if (!Anthem.Manager.IsCallBack)
                    SetupUIJavascript();
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Runs before every bind. SetupUIFirstLoad(true) makes the panel visible and updatable
        /// after callbacks, SetupUICallbacks prepares callback scripts, and SetupUI rebuilds
        /// localization, navigation and permission flags. The true argument skips the binding
        /// branches, so this call from BindData cannot loop back into BindData.
        /// </summary>
        private void SetupIsCallback()
        {
            SetupUIFirstLoad(true);
            SetupUICallbacks();

            SetupUI();
        }

        /// <summary>
        /// On a first, non-postback request with a chosen id, binds the folder or category when the
        /// user's rights table grants view, and reveals the grid container. Any other case reaches
        /// the last branch, which sets the panel's visibility, ViewState and callback updating to
        /// bStatus. Example: a first load with id 5 and the view right calls BindData, whose
        /// SetupIsCallback passes true and so shows the panel.
        /// </summary>
        private void SetupUIFirstLoad(bool bStatus)
        {
            if (Page.IsPostBack == false && bStatus == false && FolderOrCategoryID != -1 && IsFolderTree)
            {
                Hashtable oUserFolderSecurity = Security.GetUserFolderSecurity(FolderOrCategoryID);
                if (oUserFolderSecurity != null)
                    if ((bool) oUserFolderSecurity["view"])
                    {
                        BindData(FolderOrCategoryID, true);
                        divGridDocument.Style.Add("display", "block");
                    }
            }
            else if (Page.IsPostBack == false && bStatus == false && FolderOrCategoryID != -1 && IsFolderTree == false)
            {
                Hashtable oUserCategorySecurity = Security.GetUserCategorySecurity(FolderOrCategoryID);
                if (oUserCategorySecurity != null)
                    if ((bool) oUserCategorySecurity["view"])
                    {
                        BindData(FolderOrCategoryID, false);
                        divGridDocument.Style.Add("display", "block");
                    }
            }
            else
            {
                pnlDL.Visible = bStatus;
                pnlDL.EnableViewState = bStatus;
                pnlDL.UpdateAfterCallBack = bStatus;
            }
        }

        /// <summary>
        /// Builds the startup script: it publishes this control's client id in
        /// g_sGridDocumentClientId and stores the grid container's client id in slot 0 of the
        /// client array g_oDetailPanes.
        /// </summary>
        private void SetupUIJavascript()
        {
            StringBuilder oJavaScript = new StringBuilder();
            oJavaScript.Append("<script language=\"javascript\">");
            oJavaScript.Append("var g_sGridDocumentClientId = '" + ClientID + "';");
            oJavaScript.Append("g_oDetailPanes[0]='" + divGridDocument.ClientID + "';");

            // openDocument is defined only when the user agent contains MSIE, WebDAV is on and UNC
            // share mode is off. The row binder adds openDocument links under the same three
            // conditions plus edit rights, and the localized error texts are placed inside the
            // alerts.
            string browserType = Request.UserAgent;
            bool isIE = false;
            if (browserType.IndexOf("MSIE") >= 0)
                isIE = true;
            if (EnableWebDav && (RootFolderModeUNCShare == false))
            {
                if (isIE)
                    oJavaScript.Append(
                        "function openDocument(sPath, sApplication){if (typeof window.ActiveXObject != 'undefined'){try{var oApplication=new ActiveXObject(sApplication);oApplication.Visible=true;if(sApplication=='Word.Application'){oApplication.Documents.Open(sPath)}else if(sApplication=='Excel.Application'){oApplication.Workbooks.Open(sPath)}else if(sApplication=='PowerPoint.Application'){oApplication.Presentations.Open(sPath)};}catch(e){alert ('" +
                        Localization.GetString("errorActiveXGeneral.Text", LocalResourceFile) + "' + e.description);}}else {alert('" +
                        Localization.GetString("errorActiveXSettings.Text", LocalResourceFile) + "');}}");
            }

            oJavaScript.Append("</script>");

            // With media on, loads the player scripts and stylesheet from paths resolved against
            // this control's folder, and sets MainFlvPlayer to the player's resolved URL.
            if (DisplayMedia)
            {
                oJavaScript.Append("<script type=\"text/javascript\" src=\"" + ResolveUrl("js/mootools.js") + "\"></script>");
                oJavaScript.Append("<script type=\"text/javascript\" src=\"" + ResolveUrl("js/swfobject.js") + "\"></script>");
                oJavaScript.Append("<script type=\"text/javascript\" src=\"" + ResolveUrl("js/videobox.js") + "\"></script>");

                oJavaScript.Append("<script type=\"text/javascript\" language=\"javascript\">");
                oJavaScript.Append("    var MainFlvPlayer = '" + ResolveUrl("swf/flvplayer.swf") + "';");
                oJavaScript.Append("</script>");

                oJavaScript.Append("<link rel=\"stylesheet\" href=\"" + ResolveUrl("videobox.css") +
                                   "\" type=\"text/css\" media=\"screen\" />");
            }

            JavaScript = oJavaScript;
        }

        /// <summary>
        /// Callback setup: the grid itself is set not to update after callbacks.
        /// </summary>
        private void SetupUICallbacks()
        {
            dgDocument.UpdateAfterCallBack = false;

            // During a callback with media on, registers a domready call to Videobox.init in the
            // callback response, since Page_PreRender emits no startup script on callbacks.
            if (DisplayMedia && Anthem.Manager.IsCallBack)
                Anthem.Manager.RegisterClientScriptBlock(GetType(), "Videobox",
                                                         "<script type=\"text/javascript\">window.addEvent('domready', Videobox.init.bind(Videobox));</script>");
        }

        /// <summary>
        /// Runs on every bind. It hides the empty-list label and folder repeater, fills the
        /// page-size list, localizes the grid once, sets the pager images and tooltips, and reads
        /// the folder rights into the Allow flags.
        /// </summary>
        private void SetupUI()
        {
            lblDocumentGrid.Visible = false;
            repFolder.Visible = false;

            lblDocumentGrid.Text = Localization.GetString("lblDocumentGrid.Text", LocalResourceFile);

            // The grid's page size comes from ItemsPerPage, so a size picked earlier survives
            // postbacks.
            dgDocument.PageSize = ItemsPerPage;

            cboPageSize.Items.Clear();
            cboPageSize.Items.Add("10");
            cboPageSize.Items.Add("25");
            cboPageSize.Items.Add("50");
            cboPageSize.Items.Add("100");
            // If ItemsPerPage is not one of the four choices, such as 15, assigning SelectedValue
            // throws. The error is logged and the list keeps its default selection.
            try
            {
                cboPageSize.SelectedValue = ItemsPerPage.ToString();
            }
            catch (Exception exc)
            {
                DorvatorLog.Error(exc);
            }

            if (LocalizeDataGrid)
            {
                // The '.' footer on column 0 marks the grid as localized, and BindData(int,bool)
                // checks it to decide whether to localize again.
                dgDocument.Columns[0].FooterText = ".";

                DataGrid oDataGrid = dgDocument;
                // The ref argument refers to the same grid object, so the loop below reads the
                // localized headers of dgDocument.
                Localization.LocalizeDataGrid(ref oDataGrid, LocalResourceFile);

                LocalizeDataGrid = false;

                // Columns whose header still reads exactly Track or Download after localization
                // get their header cleared and their position recorded. Example: headers Edit,
                // Name, Track, Download give TrackColumnIndex 2 and DownloadColumnIndex 3, and the
                // loop stops once both are found.
                int iColumn = 0;
                bool bTrack = false, bDownload = false;
                foreach (DataGridColumn oDataGridColumn in oDataGrid.Columns)
                {
                    if (oDataGridColumn.HeaderText == "Track")
                    {
                        oDataGridColumn.HeaderText = "";
                        TrackColumnIndex = iColumn;
                        bTrack = true;
                        if (bDownload)
                            break;
                    }
                    else if (oDataGridColumn.HeaderText == "Download")
                    {
                        oDataGridColumn.HeaderText = "";
                        DownloadColumnIndex = iColumn;
                        bDownload = true;
                        if (bTrack)
                            break;
                    }
                    iColumn++;
                }
            }

            // With navigation on, the pager tables show and each button starts with its Off image
            // and localized tooltip.
            if (DisplayNavigation)
            {
                tbNav1.Visible = true;
                tbNav2.Visible = true;
                trNav2.Visible = true;

                lblPageSize.Text = Localization.GetString("lblPageSize.Text", LocalResourceFile);
                lblTotalRecords.Text = Localization.GetString("lblTotalRecords.Text", LocalResourceFile);

                string sImageUrl = "";
                string sToolTip = "";

                sImageUrl = Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
                sToolTip = Localization.GetString("imgFirst.Text", LocalResourceFile);
                imgFirst.ImageUrl = sImageUrl;
                imgFirst.ToolTip = sToolTip;
                // processRequest('') runs when a first-page button is clicked.
                // SetupNavigationPager later replaces these images and onclick handlers once the
                // page count is known.
                imgFirst.Attributes.Add("onclick", "processRequest('');");
                imgFirst.EnabledDuringCallBack = false;
                imgFirstTop.ImageUrl = sImageUrl;
                imgFirstTop.ToolTip = sToolTip;
                imgFirstTop.Attributes.Add("onclick", "processRequest('');");
                imgFirstTop.EnabledDuringCallBack = false;

                sImageUrl = Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
                sToolTip = Localization.GetString("imgLast.Text", LocalResourceFile);
                imgLast.ImageUrl = sImageUrl;
                imgLast.ToolTip = sToolTip;
                imgLast.EnabledDuringCallBack = false;
                imgLastTop.ImageUrl = sImageUrl;
                imgLastTop.ToolTip = sToolTip;
                imgLastTop.EnabledDuringCallBack = false;

                sImageUrl = Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
                sToolTip = Localization.GetString("imgNext.Text", LocalResourceFile);
                imgNext.ImageUrl = sImageUrl;
                imgNext.ToolTip = sToolTip;
                imgNext.EnabledDuringCallBack = false;
                imgNextTop.ImageUrl = sImageUrl;
                imgNextTop.ToolTip = sToolTip;
                imgNextTop.EnabledDuringCallBack = false;

                sImageUrl = Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
                sToolTip = Localization.GetString("imgPrevious.Text", LocalResourceFile);
                imgPrevious.ImageUrl = sImageUrl;
                imgPrevious.ToolTip = sToolTip;
                imgPrevious.EnabledDuringCallBack = false;
                imgPreviousTop.ImageUrl = sImageUrl;
                imgPreviousTop.ToolTip = sToolTip;
                imgPreviousTop.EnabledDuringCallBack = false;
            }
            else
            {
                tbNav1.Visible = false;
                tbNav2.Visible = false;
                trNav2.Visible = false;
            }

            // Rights are read only in folder mode, so in category mode the Allow flags stay false.
            // That means no edit column, no add button, and no folder or per-document track
            // buttons.
            if (IsFolderTree)
            {
                Hashtable oUserFolderSecurity = Security.GetUserFolderSecurity(FolderOrCategoryID);
                if (oUserFolderSecurity != null)
                {
                    // Each flag is only ever turned on here. The casts need the table to hold bool
                    // values under editdoc, adddoc, track and trackdoc.
                    if ((bool) oUserFolderSecurity["editdoc"])
                        AllowDocumentEdit = true;
                    if ((bool) oUserFolderSecurity["adddoc"])
                        AllowDocumentAdd = true;
                    if ((bool) oUserFolderSecurity["track"])
                        AllowTrack = true;
                    if ((bool) oUserFolderSecurity["trackdoc"])
                        AllowDocumentTrack = true;
                }
            }
        }

        /// <summary>
        /// Lazily builds the extension-to-icon map from GridDocumentIcon.xml next to the control.
        /// Each row needs extension and url columns, and a repeated extension makes Hashtable.Add
        /// throw.
        /// </summary>
        protected Hashtable DocumentIcons
        {
            get
            {
                if (_oDocumentIconsHT == null)
                {
                    if (_oDocumentIconsDS == null)
                        if (File.Exists(Server.MapPath(ResolveUrl("GridDocumentIcon.xml"))))
                        {
                            _oDocumentIconsDS = new DataSet();
                            _oDocumentIconsDS.ReadXml(Server.MapPath(ResolveUrl("GridDocumentIcon.xml")));
                        }

                    if (_oDocumentIconsDS != null)
                    {
                        _oDocumentIconsHT = new Hashtable();
                        // A row with extension .pdf and url images/pdf.png maps .pdf to that URL.
                        // Keys are stored as written, while SetIconUrl looks them up in lowercase.
                        for (int iRecord = 0; iRecord < _oDocumentIconsDS.Tables[0].Rows.Count; iRecord++)
                            _oDocumentIconsHT.Add(_oDocumentIconsDS.Tables[0].Rows[iRecord]["extension"].ToString(), _oDocumentIconsDS.Tables[0].Rows[iRecord]["url"].ToString());
                    }
                }

                // A missing XML file leaves only the default entry, so SetIconUrl returns the
                // default icon for every document.
                if (_oDocumentIconsHT == null)
                {
                    _oDocumentIconsHT = new Hashtable();
                    _oDocumentIconsHT.Add("default", "~/DesktopModules/DrameTra/DocumentLibrary/images/ic_default.png");
                }

                return _oDocumentIconsHT;
            }
        }

        #endregion

        #region DataGrid Events

        /// <summary>
        /// The header row gets column visibility and header buttons from the Allow and Display
        /// flags. Data rows get name, download, open and play links plus per-row buttons. Every
        /// link URL repeats one query-string shape built from TabId, the row's DataKeys value,
        /// portal, resource file, culture, control path and module id.
        /// </summary>
        protected void dgDocument_ItemDataBound(Object sender, DataGridItemEventArgs e)
        {
            if (e.Item.ItemType == ListItemType.Header)
            {
                DataGrid oDataGrid = null;
                oDataGrid = (DataGrid) sender;

                // Column 0 is the edit column. It shows only with edit rights, and the add button
                // inside it also needs add rights.
                if (!AllowDocumentEdit)
                    oDataGrid.Columns[0].Visible = false;
                else
                {
                    oDataGrid.Columns[0].Visible = true;
                    ImageButton cmdAdd;
                    cmdAdd = (ImageButton) e.Item.FindControl("cmdAdd");
                    cmdAdd.Visible = false;
                    if (AllowDocumentAdd)
                    {
                        cmdAdd.Visible = true;
                        cmdAdd.ImageUrl = Localization.GetString("imgAddDocument.ImageUrl", LocalResourceFile);
                        cmdAdd.ToolTip = Localization.GetString("imgAddDocument.Text", LocalResourceFile);
                    }
                }

                // Optional columns are found by comparing their header with the localized header
                // strings, so a header that differs from its resource text is never toggled here.
                foreach (DataGridColumn oDataGridColumn in oDataGrid.Columns)
                {
                    if (oDataGridColumn.HeaderText == Localization.GetString("DocumentIcon.Header", LocalResourceFile))
                    {
                        if (!DisplayDocumentIcon)
                            oDataGridColumn.Visible = false;
                        else
                            oDataGridColumn.Visible = true;
                    }
                    else if (oDataGridColumn.HeaderText == Localization.GetString("DocumentDescription.Header", LocalResourceFile))
                    {
                        if (!DisplayDocumentDescription)
                            oDataGridColumn.Visible = false;
                        else
                            oDataGridColumn.Visible = true;
                    }
                    else if (oDataGridColumn.HeaderText == Localization.GetString("DocumentSize.Header", LocalResourceFile))
                    {
                        if (!DisplayDocumentSize)
                            oDataGridColumn.Visible = false;
                        else
                            oDataGridColumn.Visible = true;
                    }
                    else if (oDataGridColumn.HeaderText == Localization.GetString("Uploaded.Header", LocalResourceFile))
                    {
                        if (!DisplayDocumentUploaded)
                            oDataGridColumn.Visible = false;
                        else
                            oDataGridColumn.Visible = true;
                    }
                    else if (oDataGridColumn.HeaderText == Localization.GetString("Modified.Header", LocalResourceFile))
                    {
                        if (!DisplayDocumentModified)
                            oDataGridColumn.Visible = false;
                        else
                            oDataGridColumn.Visible = true;
                    }
                }

                // The Track column shows for either folder or document tracking rights. The
                // int.MinValue check skips the toggle when no Track column was found on this
                // request.
                if (AllowDocumentTrack || AllowTrack)
                {
                    if (TrackColumnIndex > int.MinValue)
                        oDataGrid.Columns[TrackColumnIndex].Visible = true;
                } else if (TrackColumnIndex > int.MinValue)
                    oDataGrid.Columns[TrackColumnIndex].Visible = false;

                if (AllowTrack)
                {
                    ImageButton cmdTrack;
                    cmdTrack = (ImageButton) e.Item.FindControl("cmdTrack");
                    cmdTrack.Visible = true;

                    // Anonymous users see a disabled track button: its onclick returns false, so
                    // no postback happens.
                    if (!Security.UserIsAuthenticated)
                    {
                        cmdTrack.Attributes.Remove("onclick");
                        cmdTrack.Attributes.Add("onclick", "return false;");
                        cmdTrack.ImageUrl = Localization.GetString("cmdTrackNoLogin.ImageUrl", LocalResourceFile);
                        cmdTrack.ToolTip = Localization.GetString("cmdTrackNoLogin.Text", LocalResourceFile);
                    }
                    else
                    {
                        DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();
                        DocumentLibraryInfoFolder oTrack =
                            oDocumentLibraryController.SelectFolder(FolderOrCategoryID, Security.UserId);

                        // The button shows the folder's current tracking state, and its onclick
                        // asks to confirm the opposite change. Returning false on cancel stops the
                        // postback that would flip it in dgDocument_ItemCommand.
                        if (oTrack.FolderTrackOn)
                        {
                            string sFunction = "	if ( !confirm('" +
                                               Localization.GetString("trackFolderOffConfirm", LocalResourceFile) +
                                               "') ){";
                            sFunction += "				return false;";
                            sFunction += "		}";

                            cmdTrack.Attributes.Remove("onclick");
                            cmdTrack.Attributes.Add("onclick", sFunction);
                            cmdTrack.ImageUrl = Localization.GetString("cmdTrack.ImageUrl", LocalResourceFile);
                            cmdTrack.ToolTip = Localization.GetString("cmdTrack.Text", LocalResourceFile);
                        }
                        else
                        {
                            string sFunction = "	if (!confirm('" + Localization.GetString("trackFolderOnConfirm", LocalResourceFile) +
                                               "') ){";
                            sFunction += "				return false;";
                            sFunction += "		}";

                            cmdTrack.Attributes.Remove("onclick");
                            cmdTrack.Attributes.Add("onclick", sFunction);
                            cmdTrack.ImageUrl = Localization.GetString("cmdTrackNo.ImageUrl", LocalResourceFile);
                            cmdTrack.ToolTip = Localization.GetString("cmdTrackNo.Text", LocalResourceFile);
                        }
                    }
                }
                else
                {
                    ImageButton cmdTrack;
                    cmdTrack = (ImageButton) e.Item.FindControl("cmdTrack");
                    cmdTrack.Visible = false;
                }

                // Adds the sort arrow to this header row.
                SetupDatagridSort(e);
            }

            if (e.Item.ItemType == ListItemType.Item || e.Item.ItemType == ListItemType.AlternatingItem
                || e.Item.ItemType == ListItemType.SelectedItem)
            {
                // DateTime.MinValue means no expiration. Any other date at or before now marks the
                // row expired through the dgRowExpired class.
                DateTime oDate = ((DocumentLibraryInfoDocument) e.Item.DataItem).DocumentDate_Expiration;
                if (oDate != DateTime.MinValue)
                {
                    if (oDate.CompareTo(DateTime.Now) <= 0)
                        e.Item.CssClass = "dgRowExpired";
                }

                Control oControl = null;

                HyperLink lnkDocumentName = e.Item.FindControl("lnkDocumentName") as HyperLink;
                if (lnkDocumentName != null)
                {
                    string sCurrentCulture = Thread.CurrentThread.CurrentCulture.ToString();
                    // The name link points to FileDownloaderPage with cd=false, unlike the
                    // download link, which passes the confirm setting. Parent.Parent is cast to
                    // PortalModuleBase for TabId and ControlPath, so the control must sit two
                    // levels below a module control.
                    string sParameters =
                        GetFullUrl(ResolveUrl("/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?tabid=")) +
                        ((PortalModuleBase) Parent.Parent).TabId + "&did=" + dgDocument.DataKeys[e.Item.ItemIndex] +
                        "&pid=" + PortalId + "&lrf=" + LocalResourceFile + "&cl=" + sCurrentCulture + "&mcs=" +
                        Server.UrlEncode(((PortalModuleBase) Parent.Parent).ControlPath) + "&uarn=" +
                        UserAdministratorRoleName + "&cd=false" + "&tmid=" + TabModuleId;
                    // Folder mode sends ift=1, and category mode sends the category id as cid.
                    if (IsFolderTree)
                        sParameters += "&ift=1";
                    else
                        sParameters += "&cid=" + FolderOrCategoryID;
                    lnkDocumentName.NavigateUrl = sParameters;

                    // The link text is lowercased, so names ending .HTML or .htm alike open in a
                    // new window when the browser is reported as IE.
                    string sDocumentname = lnkDocumentName.Text.ToLower();
                    if ((sDocumentname.EndsWith(".html") || sDocumentname.EndsWith(".htm")))
                        if (Request.Browser.Browser == "IE")
                            lnkDocumentName.Target = "_blank";
                }

                // These row-level toggles repeat the header's Display flags for controls placed
                // inside row templates. A control missing from the template is skipped.
                oControl = e.Item.FindControl("DocumentIcon");
                if (oControl != null)
                {
                    if ((!DisplayDocumentIcon))
                        oControl.Visible = false;
                    else
                        oControl.Visible = true;
                }
                oControl = e.Item.FindControl("DocumentDescription");
                if (oControl != null)
                {
                    if ((!DisplayDocumentDescription))
                        oControl.Visible = false;
                    else
                        oControl.Visible = true;
                }
                oControl = e.Item.FindControl("DocumentSize");
                if (oControl != null)
                {
                    if ((!DisplayDocumentSize))
                        oControl.Visible = false;
                    else
                        oControl.Visible = true;
                }
                // Inline labels get the same localized header texts that the columns use.
                oControl = e.Item.FindControl("lblDocumentSize");
                if (oControl != null)
                    ((Label) oControl).Text = Localization.GetString("DocumentSize.Header", LocalResourceFile);
                oControl = e.Item.FindControl("Uploaded");
                if (oControl != null)
                {
                    if ((!DisplayDocumentUploaded))
                        oControl.Visible = false;
                    else
                        oControl.Visible = true;
                }
                oControl = e.Item.FindControl("lblUploaded");
                if (oControl != null)
                    ((Label) oControl).Text = Localization.GetString("Uploaded.Header", LocalResourceFile);
                oControl = e.Item.FindControl("Modified");
                if (oControl != null)
                {
                    if ((!DisplayDocumentModified))
                        oControl.Visible = false;
                    else
                        oControl.Visible = true;
                }
                oControl = e.Item.FindControl("lblModified");
                if (oControl != null)
                    ((Label) oControl).Text = Localization.GetString("Modified.Header", LocalResourceFile);
                oControl = e.Item.FindControl("cmdTrackDoc");
                if (oControl != null)
                {
                    if (AllowDocumentTrack)
                        oControl.Visible = true;
                    else
                        oControl.Visible = false;
                }

                // Edit rights style the edit button and decide the versions button, which shows
                // only when versioning is on and the document has versions.
                if (AllowDocumentEdit)
                {
                    if ((e.Item.FindControl("cmdEdit") != null))
                    {
                        ImageButton cmdEdit;
                        cmdEdit = (ImageButton) e.Item.FindControl("cmdEdit");
                        cmdEdit.ImageUrl = Localization.GetString("imgEditDocument.ImageUrl", LocalResourceFile);
                        cmdEdit.ToolTip = Localization.GetString("imgEditDocument.Text", LocalResourceFile);
                    }

                    if ((e.Item.FindControl("cmdVersions") != null))
                    {
                        ImageButton cmdVersions;
                        cmdVersions = (ImageButton) e.Item.FindControl("cmdVersions");
                        if (VersioningEnabled)
                        {
                            if (((DocumentLibraryInfoDocument) e.Item.DataItem).DocumentVersionsExist)
                            {
                                cmdVersions.ImageUrl = ResolveUrl(Localization.GetString("cmdDocVerView.ImageUrl", LocalResourceFile));
                                cmdVersions.ToolTip = Localization.GetString("cmdDocVerView.AlternateText", LocalResourceFile);
                            }
                            else
                            {
                                cmdVersions.Visible = false;
                            }
                        }
                        else
                        {
                            cmdVersions.Visible = false;
                        }
                    }
                }

                // Per-document tracking gives anonymous users a disabled button. Signed-in users
                // see the row's current state, and a click posts back TrackDoc to flip it. The
                // FindControl result is cast without a null check, so the template must hold
                // cmdTrackDoc whenever this right is granted.
                if (AllowDocumentTrack)
                {
                    ImageButton cmdTrackDoc;
                    cmdTrackDoc = (ImageButton) e.Item.FindControl("cmdTrackDoc");
                    cmdTrackDoc.Visible = true;

                    if (!Security.UserIsAuthenticated)
                    {
                        cmdTrackDoc.Attributes.Remove("onclick");
                        cmdTrackDoc.Attributes.Add("onclick", "return false;");
                        cmdTrackDoc.ImageUrl = Localization.GetString("cmdTrackNoLogin.ImageUrl", LocalResourceFile);
                        cmdTrackDoc.ToolTip = Localization.GetString("cmdTrackDocNoLogin.Text", LocalResourceFile);
                    }
                    else
                    {
                        if (((DocumentLibraryInfoDocument) e.Item.DataItem).DocumentTrackOn)
                        {
                            cmdTrackDoc.Attributes.Remove("onclick");
                            cmdTrackDoc.ImageUrl = Localization.GetString("cmdTrack.ImageUrl", LocalResourceFile);
                            cmdTrackDoc.ToolTip = Localization.GetString("cmdTrackDoc.Text", LocalResourceFile);
                        }
                        else
                        {
                            cmdTrackDoc.Attributes.Remove("onclick");
                            cmdTrackDoc.ImageUrl = Localization.GetString("cmdTrackNo.ImageUrl", LocalResourceFile);
                            cmdTrackDoc.ToolTip = Localization.GetString("cmdTrackDocNo.Text", LocalResourceFile);
                        }
                    }
                }

                // The download link uses the same URL shape as the name link but passes
                // Security.ConfirmDownload as cd.
                if ((e.Item.FindControl("lnkDownload") != null))
                {
                    HyperLink lnkDownload;
                    lnkDownload = (HyperLink) e.Item.FindControl("lnkDownload");
                    lnkDownload.ImageUrl = Localization.GetString("imgDownloadDocument.ImageUrl", LocalResourceFile);
                    lnkDownload.ToolTip = Localization.GetString("imgDownloadDocument.Text", LocalResourceFile);
                    string sCurrentCulture = Thread.CurrentThread.CurrentCulture.ToString();
                    string sParameters = GetFullUrl(ResolveUrl("/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?tabid=")) +
                            ((PortalModuleBase) Parent.Parent).TabId + "&did=" + dgDocument.DataKeys[e.Item.ItemIndex] +
                            "&pid=" + PortalId + "&lrf=" + LocalResourceFile + "&cl=" + sCurrentCulture + "&mcs=" +
                            Server.UrlEncode(((PortalModuleBase) Parent.Parent).ControlPath) + "&uarn=" +
                            UserAdministratorRoleName + "&cd=" + Security.ConfirmDownload + "&tmid=" + TabModuleId;
                    if (IsFolderTree)
                        sParameters += "&ift=1";
                    else
                        sParameters += "&cid=" + FolderOrCategoryID;

                    // With confirmation on, the href calls popUp with the URL instead of linking
                    // to it. Otherwise it links directly, and .html or .htm names open in a new
                    // window for a browser reported as IE.
                    if (Security.ConfirmDownload)
                    {
                        lnkDownload.Attributes.Add("href", "javascript:popUp('" + sParameters + "');");
                    }
                    else
                    {
                        lnkDownload.Attributes.Add("href", sParameters);

                        DocumentLibraryInfoDocument oDocumentLibraryInfoDocument = e.Item.DataItem as DocumentLibraryInfoDocument;
                        string sDocumentName = oDocumentLibraryInfoDocument.DocumentName.ToLower();
                        if ((sDocumentName.EndsWith(".html") || sDocumentName.EndsWith(".htm")))
                            if (Request.Browser.Browser == "IE")
                                lnkDownload.Target = "_blank";
                    }
                }

                // The open-in-application link needs WebDAV on, edit rights, UNC share mode off
                // and a user agent containing MSIE. Failing any of these hides it.
                if ((e.Item.FindControl("lnkWebDav") != null))
                {
                    HyperLink lnkWebDav;
                    lnkWebDav = (HyperLink) e.Item.FindControl("lnkWebDav");
                    if (EnableWebDav && AllowDocumentEdit)
                    {
                        string browserType = Request.UserAgent;
                        bool isIE = false;
                        if (browserType.IndexOf("MSIE") >= 0)
                            isIE = true;

                        if ((RootFolderModeUNCShare == false) && isIE != false)
                        {
                            DocumentLibraryInfoDocument oDocumentLibraryInfoDocument
                                = (DocumentLibraryInfoDocument) e.Item.DataItem;
                            string sDocumentPath = "";
                            string sDocumentName = "";
                            string sCompleteName = "";

                            // The folder's physical path is converted by
                            // PathHelper.PhysicalToAbsolute and joined to the stored internal file
                            // name with a single slash.
                            sDocumentPath = PathHelper.PhysicalToAbsolute(Security.GetFolderPath(FolderOrCategoryID));
                            sDocumentName = oDocumentLibraryInfoDocument.DocumentNameInternal;
                            sCompleteName = sDocumentPath.TrimEnd('/') + "/" + sDocumentName;

                            string sApplicationName = string.Empty;
                            string sExtension = string.Empty;
                            // A name without a dot makes LastIndexOf return -1, so Substring(-1)
                            // throws; the error is logged and the empty extension hides the link.
                            // Example: report.docx gives .docx.
                            try
                            {
                                sExtension = sCompleteName.Substring(sCompleteName.LastIndexOf("."));
                            }
                            catch (Exception exc)
                            {
                                DorvatorLog.Error(exc);
                            }

                            if (sExtension != string.Empty)
                            {
                                // Extensions match case-sensitively, so .DOCX selects no
                                // application and the link is hidden. Each group selects one
                                // ActiveX application name for openDocument.
                                switch (sExtension)
                                {
                                    case ".doc":
                                    case ".dot":
                                    case ".docx":
                                    case ".docm":
                                    case ".dotx":
                                    case ".dotm":
                                    case ".rtf":
                                    case ".txt":
                                        sApplicationName = "Word.Application";
                                        break;
                                    case ".xls":
                                    case ".xlsx":
                                    case ".xlsm":
                                    case ".xltx":
                                    case ".xltm":
                                        sApplicationName = "Excel.Application";
                                        break;
                                    case ".ppt":
                                    case ".pptx":
                                        sApplicationName = "PowerPoint.Application";
                                        break;
                                    default:
                                        break;
                                }

                                if (sApplicationName != string.Empty)
                                {
                                    lnkWebDav.ImageUrl =
                                        Localization.GetString("imgWebDavDocument.ImageUrl", LocalResourceFile);
                                    lnkWebDav.ToolTip =
                                        Localization.GetString("imgWebDavDocument.Text", LocalResourceFile);
                                    lnkWebDav.Attributes.Add("target", "_new");
                                    lnkWebDav.Attributes.Add("href", "#");
                                    // The path is escaped for a single-quoted script string:
                                    // backslashes are doubled and quotes and angle brackets become
                                    // escapes, so a file named it's.doc stays one argument.
                                    lnkWebDav.Attributes.Add("onclick", "openDocument('" + sCompleteName.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\x22").Replace("<", "\\x3C").Replace(">", "\\x3E") + "','" +
                                                                        sApplicationName + "');return false;");
                                }
                                else
                                {
                                    lnkWebDav.Visible = false;
                                }
                            }
                            else
                            {
                                lnkWebDav.Visible = false;
                            }
                        }
                        else
                        {
                            lnkWebDav.Visible = false;
                        }
                    }
                    else
                    {
                        lnkWebDav.Visible = false;
                    }
                }

                // lnkPlay takes precedence. A row holding only lnkPlayThumbnail sets bTB, which
                // allows a thumbnail image for pictures.
                if ((e.Item.FindControl("lnkPlay") != null) || (e.Item.FindControl("lnkPlayThumbnail") != null))
                {
                    HyperLink lnkPlay;
                    bool bTB = false;
                    if ((e.Item.FindControl("lnkPlay") != null))
                        lnkPlay = (HyperLink) e.Item.FindControl("lnkPlay");
                    else
                    {
                        lnkPlay = (HyperLink) e.Item.FindControl("lnkPlayThumbnail");
                        bTB = true;
                    }

                    DocumentLibraryInfoDocument oDocumentLibraryInfoDocument
                        = e.Item.DataItem as DocumentLibraryInfoDocument;
                    // Only multimedia documents with DisplayMedia on get a live play link. Others
                    // show the Off image when media is on, or have the link hidden.
                    if (DisplayMedia && Security.IsMultimedia(oDocumentLibraryInfoDocument.DocumentName))
                    {
                        // The thumbnail URL carries the document id and the configured thumbnail
                        // size as query values.
                        if (bTB && Security.IsPicture(oDocumentLibraryInfoDocument.DocumentName))
                            lnkPlay.ImageUrl = TemplateSourceDirectory + "/Components/Thumbnails/GetThumbnailPage.aspx?did=" +
                                                   Security.URLEncode(oDocumentLibraryInfoDocument.DocumentId.ToString()) + 
                                                   "&width=" + ThumbnailWidth + "&height=" + ThumbnailHeight + "&tmid=" + TabModuleId + "&pid=" + PortalId;
                        else
                            lnkPlay.ImageUrl = Localization.GetString("imgPlay.ImageUrl", LocalResourceFile);
                        lnkPlay.ToolTip = Localization.GetString("imgPlay.Text", LocalResourceFile);
                        // The rel value carries the box size as two numbers: vidbox 320 240
                        // without BoxSize, and vidbox 640 480 for BoxSize 640x480.
                        string sGroupName = "vidbox 320 240";
                        if (BoxSize != null)
                        {
                            sGroupName = "vidbox " + BoxSize.Replace("x", " ");
                        }
                        lnkPlay.Attributes.Add("rel", sGroupName);
                        
                        string sCurrentCulture = Thread.CurrentThread.CurrentCulture.ToString();
                        // The play URL has the same shape as the name link, with cd=false.
                        string sParameters = GetFullUrl(ResolveUrl("/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?tabid=")) +
                                ((PortalModuleBase) Parent.Parent).TabId + "&did=" +
                                dgDocument.DataKeys[e.Item.ItemIndex] + "&pid=" + PortalId + "&lrf=" + LocalResourceFile +
                                "&cl=" + sCurrentCulture + "&mcs=" +
                                Server.UrlEncode(((PortalModuleBase) Parent.Parent).ControlPath) + "&uarn=" +
                                UserAdministratorRoleName + "&cd=false" +
                                "&tmid=" + TabModuleId;

                        if (IsFolderTree)
                            sParameters += "&ift=1";
                        else
                            sParameters += "&cid=" + FolderOrCategoryID;

                        // A picture larger than the box gets one limiting dimension appended,
                        // which needs the image file's real size.
                        if (Security.IsPicture(oDocumentLibraryInfoDocument.DocumentName))
                        {
                            string sSourcePath = "";
                            // In category mode the document is reloaded to learn its folder,
                            // because the file path is built from a folder path.
                            if (IsFolderTree)
                                sSourcePath = Security.GetFolderPath(FolderOrCategoryID);
                            else
                            {
                                DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();
                                DocumentLibraryInfoDocument oDocumentLibraryInfoDocumentTemp =
                                    oDocumentLibraryController.SelectDocument(
                                        oDocumentLibraryInfoDocument.DocumentId, UserId);
                                sSourcePath = Security.GetFolderPath(oDocumentLibraryInfoDocumentTemp.FolderId);
                            }
                            string sFilename = Path.Combine(sSourcePath, oDocumentLibraryInfoDocument.DocumentNameInternal);

                            System.Drawing.Image oImage = null;

                            // Any failure here, such as a missing file, a null BoxSize or a
                            // non-numeric size, is logged and leaves the URL without a size value.
                            try
                            {
                                oImage = System.Drawing.Image.FromFile(sFilename);
                                string[] sSize = BoxSize.Split('x');
                                int iWidth = int.Parse(sSize[0]);
                                int iHeight = int.Parse(sSize[1]);

                                // When both sides overflow, the side with the larger overflow
                                // limits. With box 640x480: 800x500 overflows by 160 and 20 and
                                // adds width=640; 1000x1200 overflows by 360 and 720 and adds
                                // height=480; 600x900 overflows only in height and adds
                                // height=480.
                                if ((oImage.Width > iWidth) && (oImage.Height > iHeight))
                                {
                                    int iDifW = oImage.Width - iWidth;
                                    int iDifH = oImage.Height - iHeight;

                                    if (iDifW >= iDifH)
                                    {
                                        sParameters += "&width=" + iWidth;
                                    }
                                    else
                                    {
                                        sParameters += "&height=" + iHeight;
                                    }
                                }
                                else if (oImage.Width > iWidth)
                                {
                                    sParameters += "&width=" + iWidth;
                                }
                                else if (oImage.Height > iHeight)
                                {
                                    sParameters += "&height=" + iHeight;
                                }
                            }
                            catch (Exception exc)
                            {
                                DorvatorLog.Error(exc);
                            }
                            finally
                            {
                                // The image is opened only to read its size, and disposing it
                                // releases the file.
                                if (oImage != null) oImage.Dispose();
                            }
                        }

                        // The user name and the document's display name end the URL.
                        sParameters += "&un=" + Security.URLEncode(Security.UserName);

                        lnkPlay.NavigateUrl = sParameters + "&fn=" + oDocumentLibraryInfoDocument.DocumentName;
                    }
                    else
                    {
                        if (DisplayMedia)
                            lnkPlay.ImageUrl = Localization.GetString("imgPlayOff.ImageUrl", LocalResourceFile);
                        else
                            lnkPlay.Visible = false;
                    }
                }
            }
        }

        /// <summary>
        /// Builds scheme, host, port and application path from the current request, then appends
        /// sRelativeUrl. Callers pass a ResolveUrl result starting with a slash.
        /// </summary>
        public string GetFullUrl(string sRelativeUrl)
        {
            HttpRequest Request = HttpContext.Current.Request;
            Uri url = Request.Url;
            // The port appears only when it is not the scheme's default: 8080 gives :8080, while
            // 443 on https gives nothing.
            string port = (url.IsDefaultPort ? string.Empty : String.Format(":{0}", Request.Url.Port));
            return String.Format("{0}://{1}{2}{3}" + sRelativeUrl, url.Scheme, url.Host, port, Request.ApplicationPath);
        }

        /// <summary>
        /// Cuts names longer than DisplayLength and adds an ellipsis. Example: Quarterly.pdf with
        /// DisplayLength 6 becomes Quarte..., DisplayLength 0 turns any non-empty name into an
        /// empty one, and the int.MaxValue default keeps every name whole.
        /// </summary>
        public string SetDisplayLength(Object oDocumentName)
        {
            string sDocumentName = oDocumentName.ToString();
            if (sDocumentName.Length > DisplayLength)
            {
                if (DisplayLength == 0)
                    sDocumentName = "";
                else
                    sDocumentName = sDocumentName.Substring(0, DisplayLength) + "...";
            }
            return sDocumentName;
        }

        /// <summary>
        /// Returns the icon URL for a file name's lowercased extension, or the default entry when
        /// the extension is unknown or empty. Example: Plan.PDF looks up .pdf, while README has no
        /// extension and falls back to default.
        /// </summary>
        public string SetIconUrl(Object oDocumentName)
        {
            string sIconUrl = oDocumentName.ToString();
            string sExtension = "";
            try
            {
                // Path.GetExtension can throw on illegal path characters. The error is logged, and
                // the empty extension then selects the default icon.
                sExtension = Path.GetExtension(sIconUrl).ToLower();
            }
            catch (Exception exc)
            {
                DorvatorLog.Error(exc);
            }

            if (DocumentIcons.ContainsKey(sExtension))
                return DocumentIcons[sExtension].ToString();
            return DocumentIcons["default"].ToString();
        }

        /// <summary>
        /// Handles the row and header buttons by CommandArgument. Add, Edit and Versions only queue
        /// client script that shows another detail pane and asks that pane's control, through
        /// Anthem_InvokeControlMethod, to bind. TrackDoc and Track flip a subscription and rebind
        /// here.
        /// </summary>
        protected void dgDocument_ItemCommand(Object source, DataGridCommandEventArgs e)
        {
            if (e.CommandArgument.ToString() == "Add")
            {
                // Saves the grid page so BindDataAfterEdit can return to it after the upload pane.
                CurrentPageIndex = dgDocument.CurrentPageIndex;
                Anthem.Manager.AddScriptForClientSideEval(
                    "displayDetailPanes(4);Anthem_InvokeControlMethod(g_sUploadDocumentClientId, 'BindData', [-1," +
                    FolderOrCategoryID + "], processCallback);");
            }

            if (e.CommandArgument.ToString() == "Edit")
            {
                CurrentPageIndex = dgDocument.CurrentPageIndex;
                // The row's DataKeys value is the document id, passed with 'E' to the edit
                // control.
                Anthem.Manager.AddScriptForClientSideEval(
                    "displayDetailPanes(3);Anthem_InvokeControlMethod(g_sEditDocumentClientId, 'BindData', [" +
                    dgDocument.DataKeys[e.Item.ItemIndex] + ", 'E'], processCallback);");
            }

            // Versions does not save the page index, so a later BindDataAfterEdit returns to
            // whichever page was saved last.
            if (e.CommandArgument.ToString() == "Versions")
            {
                Anthem.Manager.AddScriptForClientSideEval(
                    "displayDetailPanes(6);Anthem_InvokeControlMethod(g_sEditDocumentVersionClientId, 'BindData', [" +
                    dgDocument.DataKeys[e.Item.ItemIndex] + "], processCallback);");
            }

            // Reloads the document to read its current tracking state, then deletes or inserts the
            // user's track so the click flips it. BindData then redraws the button.
            if (e.CommandArgument.ToString() == "TrackDoc")
            {
                CurrentPageIndex = dgDocument.CurrentPageIndex;
                DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();
                DocumentLibraryInfoDocument
                    oDocumentLibraryInfoDocument =
                        oDocumentLibraryController.SelectDocument(
                            int.Parse(dgDocument.DataKeys[e.Item.ItemIndex].ToString()), UserId);

                if (oDocumentLibraryInfoDocument.DocumentTrackOn)
                    oDocumentLibraryController.DeleteDocumentTrack(
                        int.Parse(dgDocument.DataKeys[e.Item.ItemIndex].ToString()), Security.UserId);
                else
                    oDocumentLibraryController.InsertDocumentTrack(
                        int.Parse(dgDocument.DataKeys[e.Item.ItemIndex].ToString()), Security.UserId);

                BindData();
            }

            // Flips the user's folder tracking the same way, for the current FolderOrCategoryID.
            if (e.CommandArgument.ToString() == "Track")
            {
                CurrentPageIndex = dgDocument.CurrentPageIndex;
                DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();
                DocumentLibraryInfoFolder oTrack =
                    oDocumentLibraryController.SelectFolder(FolderOrCategoryID, Security.UserId);

                if (oTrack.FolderTrackOn)
                    oDocumentLibraryController.DeleteFolderTrack(FolderOrCategoryID, Security.UserId);
                else
                    oDocumentLibraryController.InsertFolderTrack(FolderOrCategoryID, Security.UserId);

                BindData();
            }
        }

        #endregion

        #region Navigation

        /// <summary>
        /// Page count from the total rows. Example: 25 rows at 10 per page gives 3, 20 rows gives
        /// 2, and 0 rows gives 0.
        /// </summary>
        private int TotalPages(DataGrid dg)
        {
            if ((dg.VirtualItemCount%dg.PageSize) == 0)
                return dg.VirtualItemCount/dg.PageSize;
            return (dg.VirtualItemCount/dg.PageSize) + 1;
        }

        /// <summary>
        /// Zero-based index of the last page: 25 rows at 10 per page gives 2, 20 rows gives 1, and
        /// 0 rows gives -1.
        /// </summary>
        private int LastPage(DataGrid dg)
        {
            if ((dg.VirtualItemCount%dg.PageSize) == 0)
                return (dg.VirtualItemCount/dg.PageSize) - 1;
            return dg.VirtualItemCount/dg.PageSize;
        }

        /// <summary>
        /// Fills the record count, the page-of text and both jump lists after a bind.
        /// lblRecordCount also serves as storage: cboPageSize_SelectedIndexChanged parses it back
        /// to recompute the page.
        /// </summary>
        private void SetupNavigationStatistics()
        {
            lblRecordCount.Text = dgDocument.VirtualItemCount.ToString();
            // {0} is the one-based current page and {1} the total page count; with no pages both
            // read 0.
            lblPageCount.Text = Localization.GetString("lblPageCount.Text", LocalResourceFile)
                .Replace("{0}", (TotalPages(dgDocument) == 0) ? "0" : (dgDocument.CurrentPageIndex + 1).ToString())
                .Replace("{1}", TotalPages(dgDocument).ToString());
            try
            {
                cboPageSize.SelectedValue = dgDocument.PageSize.ToString();
            }
            catch (Exception exc)
            {
                DorvatorLog.Error(exc);
            }

            // Each item shows the one-based page number and holds the zero-based index as its
            // value, for example text 3 with value 2.
            cboJumpToPageTop.Items.Clear();
            cboJumpToPage.Items.Clear();
            for (int iPage = 0; iPage < TotalPages(dgDocument); iPage++)
            {
                cboJumpToPageTop.Items.Add(new ListItem(Convert.ToString(iPage + 1), Convert.ToString(iPage)));
                cboJumpToPage.Items.Add(new ListItem(Convert.ToString(iPage + 1), Convert.ToString(iPage)));
            }
            // SelectedIndex equals the page index because the lists hold exactly one item per
            // page, starting from 0.
            cboJumpToPageTop.SelectedIndex = dgDocument.CurrentPageIndex;
            cboJumpToPage.SelectedIndex = dgDocument.CurrentPageIndex;
        }

        /// <summary>
        /// Enables or disables each pager pair. An enabled button gets the normal image and loses
        /// its onclick; a disabled one gets the Off image and onclick return false, which stops the
        /// postback.
        /// </summary>
        private void SetupNavigationPager()
        {
            string sImageUrl = "";
            // First and Previous need more rows than one page and a page after the first; Last and
            // Next need more than one page and a page before the last. Example: 25 rows, 10 per
            // page, page index 2 leaves First and Previous on and Last and Next off.
            if ((dgDocument.VirtualItemCount > dgDocument.PageSize) && (dgDocument.CurrentPageIndex > 0))
            {
                sImageUrl = Localization.GetString("imgFirst.ImageUrl", LocalResourceFile);
                imgFirst.Attributes.Remove("onclick");
                imgFirstTop.Attributes.Remove("onclick");
            }
            else
            {
                sImageUrl = Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
                imgFirst.Attributes.Add("onclick", "return false;");
                imgFirstTop.Attributes.Add("onclick", "return false;");
            }
            imgFirst.ImageUrl = sImageUrl;
            imgFirstTop.ImageUrl = sImageUrl;

            if ((dgDocument.VirtualItemCount > dgDocument.PageSize) && (dgDocument.CurrentPageIndex < LastPage(dgDocument)))
            {
                sImageUrl = Localization.GetString("imgLast.ImageUrl", LocalResourceFile);
                imgLast.Attributes.Remove("onclick");
                imgLastTop.Attributes.Remove("onclick");
            }
            else
            {
                sImageUrl = Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
                imgLast.Attributes.Add("onclick", "return false;");
                imgLastTop.Attributes.Add("onclick", "return false;");
            }
            imgLast.ImageUrl = sImageUrl;
            imgLastTop.ImageUrl = sImageUrl;

            if ((dgDocument.VirtualItemCount > dgDocument.PageSize) &&
                (dgDocument.CurrentPageIndex < LastPage(dgDocument)))
            {
                sImageUrl = Localization.GetString("imgNext.ImageUrl", LocalResourceFile);
                imgNext.Attributes.Remove("onclick");
                imgNextTop.Attributes.Remove("onclick");
            }
            else
            {
                sImageUrl = Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
                imgNext.Attributes.Add("onclick", "return false;");
                imgNextTop.Attributes.Add("onclick", "return false;");
            }
            imgNext.ImageUrl = sImageUrl;
            imgNextTop.ImageUrl = sImageUrl;

            if ((dgDocument.VirtualItemCount > dgDocument.PageSize) && (dgDocument.CurrentPageIndex >= 1))
            {
                sImageUrl = Localization.GetString("imgPrevious.ImageUrl", LocalResourceFile);
                imgPrevious.Attributes.Remove("onclick");
                imgPreviousTop.Attributes.Remove("onclick");
            }
            else
            {
                sImageUrl = Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
                imgPrevious.Attributes.Add("onclick", "return false;");
                imgPreviousTop.Attributes.Add("onclick", "return false;");
            }
            imgPrevious.ImageUrl = sImageUrl;
            imgPreviousTop.ImageUrl = sImageUrl;
        }

        /// <summary>
        /// F, P, N and L move to the first, previous, next and last page. P and N are not bounded
        /// here; SetupNavigationPager disables those buttons at the ends, and BindData pulls any
        /// index past the end back to the last page.
        /// </summary>
        protected void imgNavigation_Command(object sender, CommandEventArgs e)
        {
            switch (e.CommandArgument.ToString())
            {
                case "F":
                    dgDocument.CurrentPageIndex = 0;
                    break;
                case "P":
                    dgDocument.CurrentPageIndex = dgDocument.CurrentPageIndex - 1;
                    break;
                case "N":
                    dgDocument.CurrentPageIndex = dgDocument.CurrentPageIndex + 1;
                    break;
                case "L":
                    dgDocument.CurrentPageIndex = LastPage(dgDocument);
                    break;
            }
            BindData();
        }

        /// <summary>
        /// The list value is the zero-based page index set in SetupNavigationStatistics.
        /// </summary>
        protected void cboJumpToPage_SelectedIndexChanged(object sender, EventArgs e)
        {
            dgDocument.CurrentPageIndex = int.Parse(((DropDownList) sender).SelectedItem.Value);
            BindData();
        }

        /// <summary>
        /// Applies the new page size and keeps the current page inside the new page count. Example:
        /// 45 records at size 25 give 45 % 25 = 20 and 45 / 25 = 1, so 2 pages, and an index of 3
        /// drops to 1. With 0 records iMod is 0 and the index is left for BindData.
        /// </summary>
        protected void cboPageSize_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The total comes from the label that SetupNavigationStatistics filled on the last
            // bind.
            int iRecords = int.Parse(lblRecordCount.Text);
            ItemsPerPage = int.Parse(((DropDownList) sender).SelectedItem.Value);
            dgDocument.PageSize = int.Parse(((DropDownList) sender).SelectedItem.Value);

            int iRess = iRecords%dgDocument.PageSize;
            int iMod = iRecords/dgDocument.PageSize;

            if (iRess > 0)
                iMod++;
            if (dgDocument.CurrentPageIndex >= iMod && iMod - 1 >= 0)
                dgDocument.CurrentPageIndex = iMod - 1;

            BindData();
        }

        #endregion

        #region Sorting

        /// <summary>
        /// Appends an up arrow for ASC, or a down arrow otherwise, to the header cell whose column
        /// SortExpression equals SortFieldName, stopping at the first match.
        /// </summary>
        private void SetupDatagridSort(DataGridItemEventArgs e)
        {
            int columnCount = dgDocument.Columns.Count;
            int i = 0;
            string arrow = "";
            if (SortFieldName != string.Empty)
            {
                if (SortFieldDirection == "ASC")
                {
                    arrow = ResolveUrl("images/dgArrowU.png");
                }
                else
                {
                    arrow = ResolveUrl("images/dgArrowD.png");
                }
                for (i = 0; i <= columnCount - 1; i++)
                {
                    if (dgDocument.Columns[i].SortExpression == SortFieldName)
                    {
                        e.Item.Cells[i].Controls.Add(new LiteralControl("&nbsp;<img src='" + arrow + "'>"));
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Clicking the sorted column flips its direction, while clicking another column, or
        /// sorting for the first time, starts at ASC. Example: from Name ASC, clicking Name gives
        /// Name DESC and clicking Size gives Size ASC. The grid always returns to the first page.
        /// </summary>
        protected void dgDocument_SortCommand(object source, DataGridSortCommandEventArgs e)
        {
            if (SortFieldName != string.Empty)
            {
                if (SortFieldName == e.SortExpression)
                {
                    if (SortFieldDirection == "ASC")
                        SortFieldDirection = "DESC";
                    else
                        SortFieldDirection = "ASC";
                }
                else
                {
                    SortFieldDirection = "ASC";
                }
            }
            // The new expression is stored only after the direction choice, which compares against
            // the previous one.
            SortFieldName = e.SortExpression;
            dgDocument.CurrentPageIndex = 0;
            BindData();
        }

        #endregion

        #region Data Hanlding

        /// <summary>
        /// Entry point for hosts and client callbacks to show a folder or category. A new id resets
        /// the grid to page 0, while the same id keeps the current page, which BindDataAfterEdit
        /// relies on.
        /// </summary>
        [Anthem.Method]
        public void BindData(int iFolderOrCategoryID, bool bIsFolderTree)
        {
            // A missing '.' footer means this grid object's columns have not been localized, so
            // localization is requested again.
            if ((dgDocument.Columns[0].FooterText != "."))
                LocalizeDataGrid = true;

            if (FolderOrCategoryID != iFolderOrCategoryID)
            {
                dgDocument.CurrentPageIndex = 0;
                FolderOrCategoryID = iFolderOrCategoryID;
            }

            IsFolderTree = bIsFolderTree;

            // View statistics are recorded for the folder or category together with the module and
            // user. A failure is logged and does not stop the bind.
            try
            {
                DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();
                if (bIsFolderTree)
                    oDocumentLibraryController.InsertFolderStats(FolderOrCategoryID, Security.TabModuleId, Security.UserId, Security.UserFullName);
                else
                    oDocumentLibraryController.InsertCategoryStats(FolderOrCategoryID, Security.TabModuleId, Security.UserId, Security.UserFullName);
            }
            catch (Exception exc)
            {
                DorvatorLog.Error(exc);
            }
            
            BindData();
        }

        [Anthem.Method]
        public void BindDataAfterEdit(int iFolderOrCategoryId, bool bIsFolderTree)
        {
            // Restores the page saved in CurrentPageIndex before rebinding; when the id matches
            // the current one, BindData(int,bool) keeps this page.
            dgDocument.CurrentPageIndex = CurrentPageIndex;
            BindData(iFolderOrCategoryId, bIsFolderTree);
        }

        /// <summary>
        /// Core bind used by every path. SetupIsCallback runs first so the Allow flags and
        /// localization are ready before DataBind raises the row events.
        /// </summary>
        protected void BindData()
        {
            SetupIsCallback();

            lblDocumentGrid.Visible = false;
            repFolder.Visible = false;
            repCategory.Visible = false;

            dgDocument.Visible = true;

            DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();

            bool bEdit = false;
            bool bView = false;

            // Only the view and edit rights matter here, and edit is passed on to the count and
            // paging queries.
            if (IsFolderTree)
            {
                Hashtable oUserFolderSecurity = Security.GetUserFolderSecurity(FolderOrCategoryID);
                if (oUserFolderSecurity != null)
                {
                    if ((bool) oUserFolderSecurity["view"])
                        bView = true;
                    if ((bool) oUserFolderSecurity["edit"])
                        bEdit = true;
                }
            }
            else
            {
                Hashtable oUserCategorySecurity = Security.GetUserCategorySecurity(FolderOrCategoryID);
                if (oUserCategorySecurity != null)
                {
                    if ((bool) oUserCategorySecurity["view"])
                        bView = true;
                    if ((bool) oUserCategorySecurity["edit"])
                        bEdit = true;
                }
            }

            // Without the view right, the grid and pagers are hidden and the empty label is shown;
            // no document query runs.
            if (!bView)
            {
                dgDocument.Visible = false;
                tbNav1.Visible = false;
                tbNav2.Visible = false;
                lblDocumentGrid.Visible = true;
                return;
            }

            // VirtualItemCount holds the total row count, so the grid knows the page count while
            // only one page is fetched.
            dgDocument.VirtualItemCount = oDocumentLibraryController.SelectDocumentCount(FolderOrCategoryID,
                                                                                         IsFolderTree, IsFlatView, bEdit);
            if (dgDocument.VirtualItemCount > 0)
            {
                // Clamps a page index past the end to the last page. Example: 25 rows at 10 per
                // page gives ceil(2.5) - 1 = 2, so index 5 becomes 2. With a single page iPages is
                // 0 and the lower pager row is hidden.
                double iPages = (double) dgDocument.VirtualItemCount/(double) dgDocument.PageSize;
                iPages = Math.Ceiling(iPages) - 1;
                if ((dgDocument.CurrentPageIndex > 0) && (dgDocument.CurrentPageIndex > iPages))
                    dgDocument.CurrentPageIndex = (int) iPages;
                if (DisplayNavigation && (iPages == 0))
                    trNav2.Visible = false;

                ArrayList oList = null;
                if (DisplayNavigation)
                {
                    // The query takes a one-based page number, hence CurrentPageIndex + 1, and a
                    // sort expression such as Name DESC, or null before any sort.
                    oList = oDocumentLibraryController.SelectDocumentPaging(FolderOrCategoryID,
                                                                            ((SortFieldName != null)
                                                                                 ? SortFieldName + " " +
                                                                                   SortFieldDirection
                                                                                 : null), dgDocument.CurrentPageIndex + 1,
                                                                            dgDocument.PageSize, IsFolderTree,
                                                                            IsFlatView, Security.UserId, bEdit);
                }
                else
                {
                    // Without navigation, 999 rows are fetched as one page and the grid page size
                    // is set to match.
                    oList = oDocumentLibraryController.SelectDocumentPaging(FolderOrCategoryID,
                                                                            ((SortFieldName != null)
                                                                                 ? SortFieldName + " " +
                                                                                   SortFieldDirection
                                                                                 : null), dgDocument.CurrentPageIndex + 1,
                                                                            999, IsFolderTree, IsFlatView,
                                                                            Security.UserId, bEdit);
                    dgDocument.PageSize = 999;
                }

                // An empty page despite a positive count also falls back to DisplayNoItems.
                if (oList.Count > 0)
                {
                    dgDocument.DataSource = oList;
                    // DocumentID becomes the DataKeys value that row links and commands read as
                    // the document id.
                    dgDocument.DataKeyField = "DocumentID";
                    dgDocument.DataBind();
                    // The pager and statistics are updated after DataBind, once VirtualItemCount
                    // and the page index are final.
                    if (DisplayNavigation)
                    {
                        SetupNavigationPager();
                        SetupNavigationStatistics();
                    }
                }
                else
                    DisplayNoItems();
            }
            else
                DisplayNoItems();
        }

        /// <summary>
        /// Runs when no documents are listed. Outside flat view it offers the child folders or
        /// categories one level down that the user may view and that are not direct-view-only; if
        /// none qualify, the empty label stays.
        /// </summary>
        private void DisplayNoItems()
        {
            dgDocument.Visible = false;
            tbNav1.Visible = false;
            tbNav2.Visible = false;
            lblDocumentGrid.Visible = true;
            if (IsFlatView == false)
            {
                if (IsFolderTree)
                {
                    ArrayList oFolderList = new DocumentLibraryController().SelectFolderChildren1Level(FolderOrCategoryID);
                    if (oFolderList.Count > 0)
                    {
                        ArrayList oFolderListUser = new ArrayList();
                        foreach (DocumentLibraryInfoFolder oDocumentLibraryInfoFolder in oFolderList)
                        {
                            Hashtable oUserFolderSecurity
                                = Security.GetUserFolderSecurity(oDocumentLibraryInfoFolder.FolderId);
                            // A null rights table excludes the child, as does a true
                            // FolderDirectViewOnly.
                            if (oUserFolderSecurity != null)
                                if ((bool) oUserFolderSecurity["view"] &&
                                    (oDocumentLibraryInfoFolder.FolderDirectViewOnly == false))
                                    oFolderListUser.Add(oDocumentLibraryInfoFolder);
                        }
                        if (oFolderListUser.Count > 0)
                        {
                            lblDocumentGrid.Visible = false;
                            repFolder.Visible = true;

                            repFolder.DataSource = oFolderListUser;
                            repFolder.DataBind();
                            return;
                        }
                    }
                }
                else
                {
                    ArrayList oCategoryList =
                        new DocumentLibraryController().SelectCategoryChildren1Level(FolderOrCategoryID);
                    if (oCategoryList.Count > 0)
                    {
                        ArrayList oCategoryListUser = new ArrayList();
                        foreach (DocumentLibraryInfoCategory oDocumentLibraryInfoCategory in oCategoryList)
                        {
                            Hashtable oUserCategorySecurity
                                = Security.GetUserCategorySecurity(oDocumentLibraryInfoCategory.CategoryId);
                            if (oUserCategorySecurity != null)
                                if ((bool) oUserCategorySecurity["view"] &&
                                    (oDocumentLibraryInfoCategory.CategoryDirectViewOnly == false))
                                    oCategoryListUser.Add(oDocumentLibraryInfoCategory);
                        }
                        if (oCategoryListUser.Count > 0)
                        {
                            lblDocumentGrid.Visible = false;
                            repCategory.Visible = true;

                            repCategory.DataSource = oCategoryListUser;
                            repCategory.DataBind();
                            return;
                        }
                    }
                }
            }
            else
            {
                // Flat view binds an empty list, so the grid shows with no rows while both
                // navigation tables stay hidden.
                dgDocument.Visible = true;
                dgDocument.DataSource = new ArrayList();
                dgDocument.DataKeyField = "DocumentID";
                dgDocument.DataBind();
            }
        }

        #endregion

        #region Folder & Category Hanlding

        /// <summary>
        /// Builds a tree node key: folder 12 gives FOL|12, and GetTreeNodeCategoryId gives CAT|12
        /// for category 12.
        /// </summary>
        public string GetTreeNodeFolderId(Object iFolderId)
        {
            return "FOL|" + iFolderId;
        }

        public string GetTreeNodeCategoryId(Object iCategoryId)
        {
            return "CAT|" + iCategoryId;
        }

        #endregion
    }
}
