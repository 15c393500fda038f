/*
 * Shows folder statistics for the current portal in a paged, sortable DataGrid, filtered by an
 * optional user name and an optional start and end date. Page_Load calls SetupUI on every request
 * and, on the first request only, localizes the labels and pager images and calls BindData. The
 * Statistics button, the pager images, the jump lists, the page size list and the column headers
 * each change the grid's state and then call BindData again. BindData validates the filters,
 * resolves the user name to an ID, and reads a record count and one page of rows from
 * DocumentLibraryController. It then clamps the page index and refreshes the pager. Sort state is
 * kept in ViewState, and the page index and size are kept by the grid itself.
 */
#region Using Directives

using System;
using System.Collections;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using DotNetNuke;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Entities.Users;
using DotNetNuke.Instrumentation;
using DotNetNuke.Security;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using Telerik.Web.UI;
using DotNetNuke.Common;


#endregion

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// Module control that implements IActionable, so its ModuleActions property supplies the
    /// entries for the module's action menu.
    /// </summary>
    public class DocumentLibraryStatsFol : PortalModuleBase, IActionable
    {
        #region Controls

        protected DropDownList cboJumpToPage;
        protected DropDownList cboJumpToPageTop;
        protected DropDownList cboPageSize;
        protected HyperLink cmdBack;
        protected ImageButton cmdEdit;
        protected HtmlAnchor cmdUser;
        protected LinkButton cmdViewStatistics;
        protected DataGrid dgDocument;
        protected HtmlGenericControl divDocumentLibrary;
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
        protected Label lblDetFolderHierarchy;
        protected Label lblDetFolderHierarchyValue;
        protected Label lblDetFolderViews;
        protected Label lblDetTabName;
        protected Label lblDetTabNameValue;
        protected Label lblDocument;
        protected Label lblFilterOptions;
        protected Label lblFolder;
        protected Label lblFolderViews;
        protected Label lblMessage;
        protected Label lblPageCount;
        protected Label lblPageSize;
        protected Label lblRecordCount;
        protected Label lblTotalRecords;
        protected Label lblUser;
        protected HyperLink lnkDownload;
        protected Repeater repDetDocumentDownloads;
        protected HtmlTable tbDetails;
        protected HtmlTable tbNav1;
        protected HtmlTable tbNav2;
        protected TextBox txtUser;
        protected CompareValidator valDateEndCompare;
        protected CompareValidator valDateEndDataType;
        protected CompareValidator valDateStartCompare;
        protected CompareValidator valDateStartDataType;
        protected CustomValidator valUser;
        protected DotNetNuke.Web.UI.WebControls.DorvatorDatePicker datepickerStartDate;
        protected DotNetNuke.Web.UI.WebControls.DorvatorDatePicker datepickerEndDate;

        #endregion

        #region Variables

        /// <summary>
        /// Backing fields for DisplayDocumentDescription and DisplayDocumentSize. Both start as
        /// true on each request, because they are not kept in ViewState.
        /// </summary>
        bool _bDisplayDocumentDescription = true;
        bool _bDisplayDocumentSize = true;

        #endregion

        #region Protected Properties

        /// <summary>
        /// Reads as true while the ViewState key is missing, so the first load localizes the grid.
        /// SetupUIFirstLoad then stores false.
        /// </summary>
        protected bool LocalizeDataGrid
        {
            get
            {
                return (ViewState["LDG"] == null) || (bool) ViewState["LDG"];
            }
            set
            {
                ViewState["LDG"] = value;
            }
        }

        protected StringBuilder JavaScript { get; set; }

        #endregion

        #region Public Properties

        /// <summary>
        /// Returns -1 while no value has been stored in ViewState.
        /// </summary>
        public int FolderOrCategoryID
        {
            get
            {
                if (ViewState["FCId"] == null)
                {
                    return -1;
                }
                else
                {
                    return (int) ViewState["FCId"];
                }
            }
            set
            {
                ViewState["FCId"] = value;
            }
        }

        /// <summary>
        /// Returns false until true is stored in ViewState.
        /// </summary>
        public bool IsFolderTree
        {
            get
            {
                return (ViewState["IsFT"] != null) && (bool)ViewState["IsFT"];
            }
            set
            {
                ViewState["IsFT"] = value;
            }
        }

        /// <summary>
        /// Returns false until true is stored in ViewState.
        /// </summary>
        public bool IsFlatView
        {
            get
            {
                return (ViewState["IsFV"] != null) && (bool)ViewState["IsFV"];
            }
            set
            {
                ViewState["IsFV"] = value;
            }
        }

        /// <summary>
        /// Returns null until a column header is clicked. BindData then passes a null sort
        /// expression to the controller.
        /// </summary>
        private string SortFieldName
        {
            get
            {
                if (ViewState["SFN"] == null)
                {
                    return null;
                }
                else
                {
                    return ViewState["SFN"].ToString();
                }
            }
            set
            {
                ViewState["SFN"] = value;
            }
        }

        /// <summary>
        /// Returns "ASC" until dgDocument_SortCommand stores a direction. Only "ASC" and "DESC" are
        /// ever written here.
        /// </summary>
        private string SortFieldDirection
        {
            get
            {
                if (ViewState["SFD"] == null)
                {
                    return "ASC";
                }
                else
                {
                    return ViewState["SFD"].ToString();
                }
            }
            set
            {
                ViewState["SFD"] = value;
            }
        }

        protected bool AllowDocumentAdd { get; set; }

        protected bool AllowDocumentEdit { get; set; }

        public bool DisplayDocumentDescription
        {
            get
            {
                return _bDisplayDocumentDescription;
            }
            set
            {
                _bDisplayDocumentDescription = value;
            }
        }

        public bool DisplayDocumentSize
        {
            get
            {
                return _bDisplayDocumentSize;
            }
            set
            {
                _bDisplayDocumentSize = value;
            }
        }

        /// <summary>
        /// Page index kept in ViewState, with 0 when unset. The paging code reads and writes
        /// dgDocument.CurrentPageIndex instead.
        /// </summary>
        protected int CurrentPageIndex
        {
            get
            {
                if (ViewState["CPI"] == null)
                {
                    return 0;
                }
                else
                {
                    return ((int)ViewState["CPI"]);
                }
            }
            set
            {
                ViewState["CPI"] = value;
            }
        }

        #endregion

        #region PreRender, Load, Override Properties and Methods

        /// <summary>
        /// Registers the script tag built by SetupUI as a startup script, keyed by this control's
        /// type and name. The null check skips this when JavaScript was never assigned, for example
        /// when Page_Load failed before SetupUI finished.
        /// </summary>
        protected void Page_PreRender(object sender, EventArgs e)
        {
            //Used to register and render the Java Script block
            if (JavaScript != null)
            {
                Page.ClientScript.RegisterStartupScript(GetType(), "DocumentLibraryStatsFol", JavaScript.ToString());
            }
        }

        /// <summary>
        /// SetupUI must run on every request, because it rebuilds the script and hides the details
        /// table. First-load setup and binding run only on the initial request. Postbacks rebind
        /// through their event handlers, which run after Load. Any exception is passed to the
        /// module load exception handler instead of breaking the page.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                SetupUI();
                if (!Page.IsPostBack)
                {
                    SetupUIFirstLoad();
                    BindData();
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        /// <summary>
        /// Rebinds using the filter values now in the user box and the date pickers. BindData runs
        /// page validation itself.
        /// </summary>
        protected void cmdViewStatistics_Click(object sender, EventArgs e)
        {
            BindData();
        }

        #endregion

        #region UI Setup

        /// <summary>
        /// One-time setup for the initial request: localized labels, inactive pager images, the
        /// user picker link and the Back link. Controls keep these values across postbacks through
        /// ViewState.
        /// </summary>
        private void SetupUIFirstLoad()
        {
            lblDocument.Visible = false;
            lblDocument.Text = Localization.GetString("lblDocument.Text", LocalResourceFile);

            //The Datagrid should only be localized the first page load
            if (LocalizeDataGrid)
            {
                dgDocument.Columns[0].FooterText = ".";
                Localization.LocalizeDataGrid(ref dgDocument, LocalResourceFile);
                // Cleared so that the localized column text is not localized again while this flag
                // travels in ViewState.
                LocalizeDataGrid = false;
            }

            //Page navigation option
            lblPageSize.Text = Localization.GetString("lblPageSize.Text", LocalResourceFile);
            lblTotalRecords.Text = Localization.GetString("lblTotalRecords.Text", LocalResourceFile);

            //Pager images
            string url = Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
            // Every pager image starts with its "Off" image. SetupNavigationPager swaps in the
            // active image after data is bound. Only the First buttons get a processRequest('')
            // onclick here, and SetupNavigationPager later replaces or removes that attribute.
            string AlternateText = Localization.GetString("imgFirst.Text", LocalResourceFile);
            imgFirst.ImageUrl = url;
            imgFirst.ToolTip = AlternateText;
            imgFirst.Attributes.Add("onclick", "processRequest('');");
            imgFirstTop.ImageUrl = url;
            imgFirstTop.ToolTip = AlternateText;
            imgFirstTop.Attributes.Add("onclick", "processRequest('');");

            url = Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
            AlternateText = Localization.GetString("imgLast.Text", LocalResourceFile);
            imgLast.ImageUrl = url;
            imgLast.ToolTip = AlternateText;
            imgLastTop.ImageUrl = url;
            imgLastTop.ToolTip = AlternateText;

            url = Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
            AlternateText = Localization.GetString("imgNext.Text", LocalResourceFile);
            imgNext.ImageUrl = url;
            imgNext.ToolTip = AlternateText;
            imgNextTop.ImageUrl = url;
            imgNextTop.ToolTip = AlternateText;

            url = Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
            AlternateText = Localization.GetString("imgPrevious.Text", LocalResourceFile);
            imgPrevious.ImageUrl = url;
            imgPrevious.ToolTip = AlternateText;
            imgPreviousTop.ImageUrl = url;
            imgPreviousTop.ToolTip = AlternateText;

            //UserPicker Images
            imgUser.Src = Localization.GetString("imgUser.ImageUrl", LocalResourceFile);
            imgUser.Alt = Localization.GetString("imgUser.AlternateText", LocalResourceFile);
            // The current thread culture name is passed to the picker page as the l parameter.
            string localmCs = Thread.CurrentThread.CurrentCulture.ToString();
            // Builds a javascript: link that calls popUp3 with an absolute picker URL. The URL
            // carries the tab, portal, resource file, culture, control path and, as rccid, the
            // client ID of txtUser.
            cmdUser.Attributes.Add("href",
                                   "javascript:popUp3('" +
                                   GetFullUrl(ResolveUrl("/DesktopModules/DrameTra/DocumentLibrary/Components/UserPicker/UserPickerPage.aspx?tabid=")) + TabId +
                                   "&pid=" + PortalId +
                                   "&lrf=" + LocalResourceFile +
                                   "&l=" + localmCs +
                                   "&mcs=" + ControlPath +
                                   "&rccid=" + txtUser.ClientID +
                                   "', 'Statistics');");

            // The Back link goes to the current tab. When the request carries return URL
            // parameters, the link is built from those parameters instead.
            Hashtable parameters = Security.GetReturnUrlParameters(Page.Request.Url);

            string url2 = Globals.NavigateURL(TabId);

            if (parameters != null)
            {
                url2 = Security.GetNavigateUrl(TabId, string.Empty, parameters);
            }
            cmdBack.NavigateUrl = url2;
        }

        public string GetFullUrl(string sRelativeUrl)
        {
            HttpRequest request = HttpContext.Current.Request;
            Uri url = request.Url;
            string port = url.IsDefaultPort ? string.Empty : string.Format(":{0}", request.Url.Port);
            return string.Format("{0}://{1}{2}{3}" + sRelativeUrl, url.Scheme, url.Host, port, request.ApplicationPath);
        }

        /// <summary>
        /// Runs on every request. It points the script tag at js/utils.js, resolved relative to
        /// this control, and hides the details table. That table therefore shows only on a postback
        /// that ran the Details command.
        /// </summary>
        private void SetupUI()
        {
            //Create Java Script for browser
            var script = new StringBuilder();
            script.Append("<script language=\"javascript\" src=\"" + ResolveUrl("js/utils.js") + "\" type=\"text/javascript\"></script>");
            JavaScript = script;

            tbDetails.Visible = false;
        }

        /// <summary>
        /// For header rows it adds the sort arrow. For data rows (normal, alternating or selected)
        /// that contain a cmdDetails button, it sets the button's localized image and tooltip.
        /// Other row types, and rows without that button, are left unchanged.
        /// </summary>
        protected void dgDocument_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            if (e.Item.ItemType == ListItemType.Header)
            {
                SetupDatagridSort(e);
            }

            if ((e.Item.ItemType != ListItemType.Item) && (e.Item.ItemType != ListItemType.AlternatingItem) && (e.Item.ItemType != ListItemType.SelectedItem))
            {
                return;
            }

            if (e.Item.FindControl("cmdDetails") == null)
            {
                return;
            }

            var cmdDetails = (ImageButton) e.Item.FindControl("cmdDetails");
            cmdDetails.ImageUrl = Localization.GetString("cmdDetails.ImageUrl", LocalResourceFile);
            cmdDetails.ToolTip = Localization.GetString("cmdDetails.AlternateText", LocalResourceFile);
        }

        /// <summary>
        /// Handles only commands whose argument is "Details". The table is shown before validation
        /// because SetupUI hid it earlier in this request.
        /// </summary>
        protected void dgDocument_ItemCommand(object source, DataGridCommandEventArgs e)
        {
            if (e.CommandArgument.ToString() != "Details")
            {
                return;
            }

            tbDetails.Visible = true;

            Page.Validate();
            if (!Page.IsValid)
            {
                return;
            }

            // Cell 0 of the clicked row holds the folder hierarchy text shown in the grid.
            lblDetFolderHierarchyValue.Text = e.Item.Cells[0].Text;

            UserInfo ui;
            // int.MinValue stands for "no user filter". It stays in place when the box is empty or
            // no user has that name.
            var mUserId = int.MinValue;
            if (txtUser.Text.Trim() != String.Empty)
            {
                ui = UserController.GetUserByName(PortalId, txtUser.Text.Trim());
                if (ui != null)
                {
                    mUserId = ui.UserID;
                }
            }

            var dlc = new DocumentLibraryController();
            // A date picker with no selection contributes DateTime.MinValue to the query.
            DateTime startDate = datepickerStartDate.SelectedDate != null ? (datepickerStartDate.SelectedDate.Value) : DateTime.MinValue;
            DateTime endDate = datepickerEndDate.SelectedDate != null ? (datepickerEndDate.SelectedDate.Value) : DateTime.MinValue;

            // The row's data key is its FolderID, because BindData sets DataKeyField to
            // "FolderID". The key is cast to int and passed with the same user and date filters
            // that BindData uses.
            ArrayList al = dlc.SelectFolderStatsFK((int) dgDocument.DataKeys[e.Item.ItemIndex], mUserId, startDate, endDate);

            // When the list is empty, the repeater is hidden instead of being bound.
            if (al.Count > 0)
            {
                repDetDocumentDownloads.Visible = true;
                repDetDocumentDownloads.DataSource = al;
                repDetDocumentDownloads.DataBind();
            }
            else
            {
                repDetDocumentDownloads.Visible = false;
            }
        }

        /// <summary>
        /// Number of pages, rounded up, for the grid's VirtualItemCount and PageSize. For example,
        /// 25 records at 10 per page give 3 pages, 20 records give 2, and 0 records give 0.
        /// PageSize must not be 0.
        /// </summary>
        private static int TotalPages(DataGrid dg)
        {
            if (dg.VirtualItemCount % dg.PageSize != 0)
            {
                return ((dg.VirtualItemCount / dg.PageSize) + 1);
            }
            else
            {
                return (dg.VirtualItemCount / dg.PageSize);
            }
        }

        /// <summary>
        /// Zero-based index of the last page. For example, 25 records at 10 per page give 2, 20
        /// records give 1, and 0 records give -1.
        /// </summary>
        private static int LastPage(DataGrid dg)
        {
            if (dg.VirtualItemCount % dg.PageSize != 0)
            {
                return (dg.VirtualItemCount / dg.PageSize);
            }
            else
            {
                return ((dg.VirtualItemCount / dg.PageSize) - 1);
            }
        }

        /// <summary>
        /// Fills the record count, the "page {0} of {1}" text, the page size list and both jump
        /// lists from the grid's current state. BindData calls it only after rows were bound. For
        /// example, index 1 of 3 pages gives "2" for {0} and "3" for {1}. With no pages, {0}
        /// becomes "0".
        /// </summary>
        private void SetupNavigationStatistics()
        {
            lblRecordCount.Text = dgDocument.VirtualItemCount.ToString();
            //Page Count
            lblPageCount.Text = Localization.GetString("lblPageCount.Text",
                LocalResourceFile).Replace("{0}", (TotalPages(dgDocument) == 0) ?
                "0" : (dgDocument.CurrentPageIndex + 1).ToString()).Replace
                    ("{1}", TotalPages(dgDocument).ToString());
            // The page size choices are rebuilt on each bind. If the grid's PageSize is not one of
            // them, setting SelectedValue throws ArgumentOutOfRangeException, which is passed to
            // DorvatorLog.Error and otherwise ignored.
            cboPageSize.Items.Clear();
            cboPageSize.Items.Add(new ListItem("10", "10"));
            cboPageSize.Items.Add(new ListItem("25", "25"));
            cboPageSize.Items.Add(new ListItem("50", "50"));
            cboPageSize.Items.Add(new ListItem("100", "100"));
            try
            {
                cboPageSize.SelectedValue = dgDocument.PageSize.ToString();
            }
            catch (Exception exc)
            {
                DorvatorLog.Error(exc);
            }

            //Page Jump
            cboJumpToPageTop.Items.Clear();
            cboJumpToPage.Items.Clear();

            // Each jump list item shows the 1-based page number and holds the zero-based index as
            // its value. Selecting by index relies on item i holding page i.
            for (var i = 0; i < TotalPages(dgDocument); i++)
            {
                cboJumpToPageTop.Items.Add(new ListItem((i + 1).ToString(), i.ToString()));
                cboJumpToPage.Items.Add(new ListItem((i + 1).ToString(), i.ToString()));
            }
            cboJumpToPageTop.SelectedIndex = dgDocument.CurrentPageIndex;
            cboJumpToPage.SelectedIndex = dgDocument.CurrentPageIndex;
        }

        /// <summary>
        /// Updates the top and bottom pager buttons in matching pairs. When every record fits on
        /// one page, all four are off. Otherwise First and Previous are on when the index is above
        /// 0, and Next and Last are on when the index is below LastPage. An off button gets onclick
        /// "return false;", which stops its postback in the browser, and an on button has the
        /// onclick removed. For example, 25 records at 10 per page with index 2 turns First and
        /// Previous on and Next and Last off.
        /// </summary>
        private void SetupNavigationPager()
        {
            //Pager Top & Bottom 
            string url;
            if (dgDocument.VirtualItemCount > dgDocument.PageSize)
            {
                if (dgDocument.CurrentPageIndex > 0)
                {
                    url = Localization.GetString("imgFirst.ImageUrl", LocalResourceFile);
                    imgFirst.Attributes.Remove("onclick");
                    imgFirstTop.Attributes.Remove("onclick");
                }
                else
                {
                    url = Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
                    imgFirst.Attributes.Add("onclick", "return false;");
                    imgFirstTop.Attributes.Add("onclick", "return false;");
                }
            }
            else
            {
                url = Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
                imgFirst.Attributes.Add("onclick", "return false;");
                imgFirstTop.Attributes.Add("onclick", "return false;");
            }
            imgFirst.ImageUrl = url;
            imgFirstTop.ImageUrl = url;

            if (dgDocument.VirtualItemCount > dgDocument.PageSize)
            {
                if (dgDocument.CurrentPageIndex < LastPage(dgDocument))
                {
                    url = Localization.GetString("imgLast.ImageUrl", LocalResourceFile);
                    imgLast.Attributes.Remove("onclick");
                    imgLastTop.Attributes.Remove("onclick");
                }
                else
                {
                    url = Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
                    imgLast.Attributes.Add("onclick", "return false;");
                    imgLastTop.Attributes.Add("onclick", "return false;");
                }
            }
            else
            {
                url = Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
                imgLast.Attributes.Add("onclick", "return false;");
                imgLastTop.Attributes.Add("onclick", "return false;");
            }
            imgLast.ImageUrl = url;
            imgLastTop.ImageUrl = url;

            if (dgDocument.VirtualItemCount > dgDocument.PageSize)
            {
                if (dgDocument.CurrentPageIndex < LastPage(dgDocument))
                {
                    url = Localization.GetString("imgNext.ImageUrl", LocalResourceFile);
                    imgNext.Attributes.Remove("onclick");
                    imgNextTop.Attributes.Remove("onclick");
                }
                else
                {
                    url = Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
                    imgNext.Attributes.Add("onclick", "return false;");
                    imgNextTop.Attributes.Add("onclick", "return false;");
                }
            }
            else
            {
                url = Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
                imgNext.Attributes.Add("onclick", "return false;");
                imgNextTop.Attributes.Add("onclick", "return false;");
            }
            imgNext.ImageUrl = url;
            imgNextTop.ImageUrl = url;

            if (dgDocument.VirtualItemCount > dgDocument.PageSize)
            {
                if (dgDocument.CurrentPageIndex >= 1)
                {
                    url = Localization.GetString("imgPrevious.ImageUrl", LocalResourceFile);
                    imgPrevious.Attributes.Remove("onclick");
                    imgPreviousTop.Attributes.Remove("onclick");
                }
                else
                {
                    url = Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
                    imgPrevious.Attributes.Add("onclick", "return false;");
                    imgPreviousTop.Attributes.Add("onclick", "return false;");
                }
            }
            else
            {
                url = Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
                imgPrevious.Attributes.Add("onclick", "return false;");
                imgPreviousTop.Attributes.Add("onclick", "return false;");
            }
            imgPrevious.ImageUrl = url;
            imgPreviousTop.ImageUrl = url;
        }

        /// <summary>
        /// The command argument selects First, Previous, Next or Last. Any other argument leaves
        /// the index unchanged and only rebinds. Index bounds are not checked here; the pager
        /// relies on off buttons being blocked in the browser.
        /// </summary>
        protected void imgNavigation_Command(object sender, CommandEventArgs e)
        {
            switch (e.CommandArgument.ToString())
            {
                case "F":
                    dgDocument.CurrentPageIndex = 0;
                    break;
                case "P":
                    dgDocument.CurrentPageIndex -= 1;
                    break;
                case "N":
                    dgDocument.CurrentPageIndex += 1;
                    break;
                case "L":
                    dgDocument.CurrentPageIndex = (LastPage(dgDocument));
                    break;
            }
            BindData();
        }

        /// <summary>
        /// Both jump lists share this handler. The selected value is already the zero-based page
        /// index.
        /// </summary>
        protected void cboJumpToPage_SelectedIndexChanged(object sender, EventArgs e)
        {
            dgDocument.CurrentPageIndex = int.Parse(((DropDownList) sender).SelectedItem.Value);
            BindData();
        }

        /// <summary>
        /// The record count comes from lblRecordCount, as written by the last
        /// SetupNavigationStatistics. The index is pulled back to the last page under the new size.
        /// For example, 25 records with a new size of 50 give 1 page, so index 2 becomes 0. With 0
        /// records, iPages is 0 and the index is left as is.
        /// </summary>
        protected void cboPageSize_SelectedIndexChanged(object sender, EventArgs e)
        {
            int iRecords, iPages;

            iRecords = int.Parse(lblRecordCount.Text);
            dgDocument.PageSize = int.Parse(((DropDownList) sender).SelectedItem.Value);
            var remainder = iRecords%dgDocument.PageSize;
            iPages = iRecords/dgDocument.PageSize;
            if (remainder > 0)
            {
                iPages++;
            }
            if ((dgDocument.CurrentPageIndex >= iPages) && ((iPages - 1) >= 0))
            {
                dgDocument.CurrentPageIndex = iPages - 1;
            }
            BindData();
        }

        /// <summary>
        /// Adds an up arrow for ascending or a down arrow for descending to the header cell of the
        /// first column whose SortExpression equals SortFieldName. When no column matches, no arrow
        /// is added.
        /// </summary>
        private void SetupDatagridSort(DataGridItemEventArgs e)
        {
            if (SortFieldName == string.Empty)
            {
                return;
            }

            string imageUrl = ResolveUrl(SortFieldDirection == "ASC" ? "images/dgArrowU.png" : "images/dgArrowD.png");

            for (int i = 0; i <= (dgDocument.Columns.Count - 1); i++)
            {
                if (dgDocument.Columns[i].SortExpression == SortFieldName)
                {
                    e.Item.Cells[i].Controls.Add(new LiteralControl("&nbsp;<img src='" + imageUrl + "'>"));
                    break;
                }
            }
        }

        /// <summary>
        /// Clicking the sorted column again flips the direction. Clicking a different column starts
        /// at ASC. On the first sort SortFieldName is null, so the direction is set to ASC. The
        /// grid always returns to the first page, because the earlier index may not fit the new
        /// order.
        /// </summary>
        protected void dgDocument_SortCommand(object source, DataGridSortCommandEventArgs e)
        {
            if (SortFieldName != String.Empty)
            {
                if (SortFieldName == e.SortExpression)
                {
                    SortFieldDirection = SortFieldDirection == "ASC" ? "DESC" : "ASC";
                }
                else
                {
                    SortFieldDirection = "ASC";
                }
            }

            SortFieldName = e.SortExpression;
            dgDocument.CurrentPageIndex = 0;
            BindData();
        }

        #endregion

        #region Validation

        /// <summary>
        /// An empty user box is valid and means no user filter. A non-empty name is valid only if a
        /// user with that name exists in this portal. Both BindData and the Details command depend
        /// on this check through Page.Validate.
        /// </summary>
        public void ValidateDataUser(object source, ServerValidateEventArgs args)
        {
            if (txtUser.Text.Trim() == String.Empty)
            {
                return;
            }

            UserInfo ui = UserController.GetUserByName(PortalId, txtUser.Text.Trim());
            args.IsValid = (ui != null);
        }

        #endregion

        #region Data Methods

        protected void BindData()
        {
            //Use lblDocument as a flag indicating that there are no records to be displayed
            //Since it is only made visible when there are no records to display
            //We need to Make the DataGrid visible when it may have been hidden on a previous page view

            lblDocument.Visible = false;
            dgDocument.Visible = true;
            tbNav1.Visible = true;
            tbNav2.Visible = true;

            // When the filters are invalid, the method returns after the visibility reset without
            // querying, so no new rows are bound.
            Page.Validate();
            if (!Page.IsValid)
            {
                return;
            }

            UserInfo ui;
            var mUserId = int.MinValue;
            if (txtUser.Text.Trim() != String.Empty)
            {
                ui = UserController.GetUserByName(PortalId, txtUser.Text.Trim());
                if (ui != null)
                {
                    mUserId = ui.UserID;
                }
            }

            var dlc = new DocumentLibraryController();
            DateTime startDate = datepickerStartDate.SelectedDate != null ? (datepickerStartDate.SelectedDate.Value) : DateTime.MinValue;
            DateTime endDate = datepickerEndDate.SelectedDate != null ? (datepickerEndDate.SelectedDate.Value) : DateTime.MinValue;
            // The count uses only user, portal and dates, the same filters as the paging call
            // below. A result of 0 goes straight to the "no records" state.
            dgDocument.VirtualItemCount = dlc.SelectFolderStatsCount(mUserId, PortalId, startDate, endDate);

            // If records were removed or the filters changed, the stored page index can point past
            // the end. It is moved back to the last page. For example, with 25 records at 10 per
            // page and index 3, 25/10 = 2 < 3, so the index becomes 2.
            if (dgDocument.VirtualItemCount > 0)
            {
                if (dgDocument.CurrentPageIndex > 0)
                {
                    // When the count is an exact multiple of the page size, equal also counts as
                    // past the end. For example, 20 records at 10 per page with index 2 gives
                    // 20/10 = 2 <= 2, so the index becomes 1.
                    if ((dgDocument.VirtualItemCount%dgDocument.PageSize > 0))
                    {
                        if (dgDocument.VirtualItemCount/dgDocument.PageSize < dgDocument.CurrentPageIndex)
                        {
                            dgDocument.CurrentPageIndex = LastPage(dgDocument);
                        }
                    }
                    else if (dgDocument.VirtualItemCount/dgDocument.PageSize <= dgDocument.CurrentPageIndex)
                    {
                        dgDocument.CurrentPageIndex = LastPage(dgDocument);
                    }
                }
                // The sort is passed as the field name, a space and the direction, such as "X
                // DESC", or null when nothing was sorted. The page number is 1-based, so index 0
                // asks for page 1.
                ArrayList al = dlc.SelectFolderStatsPaging(mUserId, PortalId, startDate, endDate, SortFieldName != null ? SortFieldName + " " + SortFieldDirection : null, dgDocument.CurrentPageIndex + 1, dgDocument.PageSize);

                // Even with a non-zero count, an empty page falls back to the same "no records"
                // display.
                if (al.Count > 0)
                {
                    dgDocument.DataSource = al;
                    // FolderID becomes each row's data key, which dgDocument_ItemCommand reads for
                    // the details query.
                    dgDocument.DataKeyField = "FolderID";
                    dgDocument.DataBind();

                    // The pager and statistics are set only after DataBind, because both read the
                    // grid's final page index and size.
                    SetupNavigationPager();
                    SetupNavigationStatistics();
                }
                else
                {
                    lblDocument.Visible = true;
                    dgDocument.Visible = false;
                    tbNav1.Visible = false;
                    tbNav2.Visible = false;
                }
            }
            else
            {
                lblDocument.Visible = true;
                dgDocument.Visible = false;
                tbNav1.Visible = false;
                tbNav2.Visible = false;
            }
        }

        #endregion

        #region IActionable Members

        /// <summary>
        /// Adds three Edit-level menu actions: the document statistics view ("statsdoc"), the
        /// category statistics view ("statscat"), both carrying this module's ID, and a Back action
        /// to the tab. When the request has return URL parameters, they are kept in the first two
        /// links with "mid" added.
        /// </summary>
        public ModuleActionCollection ModuleActions
        {
            get
            {
                string actionDoc;
                string actionCat;
                Hashtable parameters = Security.GetReturnUrlParameters(Page.Request.Url);

                if (parameters != null)
                {
                    parameters.Add("mid", ModuleId);
                    actionDoc = Security.GetNavigateUrl(PortalSettings.ActiveTab.TabID, "statsdoc", parameters);
                    actionCat = Security.GetNavigateUrl(PortalSettings.ActiveTab.TabID, "statscat", parameters);
                }
                else
                {
                    actionDoc = Globals.NavigateURL(PortalSettings.ActiveTab.TabID, "statsdoc", "mid=" + ModuleId);
                    actionCat = Globals.NavigateURL(PortalSettings.ActiveTab.TabID, "statscat", "mid=" + ModuleId);
                }

                var actions = new ModuleActionCollection();

                actions.Add(GetNextActionID(), Localization.GetString("actionStatsDoc.Text", LocalResourceFile), "AddContent.Action", "", "", actionDoc, false, SecurityAccessLevel.Edit, true, false);
                actions.Add(GetNextActionID(), Localization.GetString("actionStatsCat.Text", LocalResourceFile), "AddContent.Action", "", "", actionCat, false, SecurityAccessLevel.Edit, true, false);
                actions.Add(GetNextActionID(), Localization.GetString("actionBack.Text", LocalResourceFile), "AddContent.Action", "", "", Globals.NavigateURL(TabId), false, SecurityAccessLevel.Edit, true, false);

                return actions;
            }
        }

        #endregion
    }
}
