/*
 * Lists portal users in a paged, sortable DataGrid inside a pop-up window and sends the chosen
 * row's first cell back to a field in the window that opened it. Query-string values (pid, lrf,
 * rccid, ulf) supply the portal, the resource file, the target control and a user-name prefix
 * filter. View state keeps the sort field and direction across postbacks. On first load
 * SetupUIFirstLoad localizes the letter filter, labels and pager images, then BindData fetches
 * users. Every later paging, page-size or sort handler changes the grid's state and calls BindData
 * again, which refreshes the pager buttons and the statistics whose record-count label the
 * page-size handler reads back.
 */
using System;
using System.Collections;
using System.Linq;
using System.Text;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security;
using DotNetNuke.Security.Roles;

using ICSharpCode.SharpZipLib.Zip;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// User control behind the picker; the grid, pager buttons, lists and labels below are wired to
    /// the markup controls with the same IDs.
    /// </summary>
    public class UserPicker : System.Web.UI.UserControl
    {
        #region Controls
        /// <summary>
        /// cboJumpToPage and cboJumpToPageTop get one entry per page, with 1-based text and a
        /// 0-based value, so the value can go straight into the grid's CurrentPageIndex.
        /// </summary>
        protected System.Web.UI.WebControls.DropDownList cboJumpToPage;
        protected System.Web.UI.WebControls.DropDownList cboJumpToPageTop;
        /// <summary>
        /// Offers the fixed page sizes 10, 25, 50 and 100, rebuilt on every bind.
        /// </summary>
        protected System.Web.UI.WebControls.DropDownList cboPageSize;
        protected System.Web.UI.WebControls.DataGrid dgDocument;
        protected System.Web.UI.WebControls.ImageButton imgFirst;
        protected System.Web.UI.WebControls.ImageButton imgFirstTop;
        protected System.Web.UI.WebControls.ImageButton imgLast;
        protected System.Web.UI.WebControls.ImageButton imgLastTop;
        protected System.Web.UI.WebControls.ImageButton imgNext;
        protected System.Web.UI.WebControls.ImageButton imgNextTop;
        protected System.Web.UI.WebControls.ImageButton imgPrevious;
        protected System.Web.UI.WebControls.ImageButton imgPreviousTop;
        protected System.Web.UI.WebControls.Label lblDocument;
        protected System.Web.UI.WebControls.Label lblMessage;
        protected System.Web.UI.WebControls.Label lblPageCount;
        protected System.Web.UI.WebControls.Label lblPageSize;
        /// <summary>
        /// Holds the total user count as text; cboPageSize_SelectedIndexChanged parses it back, so
        /// it must stay a plain integer.
        /// </summary>
        protected System.Web.UI.WebControls.Label lblRecordCount;
        protected System.Web.UI.WebControls.Label lblTotalRecords;
        /// <summary>
        /// Shows one item per entry of the comma-separated UserLetterFilter.Text resource.
        /// </summary>
        protected System.Web.UI.WebControls.Repeater repUserLetterFilter;
        /// <summary>
        /// tbNav1 and tbNav2 are hidden together with the grid when there is nothing to show.
        /// </summary>
        protected System.Web.UI.HtmlControls.HtmlTable tbNav1;
        protected System.Web.UI.HtmlControls.HtmlTable tbNav2;
        #endregion

        #region Private Member Variables
        private bool _bDisplayDocumentDescription = true;
        private bool _bDisplayDocumentSize = true;

        /// <summary>
        /// -1 and the empty string mean a value not yet read from the query string. The getters
        /// below also fall back to them on bad input, so an unparsable value is parsed again on
        /// each access.
        /// </summary>
        private int _iDocumentID = -1;
        private int _iPortalID = -1;

        private string _sLocalResourceFile = "";
        private string _sReturnControlClientId = "";
        #endregion

        #region Public Properties
        /// <summary>
        /// Client id of the element in the opener window that receives the selected value, read
        /// once from the URL-decoded rccid parameter.
        /// </summary>
        public string ReturnControlClientId
        {
            get
            {
                if (_sReturnControlClientId == "" && Page.Request.QueryString["rccid"] != null)
                {
                    try
                    {
                        _sReturnControlClientId = Server.UrlDecode(Page.Request.QueryString["rccid"]);
                    }
                    catch
                    {
                        _sReturnControlClientId = "";
                    }
                }
                return _sReturnControlClientId;
            }
        }
        /// <summary>
        /// Parsed from did; -1 when the parameter is missing or not an integer.
        /// </summary>
        public int DocumentID
        {
            get
            {
                if (_iDocumentID == -1 && Page.Request.QueryString["did"] != null)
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
                return _iDocumentID;
            }
        }
        /// <summary>
        /// Portal whose users are listed, from pid; -1 when the parameter is missing or not an
        /// integer.
        /// </summary>
        public int PortalID
        {
            get
            {
                if (_iPortalID == -1 && Page.Request.QueryString["pid"] != null)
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
                return _iPortalID;
            }
        }
        /// <summary>
        /// Resource file behind every localized string on this control, from the URL-decoded lrf
        /// parameter.
        /// </summary>
        public string LocalResourceFile
        {
            get
            {
                if (_sLocalResourceFile == "" && Page.Request.QueryString["lrf"] != null)
                {
                    try
                    {
                        _sLocalResourceFile = Server.UrlDecode(Page.Request.QueryString["lrf"]);
                    }
                    catch
                    {
                        _sLocalResourceFile = "";
                    }
                }
                return _sLocalResourceFile;
            }
        }
        #endregion

        #region Protected Properties
        /// <summary>
        /// True until the grid's headers have been localized; a missing view state entry counts as
        /// true.
        /// </summary>
        protected bool LocalizeDataGrid
        {
            get
            {
                return (ViewState["LDG"] == null || (bool)ViewState["LDG"]);
            }
            set
            {
                ViewState["LDG"] = value;
            }
        }
        /// <summary>
        /// When not null, Page_PreRender registers this text as a startup script.
        /// </summary>
        protected System.Text.StringBuilder JavaScript { get; set; }
        #endregion

        #region Private Properties
        /// <summary>
        /// FolderOrCategoryID, IsFolderTree and IsFlatView live in view state and default to -1 and
        /// false when unset.
        /// </summary>
        public int FolderOrCategoryID
        {
            get
            {
                if (ViewState["FCId"] != null)
                {
                    return ((int)ViewState["FCId"]);
                }
                return -1;
            }
            set
            {
                ViewState["FCId"] = value;
            }
        }
        public bool IsFolderTree
        {
            get
            {
                return (ViewState["IsFT"] != null && (bool)ViewState["IsFT"]);
            }
            set
            {
                ViewState["IsFT"] = value;
            }
        }
        public bool IsFlatView
        {
            get
            {
                return (ViewState["IsFV"] != null && (bool)ViewState["IsFV"]);
            }
            set
            {
                ViewState["IsFV"] = value;
            }
        }
        /// <summary>
        /// Sort expression of the column last sorted by. It is null until the first sort, and while
        /// it is null BindData lets the user store do the paging.
        /// </summary>
        private string SortFieldName
        {
            get
            {
                if (ViewState["SFN"] != null)
                {
                    return ViewState["SFN"].ToString();
                }
                return null;
            }
            set
            {
                ViewState["SFN"] = value;
            }
        }
        /// <summary>
        /// Holds ASC or DESC; ASC when unset.
        /// </summary>
        private string SortFieldDirection
        {
            get
            {
                if (ViewState["SFD"] != null)
                {
                    return ViewState["SFD"].ToString();
                }
                return "ASC";
            }
            set
            {
                ViewState["SFD"] = value;
            }
        }

        protected bool AllowDocumentAdd { get; set; }
        protected bool AllowDocumentEdit { get; set; }
        #endregion

        protected void Page_PreRender(object sender, EventArgs e)
        {
            if (JavaScript != null)
            {
                Page.ClientScript.RegisterStartupScript
                 (this.GetType(), "DocumentLibraryUserPicker", JavaScript.ToString());
            }
        }

        /// <summary>
        /// Builds the UI and binds only on the first request. On postbacks the grid is restored
        /// from view state and rebound only by the handlers that change paging or sorting. Any
        /// exception goes to DotNetNuke's module load exception handling.
        /// </summary>
        protected void Page_Load(System.Object sender, System.EventArgs e)
        {
            try
            {
                if (!Page.IsPostBack)
                {
                    SetupUIFirstLoad();
                    BindData();
                }
            }
            catch (Exception exc)
            {
                DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        #region Public Properties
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
        #endregion

        #region Protected Properties
        /// <summary>
        /// Page index kept in view state; dgDocument_ItemCommand stores the grid's index here when
        /// a row is selected.
        /// </summary>
        protected int CurrentPageIndex
        {
            get
            {
                if (ViewState["CPI"] != null)
                {
                    return ((int)ViewState["CPI"]);
                }
                return 0;
            }
            set
            {
                ViewState["CPI"] = value;
            }
        }
        /// <summary>
        /// User-name prefix from the ulf parameter, read on every access; empty means no filter.
        /// </summary>
        protected string UserLetterFilter
        {
            get
            {
                if (Request.QueryString["ulf"] != null)
                {
                    return Request.QueryString["ulf"];
                }
                return string.Empty;
            }
        }


        #endregion

        #region Private Methods
        /// <summary>
        /// First-load setup. It binds the letter filter from resources, localizes the grid and
        /// labels, and puts all eight pager buttons in their Off image state until BindData sets
        /// their real state.
        /// </summary>
        private void SetupUIFirstLoad()
        {
            string sFilter = DotNetNuke.Services.Localization.Localization.GetString("UserLetterFilter.Text", LocalResourceFile);

            // Each comma-separated entry becomes one repeater item; an empty resource string still
            // gives one empty item.
            string[] splitFilter = sFilter.Split(',');

            repUserLetterFilter.DataSource = splitFilter;
            repUserLetterFilter.DataBind();

            lblDocument.Visible = false;
            lblDocument.Text = DotNetNuke.Services.Localization.Localization.GetString("lblDocument.Text", LocalResourceFile);

            // Localizes the column headers, then clears the flag in view state.
            if (LocalizeDataGrid)
            {
                dgDocument.Columns[0].FooterText = ".";
                DotNetNuke.Services.Localization.Localization.LocalizeDataGrid(ref dgDocument, LocalResourceFile);
                LocalizeDataGrid = false;
            }

            lblPageSize.Text = DotNetNuke.Services.Localization.Localization.GetString("lblPageSize.Text", LocalResourceFile);
            lblTotalRecords.Text = DotNetNuke.Services.Localization.Localization.GetString("lblTotalRecords.Text", LocalResourceFile);

            string sImageUrl = "";
            string sToolTip = "";
            sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
            sToolTip = DotNetNuke.Services.Localization.Localization.GetString("imgFirst.Text", LocalResourceFile);
            imgFirst.ImageUrl = sImageUrl;
            imgFirst.ToolTip = sToolTip;
            // Both First buttons start with a processRequest('') click script;
            // SetupNavigationPager later removes it or replaces it with 'return false;'.
            imgFirst.Attributes.Add("onclick", "processRequest('');");
            imgFirstTop.ImageUrl = sImageUrl;
            imgFirstTop.ToolTip = sToolTip;
            imgFirstTop.Attributes.Add("onclick", "processRequest('');");

            sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
            sToolTip = DotNetNuke.Services.Localization.Localization.GetString("imgLast.Text", LocalResourceFile);
            imgLast.ImageUrl = sImageUrl;
            imgLast.ToolTip = sToolTip;
            imgLastTop.ImageUrl = sImageUrl;
            imgLastTop.ToolTip = sToolTip;

            sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
            sToolTip = DotNetNuke.Services.Localization.Localization.GetString("imgNext.Text", LocalResourceFile);
            imgNext.ImageUrl = sImageUrl;
            imgNext.ToolTip = sToolTip;
            imgNextTop.ImageUrl = sImageUrl;
            imgNextTop.ToolTip = sToolTip;

            sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
            sToolTip = DotNetNuke.Services.Localization.Localization.GetString("imgPrevious.Text", LocalResourceFile);
            imgPrevious.ImageUrl = sImageUrl;
            imgPrevious.ToolTip = sToolTip;
            imgPreviousTop.ImageUrl = sImageUrl;
            imgPreviousTop.ToolTip = sToolTip;
        }
        #endregion

        #region Data Display Events
        /// <summary>
        /// Runs for each grid row during DataBind. The header row gets the sort arrow, and each
        /// data row's cmdSelect button gets its image and tooltip from resources.
        /// </summary>
        protected void dgDocument_ItemDataBound(System.Object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
        {
            if (e.Item.ItemType == System.Web.UI.WebControls.ListItemType.Header)
            {
                System.Web.UI.WebControls.DataGrid dg = (System.Web.UI.WebControls.DataGrid)sender;
                SetupDatagridSort(e);
            }

            // make sure the datarow exists
            if (e.Item.ItemType == System.Web.UI.WebControls.ListItemType.Item | e.Item.ItemType == System.Web.UI.WebControls.ListItemType.AlternatingItem | e.Item.ItemType == System.Web.UI.WebControls.ListItemType.SelectedItem)
            {
                if (e.Item.FindControl("cmdSelect") != null)
                {
                    System.Web.UI.WebControls.ImageButton imgButton = (System.Web.UI.WebControls.ImageButton)e.Item.FindControl("cmdSelect");
                    imgButton.ImageUrl = DotNetNuke.Services.Localization.Localization.GetString("cmdSelect.ImageUrl", LocalResourceFile);
                    imgButton.ToolTip = DotNetNuke.Services.Localization.Localization.GetString("cmdSelect.AlternateText", LocalResourceFile);
                }
            }
        }
        #endregion

        #region Datagrid and Navigation Events
        /// <summary>
        /// When the command argument is Select, writes a script that puts the row's first cell text
        /// into the opener's element named by rccid and then closes the pop-up. Both values are
        /// JavaScript-string encoded before being placed inside the quoted script.
        /// </summary>
        protected void dgDocument_ItemCommand(object source, System.Web.UI.WebControls.DataGridCommandEventArgs e)
        {
            if (e.CommandArgument.ToString() == "Select")
            {
                Response.Write("<script language='JavaScript'>" +
                               "window.opener.document.getElementById('" + System.Web.HttpUtility.JavaScriptStringEncode(ReturnControlClientId) + "').value='" + System.Web.HttpUtility.JavaScriptStringEncode(e.Item.Cells[0].Text) + "';" +
                                "window.close();" +
                                "</script>");

                CurrentPageIndex = dgDocument.CurrentPageIndex;
            }
        }

        #region Datagrid and Top Navigation Shared Routines

        /// <summary>
        /// Ceiling of VirtualItemCount / PageSize. For example, 23 users at 10 per page give 2
        /// remainder 3, so 3 pages; 20 users give exactly 2; 0 users give 0.
        /// </summary>
        private int TotalPages(System.Web.UI.WebControls.DataGrid dg)
        {
            if (dg.VirtualItemCount % dg.PageSize == 0)
            {
                return (dg.VirtualItemCount / dg.PageSize);
            }
            else
            {
                return (dg.VirtualItemCount / dg.PageSize) + 1;
            }
        }

        /// <summary>
        /// Zero-based index of the last page. For example, 23 users at 10 per page give 2, 20 users
        /// give 1, and 0 to 10 users give 0, so the result is never negative.
        /// </summary>
        private int LastPageIndex(System.Web.UI.WebControls.DataGrid dg)
        {
            if (dg.VirtualItemCount % dg.PageSize == 0)
            {
                if (dg.VirtualItemCount <= dg.PageSize)
                {
                    return 0;
                }
                else
                {
                    return ((dg.VirtualItemCount / dg.PageSize)) - 1;
                }
            }
            else
            {
                return (dg.VirtualItemCount / dg.PageSize);
            }
        }

        /// <summary>
        /// Refreshes the record count, the page X of Y label, the page-size list and both jump
        /// lists from the grid's current state; BindData calls it after DataBind.
        /// </summary>
        private void SetupNavigationStatistics()
        {
            lblRecordCount.Text = dgDocument.VirtualItemCount.ToString();
            // {0} is the 1-based current page, or 0 when there are no pages, and {1} is the total;
            // page index 1 of 3 pages fills in 2 and 3.
            lblPageCount.Text = DotNetNuke.Services.Localization.Localization.GetString("lblPageCount.Text", LocalResourceFile).Replace("{0}", (TotalPages(dgDocument) == 0) ? "0" : (dgDocument.CurrentPageIndex + 1).ToString()).Replace("{1}", TotalPages(dgDocument).ToString());
            cboPageSize.Items.Clear();
            cboPageSize.Items.Add(new System.Web.UI.WebControls.ListItem("10", "10"));
            cboPageSize.Items.Add(new System.Web.UI.WebControls.ListItem("25", "25"));
            cboPageSize.Items.Add(new System.Web.UI.WebControls.ListItem("50", "50"));
            cboPageSize.Items.Add(new System.Web.UI.WebControls.ListItem("100", "100"));
            // Assigning a page size that is not in the list throws; the error is logged and
            // binding carries on.
            try
            {
                cboPageSize.SelectedValue = dgDocument.PageSize.ToString();
            }
            catch (Exception exc)
            {
                DotNetNuke.Instrumentation.DorvatorLog.Error(exc);
            }

            cboJumpToPageTop.Items.Clear();
            cboJumpToPage.Items.Clear();

            int i = 0;
            // One entry per page: 3 pages give the texts 1, 2, 3 with the values 0, 1, 2.
            for (i = 0; i <= TotalPages(dgDocument) - 1; i++)
            {
                cboJumpToPageTop.Items.Add(new System.Web.UI.WebControls.ListItem((i + 1).ToString(), i.ToString()));
                cboJumpToPage.Items.Add(new System.Web.UI.WebControls.ListItem((i + 1).ToString(), i.ToString()));
            }
            cboJumpToPageTop.SelectedIndex = dgDocument.CurrentPageIndex;
            cboJumpToPage.SelectedIndex = dgDocument.CurrentPageIndex;
        }

        /// <summary>
        /// Enables each pair of pager buttons only when there is more than one page and the move is
        /// possible. An active button gets its normal image and no onclick. An inactive one gets
        /// the Off image and onclick 'return false;' so the browser does not post back.
        /// </summary>
        private void SetupNavigationPager()
        {
            string sImageUrl = "";
            if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex > 0)
            {
                sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgFirst.ImageUrl", LocalResourceFile);
                imgFirst.Attributes.Remove("onclick");
                imgFirstTop.Attributes.Remove("onclick");
            }
            else
            {
                sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
                imgFirst.Attributes.Add("onclick", "return false;");
                imgFirstTop.Attributes.Add("onclick", "return false;");
            }
            imgFirst.ImageUrl = sImageUrl;
            imgFirstTop.ImageUrl = sImageUrl;

            // Last and Next use the same test: more users than fit on one page, and not already on
            // LastPageIndex.
            if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex < LastPageIndex(dgDocument))
            {
                sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgLast.ImageUrl", LocalResourceFile);
                imgLast.Attributes.Remove("onclick");
                imgLastTop.Attributes.Remove("onclick");
            }
            else
            {
                sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
                imgLast.Attributes.Add("onclick", "return false;");
                imgLastTop.Attributes.Add("onclick", "return false;");
            }
            imgLast.ImageUrl = sImageUrl;
            imgLastTop.ImageUrl = sImageUrl;

            if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex < LastPageIndex(dgDocument))
            {
                sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgNext.ImageUrl", LocalResourceFile);
                imgNext.Attributes.Remove("onclick");
                imgNextTop.Attributes.Remove("onclick");
            }
            else
            {
                sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
                imgNext.Attributes.Add("onclick", "return false;");
                imgNextTop.Attributes.Add("onclick", "return false;");
            }
            imgNext.ImageUrl = sImageUrl;
            imgNextTop.ImageUrl = sImageUrl;

            // Previous, like First, needs the current index to be above 0.
            if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex >= 1)
            {
                sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgPrevious.ImageUrl", LocalResourceFile);
                imgPrevious.Attributes.Remove("onclick");
                imgPreviousTop.Attributes.Remove("onclick");
            }
            else
            {
                sImageUrl = DotNetNuke.Services.Localization.Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
                imgPrevious.Attributes.Add("onclick", "return false;");
                imgPreviousTop.Attributes.Add("onclick", "return false;");
            }
            imgPrevious.ImageUrl = sImageUrl;
            imgPreviousTop.ImageUrl = sImageUrl;
        }

        #region Top Navigation Event Handlers
        /// <summary>
        /// Handles the pager image buttons by command argument F, P, N or L; any other argument
        /// only rebinds. P and N are not bounds-checked here, and SetupNavigationPager blocks those
        /// buttons on the first and last page.
        /// </summary>
        protected void imgNavigation_Command(object sender, System.Web.UI.WebControls.CommandEventArgs e)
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
                    dgDocument.CurrentPageIndex = LastPageIndex(dgDocument);
                    break;
            }
            BindData();
        }

        protected void cboJumpToPage_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The selected value is the 0-based page index written by SetupNavigationStatistics;
            // both jump lists share this handler through sender.
            dgDocument.CurrentPageIndex = int.Parse(((System.Web.UI.WebControls.DropDownList)sender).SelectedItem.Value);
            BindData();
        }

        protected void cboPageSize_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Total user count as last written by SetupNavigationStatistics.
            int iRecords = int.Parse(lblRecordCount.Text);

            dgDocument.PageSize = int.Parse(((System.Web.UI.WebControls.DropDownList)sender).SelectedItem.Value);
            // Recomputes the page count for the new size and moves the index back to the last page
            // if it now lies past it. For example, 23 users on index 2 at 10 per page, switched to
            // 25, give 1 page, so the index becomes 0. With no users the page count is 0 and the
            // index is left alone.
            int iRemainder = iRecords % dgDocument.PageSize;
            int iPageCount = (iRecords / dgDocument.PageSize);
            if (iRemainder > 0)
            {
                iPageCount++;
            }

            if (dgDocument.CurrentPageIndex >= iPageCount && iPageCount - 1 >= 0)
            {
                dgDocument.CurrentPageIndex = iPageCount - 1;
            }
            BindData();
        }
        #endregion

        #endregion

        /// <summary>
        /// Appends an up arrow for ASC, or a down arrow otherwise, to the header cell of the first
        /// column whose SortExpression equals SortFieldName; no other cell gets an arrow.
        /// </summary>
        private void SetupDatagridSort(System.Web.UI.WebControls.DataGridItemEventArgs e)
        {
            int iIndex = 0;
            string sImageUrl = "";

            if (SortFieldName != string.Empty)
            {
                if (SortFieldDirection == "ASC")
                {
                    sImageUrl = ResolveUrl("images/dgArrowU.png");
                }
                else
                {
                    sImageUrl = ResolveUrl("images/dgArrowD.png");
                }

                for (iIndex = 0; (iIndex <= (dgDocument.Columns.Count - 1)); iIndex++)
                {
                    if (dgDocument.Columns[iIndex].SortExpression == SortFieldName)
                    {
                        e.Item.Cells[iIndex].Controls.Add(new System.Web.UI.LiteralControl("&nbsp;<img src='" + sImageUrl + "'>"));
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Sorting the same column again flips the direction. A different column, including the
        /// first sort while SortFieldName is still null, starts at ASC. The grid then goes back to
        /// the first page.
        /// </summary>
        protected void dgDocument_SortCommand(object source, System.Web.UI.WebControls.DataGridSortCommandEventArgs e)
        {
            // Set the field we are sorting by and the sort direction
            if (SortFieldName != string.Empty)
            {
                // Datagrid sort toggle
                if (SortFieldName == e.SortExpression)
                {
                    if (SortFieldDirection == "ASC")
                    {
                        SortFieldDirection = "DESC";
                    }
                    else
                    {
                        SortFieldDirection = "ASC";
                    }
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

        #region User Data Display
        /// <summary>
        /// Fetches one page of users and shows it. When the total is 0 or the fetched page is
        /// empty, it shows lblDocument and hides the grid and both navigation tables.
        /// </summary>
        protected void BindData()
        {
            lblDocument.Visible = false;
            dgDocument.Visible = true;
            tbNav1.Visible = true;
            tbNav2.Visible = true;

            int totalUsers = 0;
            ArrayList users = null;
            // A sorted grid takes all users, sorts them, then cuts out the page
            string sSortField = SortFieldName;
            // Unsorted, the user store returns only the current page; sorted, page 0 with
            // int.MaxValue rows asks for every user.
            int iPageIndex = string.IsNullOrEmpty(sSortField) ? dgDocument.CurrentPageIndex : 0;
            int iPageSize = string.IsNullOrEmpty(sSortField) ? dgDocument.PageSize : int.MaxValue;
            if (UserLetterFilter == "")
            {
                users = UserController.GetUsers(PortalID, iPageIndex, iPageSize, ref totalUsers);
            }
            else
            {
                // The prefix gets a trailing '%' wildcard so that user names starting with the
                // filter match.
                users = UserController.GetUsersByUserName(PortalID, UserLetterFilter + '%', iPageIndex, iPageSize, ref totalUsers);
            }

            if (users != null && !string.IsNullOrEmpty(sSortField))
            {
                // Orders by the property named by the sort expression, read through
                // DataBinder.Eval, then keeps one page starting at row CurrentPageIndex *
                // PageSize. For example, index 2 at 10 per page skips 20 users and takes the next
                // 10.
                var sortedUsers = SortFieldDirection == "ASC"
                    ? users.Cast<object>().OrderBy(u => System.Web.UI.DataBinder.Eval(u, sSortField))
                    : users.Cast<object>().OrderByDescending(u => System.Web.UI.DataBinder.Eval(u, sSortField));
                users = new ArrayList(sortedUsers.Skip(dgDocument.CurrentPageIndex * dgDocument.PageSize).Take(dgDocument.PageSize).ToList());
            }

            // VirtualItemCount is the full total from the user store, not the number of rows
            // bound, so TotalPages and LastPageIndex count all users.
            dgDocument.VirtualItemCount = totalUsers;
            if (dgDocument.VirtualItemCount > 0)
            {
                if (users.Count > 0)
                {
                    dgDocument.DataSource = users;
                    // Row keys come from the UserID property of each bound user.
                    dgDocument.DataKeyField = "UserID";
                    dgDocument.DataBind();

                    // The pager and statistics run after DataBind, using the VirtualItemCount and
                    // page index set above.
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

        /// <summary>
        /// Builds the link for one letter-filter entry: the current raw URL with ulf and cpi set to
        /// the given values. Both arguments are cast straight to string, so they must be strings or
        /// null.
        /// </summary>
        protected string GetUserLetterFilterURL(Object oUserLetterFilter, object oCurrentPageIndex)
        {
            string sUserLetterFilter = (string)oUserLetterFilter;
            string sCurrentPageIndex = (string)oCurrentPageIndex;

            string linkRef = "ulf=" + sUserLetterFilter + "&cpi=" + sCurrentPageIndex;

            // At the site's root the picker is opened as "//DesktopModules/..." (GetFullUrl); a link that starts with "//" names another host.
            string r = "/" + Request.RawUrl.TrimStart('/');
            // Matches a ?ulf= or &ulf= segment up to its cpi value, which ends at the next '&'.
            string s = @"[\?|\&]ulf=.*?&cpi=.[^&]*";
            System.Text.RegularExpressions.Regex reQueryObjectID = new System.Text.RegularExpressions.Regex(s, System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Singleline);

            // If ulf is already present, its segment is replaced and keeps its leading ? or &.
            // Otherwise the pair is appended with ? or &, depending on whether the URL already has
            // a query. For example, /x.aspx?pid=0&ulf=A&cpi=0 with B and 0 becomes
            // /x.aspx?pid=0&ulf=B&cpi=0.
            if (r.IndexOf("?ulf=") > 0)
            {
                linkRef = '?' + linkRef;
                r = reQueryObjectID.Replace(r, linkRef);
            }
            else if (r.IndexOf("&ulf=") > 0)
            {
                linkRef = '&' + linkRef;
                r = reQueryObjectID.Replace(r, linkRef);
            }
            else if (r.IndexOf("?") < 0)
            {
                r = r + '?' + linkRef;
            }
            else
            {
                r = r + '&' + linkRef;
            }

            return r;
        }


        #endregion
    }
}
