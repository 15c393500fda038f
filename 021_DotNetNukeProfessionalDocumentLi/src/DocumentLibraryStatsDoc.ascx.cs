/*
 * Shows download statistics for library documents, filtered by folder, user name and date range,
 * in a custom-paged, sortable grid with a per-document download detail panel. Page_Load runs
 * SetupUI on every request and fills the controls and binds the grid only on the first request.
 * Later post backs change the page index, page size or sort and then call BindData again. BindData
 * validates the filters, asks DocumentLibraryController for a row count and one page of rows, then
 * rebuilds the pager and counters. Sort field, sort direction and the one-time grid localization
 * flag are kept in view state between post backs.
 */
using System;
using System.Collections;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.Caching;
using System.Threading;

using DotNetNuke;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Services.FileSystem;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security;


namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// Summary description for DocumentLibraryStat.
    /// </summary>
    public class DocumentLibraryStatsDoc : PortalModuleBase, IActionable
    {
        protected DropDownList cboFolder;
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
        protected Label lblDetDocumentNameValue;
        protected Label lblDetFolderHierarchy;
        protected Label lblDetFolderHierarchyValue;
        protected Label lblDetTabName;
        protected Label lblDetTabNameValue;
        protected Label lblDocument;
        protected Label lblDownloadDetails;
        protected Label lblFilterOptions;
        protected Label lblFolder;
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

        /// <summary>
        /// Missing view state counts as true, so the grid's headers are localized on the first load
        /// and the flag is then set to false.
        /// </summary>
        protected bool LocalizeDataGrid
        {
            get { return ((ViewState["LDG"] == null) || (bool)ViewState["LDG"]); }
            set { ViewState["LDG"] = value; }
        }

        /// <summary>
        /// Rebuilt by SetupUI on every request and emitted by Page_PreRender as a startup script.
        /// </summary>
        protected StringBuilder JavaScript { get; set; }
        
        public int FolderOrCategoryID
        {
            // Reads -1 when nothing has been stored.
            get { if (ViewState["FCId"] == null) return -1; else return (int)ViewState["FCId"]; }
            set { ViewState["FCId"] = value; }
        }
        
        public bool IsFolderTree
        {
            get { return ViewState["IsFT"] != null && (bool)ViewState["IsFT"]; }
            set { ViewState["IsFT"] = value; }
        }

        public bool IsFlatView
        {
            get { return ViewState["IsFV"] != null && (bool)ViewState["IsFV"] ; }
            set { ViewState["IsFV"] = value; }
        }

        private string SortFieldName
        {
            // Null until a column header is clicked. BindData then sends no sort clause.
            get { if (ViewState["SFN"] == null) return null; else return ViewState["SFN"].ToString(); }
            set { ViewState["SFN"] = value; }
        }
        
        private string SortFieldDirection
        {
            // Defaults to "ASC" so the first sort on a column is ascending.
            get { if (ViewState["SFD"] == null) return "ASC"; else return ViewState["SFD"].ToString(); }
            set { ViewState["SFD"] = value; }
        }

        protected bool AllowDocumentAdd { get; set; }
        protected bool AllowDocumentEdit { get; set; }

        private bool _bDisplayDocumentDescription = true;
        public bool DisplayDocumentDescription { get { return _bDisplayDocumentDescription; } set { _bDisplayDocumentDescription = value; } }
        private bool _bDisplayDocumentSize = true;
        public bool DisplayDocumentSize { get { return _bDisplayDocumentSize; } set { _bDisplayDocumentSize = value; } }

        protected int CurrentPageIndex
        {
            // Backed by view state and reads 0 when unset. The paging handlers work on
            // dgDocument.CurrentPageIndex instead.
            get { if (ViewState["CPI"] == null) return 0; else return (int)ViewState["CPI"]; }
            set { ViewState["CPI"] = value; }
        }

        #region "Events"
        protected void Page_PreRender(object sender, EventArgs e)
        {
            if (JavaScript != null)
            {
                // The key "DocumentLibraryStats" lets the page register the script block once per
                // request.
                Page.ClientScript.RegisterStartupScript(GetType(), "DocumentLibraryStats", JavaScript.ToString());
            }
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                // Runs on every request so tbDetails starts hidden and is shown again only by the
                // Details command handling that request.
                SetupUI();
                if (!Page.IsPostBack)
                {
                    // On post backs the grid, lists and labels are restored from view state, and
                    // the event handlers call BindData themselves.
                    SetupUIFirstLoad();
                    BindData();
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        protected void cmdViewStatistics_Click(Object sender, EventArgs e)
        {
            BindData();
        }
        #endregion

        #region "Private Sub/Function"
        private void SetupUIFirstLoad()
        {
            lblDocument.Visible = false;
            lblDocument.Text = Localization.GetString("lblDocument.Text", LocalResourceFile);

            // Localizing the columns twice would look up resource keys that were already replaced
            // by localized text, so this runs once.
            if (LocalizeDataGrid)
            {
                dgDocument.Columns[0].FooterText = ".";
                DataGrid dg = dgDocument;
                Localization.LocalizeDataGrid(ref dg, LocalResourceFile);
                LocalizeDataGrid = false;
            }

            lblPageSize.Text = Localization.GetString("lblPageSize.Text", LocalResourceFile);
            lblTotalRecords.Text = Localization.GetString("lblTotalRecords.Text", LocalResourceFile);

            String imgFileOff = Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
            String imgText = Localization.GetString("imgFirst.Text", LocalResourceFile);

            imgFirst.ImageUrl = imgFileOff;
            imgFirst.ToolTip = imgText;
            // The First buttons start with a processRequest('') handler. SetupNavigationPager
            // later removes it or replaces it with "return false;".
            imgFirst.Attributes.Add("onclick", "processRequest('');");

            imgFirstTop.ImageUrl = imgFileOff;
            imgFirstTop.ToolTip = imgText;
            imgFirstTop.Attributes.Add("onclick", "processRequest('');");

            imgFileOff = Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
            imgText = Localization.GetString("imgLast.Text", LocalResourceFile);

            imgLast.ImageUrl = imgFileOff;
            imgLast.ToolTip = imgText;

            imgLastTop.ImageUrl = imgFileOff;
            imgLastTop.ToolTip = imgText;

            imgFileOff = Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
            imgText = Localization.GetString("imgNext.Text", LocalResourceFile);

            imgNext.ImageUrl = imgFileOff;
            imgNext.ToolTip = imgText;

            imgNextTop.ImageUrl = imgFileOff;
            imgNextTop.ToolTip = imgText;

            imgFileOff = Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
            imgText = Localization.GetString("imgPrevious.Text", LocalResourceFile);

            imgPrevious.ImageUrl = imgFileOff;
            imgPrevious.ToolTip = imgText;

            imgPreviousTop.ImageUrl = imgFileOff;
            imgPreviousTop.ToolTip = imgText;

            // add folders
            DocumentLibraryController c = new DocumentLibraryController();
            // The folder objects' names are prefixed in place to show depth. Level 1 gets no
            // prefix, and level 3 gets "... ... ".
            ArrayList arrFolders = c.SelectFolderAll(true, PortalId);
            ArrayList arrFoldersNew = new ArrayList();
            string sFolderPrefix;
            foreach (object o in arrFolders)
            {
                sFolderPrefix = "";
                DocumentLibraryInfoFolder folder = (DocumentLibraryInfoFolder)o;
                for (int i = 1; i < folder.FolderLevel; i++)
                {
                    sFolderPrefix += "... ";
                }
                folder.FolderName = sFolderPrefix + folder.FolderName;
                arrFoldersNew.Add(folder);
            }
            cboFolder.DataSource = arrFoldersNew;
            cboFolder.DataBind();
            // The leading "all" option carries int.MinValue, which BindData passes to the
            // controller like any other folder ID.
            cboFolder.Items.Insert(0, new ListItem(Localization.GetString("cboFolder.Text", LocalResourceFile), int.MinValue.ToString()));

            // Setup user picker image
            imgUser.Src = Localization.GetString("imgUser.ImageUrl", LocalResourceFile);
            imgUser.Alt = Localization.GetString("imgUser.AlternateText", LocalResourceFile);

            String sName = Thread.CurrentThread.CurrentCulture.ToString();
            // Builds a javascript href that opens the user picker page in a popup. The query
            // string carries the tab, portal, resource file, current culture name, control path
            // and the client ID of txtUser.
            cmdUser.Attributes.Add("href", "javascript:popUp3('" + GetFullUrl(ResolveUrl("/DesktopModules/DrameTra/DocumentLibrary/Components/UserPicker/UserPickerPage.aspx?tabid=")) + TabId + "&pid=" + PortalId + "&lrf=" + LocalResourceFile + "&l=" + sName + "&mcs=" + ControlPath + "&rccid=" + txtUser.ClientID + "', 'Statistics');");

            Hashtable parameters = Security.GetReturnUrlParameters(Page.Request.Url);
            // Falls back to the plain tab URL unless the request carries return-URL parameters.
            string backUrl = Globals.NavigateURL(TabId);
            if (parameters != null)
                backUrl = Security.GetNavigateUrl(TabId, "", parameters);
            
            cmdBack.NavigateUrl = backUrl;
        }

        /// <summary>
        /// Joins the scheme, "://", the host, a ":port" part, the application path and then the
        /// relative URL. The port part is added only when the request uses a non-default port.
        /// </summary>
        public string GetFullUrl(string sRelativeUrl)
        {
            HttpRequest req = HttpContext.Current.Request;
            Uri reqUrl = req.Url;

            string sPort = reqUrl.IsDefaultPort ? string.Empty : string.Format(":{0}", req.Url.Port);
            return string.Format("{0}://{1}{2}{3}" + sRelativeUrl, reqUrl.Scheme, reqUrl.Host, sPort, req.ApplicationPath);

        }

        private void SetupUI()
        {
            // jscript library
            StringBuilder JavaScript = new StringBuilder();
            JavaScript.Append("<script language=\"javascript\" src=\"" + ResolveUrl("js/utils.js") + "\" type=\"text/javascript\"></script>");
            this.JavaScript = JavaScript;

            tbDetails.Visible = false;
        }

        protected void dgDocument_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            // Headers get the sort arrow. The rest of the method only touches data rows that
            // contain a cmdDetails button.
            if (e.Item.ItemType == ListItemType.Header)
            {
                SetupDatagridSort(e);
            }

            if (e.Item.ItemType != ListItemType.Item && e.Item.ItemType != ListItemType.AlternatingItem && e.Item.ItemType != ListItemType.SelectedItem) return;
            if (e.Item.FindControl("cmdDetails") == null) return;

            ImageButton cmdDetails = (ImageButton)e.Item.FindControl("cmdDetails");
            cmdDetails.ImageUrl = Localization.GetString("cmdDetails.ImageUrl", LocalResourceFile);
            cmdDetails.ToolTip = Localization.GetString("cmdDetails.AlternateText", LocalResourceFile);
        }
        protected void dgDocument_ItemCommand(object source, DataGridCommandEventArgs e)
        {
            // Only the Details button's argument is handled. Sorting and paging arrive through
            // their own events.
            if (e.CommandArgument.ToString() != "Details") return;

            // The panel is shown before validation runs, so an invalid filter still displays the
            // panel with its previous values.
            tbDetails.Visible = true;
            Page.Validate();
            if (!Page.IsValid) return;

            // The folder and document names are taken from the first two rendered cells of the
            // clicked row, so the column order in the markup matters.
            lblDetFolderHierarchyValue.Text = e.Item.Cells[0].Text;
            lblDetDocumentNameValue.Text = e.Item.Cells[1].Text;

            UserInfo objPortalUser = null;
            // int.MinValue means no user filter. It stays that way when the box is blank or the
            // name does not resolve.
            int iUserId = int.MinValue;
            if (txtUser.Text.Trim() != String.Empty)
            {
                objPortalUser = UserController.GetUserByName(PortalId, txtUser.Text.Trim());
                if (objPortalUser != null) iUserId = objPortalUser.UserID;
            }
            DocumentLibraryController c = new DocumentLibraryController();
            DateTime startDate = datepickerStartDate.SelectedDate != null ? datepickerStartDate.SelectedDate.Value : DateTime.MinValue;
            DateTime endDate = datepickerEndDate.SelectedDate != null ? datepickerEndDate.SelectedDate.Value : DateTime.MinValue;
            // DataKeys holds each row's DocumentID because BindData sets DataKeyField before
            // binding.
            ArrayList ar = c.SelectDocumentStatsFK((int)dgDocument.DataKeys[e.Item.ItemIndex], iUserId, startDate, endDate);
            if (ar.Count > 0)
            {
                repDetDocumentDownloads.Visible = true;
                repDetDocumentDownloads.DataSource = ar;
                repDetDocumentDownloads.DataBind();
            }
            else
            {
                repDetDocumentDownloads.Visible = false;
            }
        }

        /// <summary>
        /// Page count, rounded up. For example, 23 rows at 10 per page give 3 pages, 20 rows give
        /// 2, and 0 rows give 0.
        /// </summary>
        private static int TotalPages(DataGrid dg)
        {
            if (dg.VirtualItemCount % dg.PageSize != 0) return dg.VirtualItemCount/dg.PageSize + 1;
            else return dg.VirtualItemCount/dg.PageSize;
        }

        /// <summary>
        /// Zero-based index of the last page. For example, 23 rows at 10 per page give 2, 20 rows
        /// give 1, and 0 rows give -1.
        /// </summary>
        private static int LastPage(DataGrid dg)
        {
            if (dg.VirtualItemCount % dg.PageSize != 0) return dg.VirtualItemCount/dg.PageSize;
            else return dg.VirtualItemCount/dg.PageSize - 1;
        }

        private void SetupNavigationStatistics()
        {
            // set up information
            lblRecordCount.Text = dgDocument.VirtualItemCount.ToString();
            // {0} is the one-based current page, or "0" when there are no pages, and {1} is the
            // page total. For example, index 1 with 23 rows at 10 per page gives 2 and 3.
            lblPageCount.Text = Localization.GetString("lblPageCount.Text", LocalResourceFile).Replace("{0}",(TotalPages(dgDocument)==0) ? "0" : (dgDocument.CurrentPageIndex + 1).ToString()).Replace("{1}", TotalPages(dgDocument).ToString());

            // page size
            cboPageSize.Items.Clear();
            cboPageSize.Items.Add(new ListItem("10", "10"));
            cboPageSize.Items.Add(new ListItem("25", "25"));
            cboPageSize.Items.Add(new ListItem("50", "50"));
            cboPageSize.Items.Add(new ListItem("100", "100"));
            try
            {
                // A page size that is not one of the four options throws when selected. The error
                // is logged and the list keeps its default selection.
                cboPageSize.SelectedValue = dgDocument.PageSize.ToString();
            }
            catch (Exception Exc)
            {
                DotNetNuke.Instrumentation.DorvatorLog.Error(Exc);
            }

            // page list
            cboJumpToPageTop.Items.Clear();
            cboJumpToPage.Items.Clear();
            for (int i = 0; i < TotalPages(dgDocument); i++)
            {
                // Item text is the one-based page number and the value is the zero-based index
                // that cboJumpToPage_SelectedIndexChanged assigns.
                cboJumpToPageTop.Items.Add(new ListItem((i + 1).ToString(), i.ToString()));
                cboJumpToPage.Items.Add(new ListItem((i + 1).ToString(), i.ToString()));
            }
            cboJumpToPageTop.SelectedIndex = dgDocument.CurrentPageIndex;
            cboJumpToPage.SelectedIndex = dgDocument.CurrentPageIndex;
        }

        private void SetupNavigationPager()
        {
            String imgFile;

            // first button
            if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex > 0)
            {
                imgFile = Localization.GetString("imgFirst.ImageUrl", LocalResourceFile);
                imgFirst.Attributes.Remove("onclick");
                imgFirstTop.Attributes.Remove("onclick");

            }
            else
            {
                imgFile = Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
                imgFirst.Attributes.Add("onclick", "return false;");
                imgFirstTop.Attributes.Add("onclick", "return false;");
            }
            imgFirst.ImageUrl = imgFile;
            imgFirstTop.ImageUrl = imgFile;

            // last button
            if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex < LastPage(dgDocument))
            {
                imgFile = Localization.GetString("imgLast.ImageUrl", LocalResourceFile);
                imgLast.Attributes.Remove("onclick");
                imgLastTop.Attributes.Remove("onclick");
            }
            else
            {
                imgFile = Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
                imgLast.Attributes.Add("onclick", "return false;");
                imgLastTop.Attributes.Add("onclick", "return false;");
            }
            imgLast.ImageUrl = imgFile;
            imgLastTop.ImageUrl = imgFile;

            // next button
            if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex < LastPage(dgDocument))
            {
                imgFile = Localization.GetString("imgNext.ImageUrl", LocalResourceFile);
                imgNext.Attributes.Remove("onclick");
                imgNextTop.Attributes.Remove("onclick");
            }
            else
            {
                imgFile = Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
                imgNext.Attributes.Add("onclick", "return false;");
                imgNextTop.Attributes.Add("onclick", "return false;");
            }
            imgNext.ImageUrl = imgFile;
            imgNextTop.ImageUrl = imgFile;

            // previous button
            if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex >= 1)
            {
                imgFile = Localization.GetString("imgPrevious.ImageUrl", LocalResourceFile);
                imgPrevious.Attributes.Remove("onclick");
                imgPreviousTop.Attributes.Remove("onclick");
            }
            else
            {
                imgFile = Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
                imgPrevious.Attributes.Add("onclick", "return false;");
                imgPreviousTop.Attributes.Add("onclick", "return false;");
            }
            imgPrevious.ImageUrl = imgFile;
            imgPreviousTop.ImageUrl = imgFile;
        }

        protected void imgNavigation_Command(object sender, CommandEventArgs e)
        {
            // Arguments other than F, P, N or L leave the index unchanged but still rebind.
            // BindData pulls an index that has run past the end back to the last page.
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
                    dgDocument.CurrentPageIndex = LastPage(dgDocument);
                    break;
            }
            BindData();
        }

        protected void cboJumpToPage_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The selected value is a zero-based page index taken from either of the two jump
            // lists.
            dgDocument.CurrentPageIndex = Int32.Parse(((DropDownList)sender).SelectedItem.Value);
            BindData();
        }

        protected void cboPageSize_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Reads the count from lblRecordCount, which SetupNavigationStatistics filled on the
            // last bind.
            int iRecordCount = Int32.Parse(lblRecordCount.Text);
            dgDocument.PageSize = Int32.Parse(((DropDownList)sender).SelectedItem.Value);
            // Recomputes the page count for the new size and moves the index back to the last page
            // if it now runs past it. For example, 45 rows at size 25 give 2 pages, so index 3
            // becomes 1. With 0 rows the index is left alone.
            int iMod = iRecordCount % dgDocument.PageSize;
            int iDiv = iRecordCount / dgDocument.PageSize;
            if (iMod > 0) iDiv++;

            if (dgDocument.CurrentPageIndex >= iDiv)
            {
                if ((iDiv - 1) >= 0) dgDocument.CurrentPageIndex = (iDiv - 1);
            }
            BindData();
        }
        private void SetupDatagridSort(DataGridItemEventArgs e)
        {
            if (SortFieldName == string.Empty) return;
            // The arrow goes into the header cell whose column SortExpression equals the current
            // sort field, and at most one cell gets it.
            string ArrowImage = ResolveUrl(SortFieldDirection == "ASC" ? "images/dgArrowU.png" : "images/dgArrowD.png");
            for (int i = 0; i <= dgDocument.Columns.Count - 1; i++)
                if (dgDocument.Columns[i].SortExpression == SortFieldName)
                {
                    e.Item.Cells[i].Controls.Add(new LiteralControl("&nbsp;<img src='" + ArrowImage + "'>"));
                    break;
                }
        }
        protected void dgDocument_SortCommand(object source, DataGridSortCommandEventArgs e)
        {
            // Clicking the sorted column again flips the direction. Any other column, or the first
            // sort, starts ascending.
            if (SortFieldName != string.Empty)
            {
                if (SortFieldName == e.SortExpression)
                    SortFieldDirection = (SortFieldDirection == "ASC" ? "DESC" : "ASC");
                else
                    SortFieldDirection = "ASC";
            }
            SortFieldName = e.SortExpression;
            // A new sort returns to the first page, because the old index refers to the old order.
            dgDocument.CurrentPageIndex = 0;
            BindData();
        }
        public void ValidateDataUser(object source, ServerValidateEventArgs args)
        {
            // A blank name leaves args.IsValid at its default, so the user filter is optional.
            if (txtUser.Text.Trim() == String.Empty) return;

            UserInfo pu = UserController.GetUserByName(PortalId, txtUser.Text.Trim());
            // The name fails validation when no user with it exists in this portal. BindData and
            // the Details command stop on that failure.
            if (pu == null) { args.IsValid = false; return; } else { args.IsValid = true; return; }

        }
        protected void BindData()
        {
            // Resets visibility first so that an earlier empty result does not keep the grid
            // hidden. If validation fails, the grid shows with whatever view state restored.
            lblDocument.Visible = false;
            dgDocument.Visible = true;
            tbNav1.Visible = true;
            tbNav2.Visible = true;

            Page.Validate();
            if (!Page.IsValid) return;

            UserInfo objPortalUser; int iUserId = int.MinValue;
            if (txtUser.Text.Trim() != String.Empty)
            {
                objPortalUser = UserController.GetUserByName(PortalId, txtUser.Text.Trim());
                if (objPortalUser != null) iUserId = objPortalUser.UserID;
            }
            DocumentLibraryController c = new DocumentLibraryController();
            // Unset date pickers are passed as DateTime.MinValue.
            DateTime startDate = datepickerStartDate.SelectedDate != null ? datepickerStartDate.SelectedDate.Value : DateTime.MinValue;
            DateTime endDate = datepickerEndDate.SelectedDate != null ? datepickerEndDate.SelectedDate.Value : DateTime.MinValue;
            dgDocument.VirtualItemCount = c.SelectDocumentStatsCount(Int32.Parse(cboFolder.SelectedValue), iUserId,
                                              PortalId,
                                              startDate,
                                              endDate);
            if (dgDocument.VirtualItemCount > 0)
            {
                // This moves the index back when the count has shrunk since the last bind. When
                // the count is an exact multiple of the page size, the last valid index is count /
                // pageSize - 1. For example, 20 rows at 10 per page move index 2 back to 1.
                if (dgDocument.CurrentPageIndex > 0)
                {
                    if (dgDocument.VirtualItemCount % dgDocument.PageSize > 0)
                    {
                        // When the count is not a multiple of the page size, the last valid index
                        // equals count / pageSize, so the index moves back to the last page only
                        // when it has run past that. For example, 23 rows at 10 per page allow
                        // index 2, and index 3 drops to 2.
                        if (dgDocument.VirtualItemCount / dgDocument.PageSize <
                            dgDocument.CurrentPageIndex) dgDocument.CurrentPageIndex = LastPage(dgDocument);
                    }
                    else if (dgDocument.VirtualItemCount / dgDocument.PageSize <=
                             dgDocument.CurrentPageIndex) dgDocument.CurrentPageIndex = LastPage(dgDocument);
                }

                // The controller takes a one-based page number, hence CurrentPageIndex + 1. The
                // sort clause reads like "Field ASC", or is null when no sort is set.
                ArrayList ar = c.SelectDocumentStatsPaging(Int32.Parse(cboFolder.SelectedValue), iUserId,
                                                PortalId,
                                                startDate,
                                                endDate,
                                                (SortFieldName != null) ? SortFieldName + " " + SortFieldDirection : null,
                                                dgDocument.CurrentPageIndex + 1, dgDocument.PageSize);
                if (ar.Count > 0)
                {
                    dgDocument.DataSource = ar;
                    dgDocument.DataKeyField = "DocumentID";
                    dgDocument.DataBind();

                    // The pager and counters are rebuilt only after a bind that produced rows.
                    // Both read VirtualItemCount and CurrentPageIndex.
                    SetupNavigationPager();
                    SetupNavigationStatistics();
                }
                else
                {
                    // A positive count with an empty page gets the same "no documents" display as
                    // a zero count.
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

        public ModuleActionCollection ModuleActions
        {
            get
            {
                // Each export link keeps any return-URL parameters and adds the module ID, so the
                // statistics controls can navigate back here.
                Hashtable parameters = Security.GetReturnUrlParameters(Page.Request.Url);

                string exportUrlFol,exportUrlCat;
                if (parameters != null)
                {
                    parameters.Add("mid", ModuleId);
                    exportUrlFol = Security.GetNavigateUrl(PortalSettings.ActiveTab.TabID, "statsfol", parameters);
                    exportUrlCat = Security.GetNavigateUrl(PortalSettings.ActiveTab.TabID, "statscat", parameters);
                }
                else
                {
                    exportUrlFol = Globals.NavigateURL(PortalSettings.ActiveTab.TabID, "statsfol", "mid=" + ModuleId);
                    exportUrlCat = Globals.NavigateURL(PortalSettings.ActiveTab.TabID, "statscat", "mid=" + ModuleId);
                }

                ModuleActionCollection Actions = new ModuleActionCollection();
                // The folder and category statistics entries point to the "statsfol" and
                // "statscat" controls. The third entry leads back to the plain tab, and all three
                // need Edit access.
                Actions.Add(GetNextActionID(), Localization.GetString("actionStatsFol.Text", LocalResourceFile), ModuleActionType.AddContent, "", "", exportUrlFol, false, SecurityAccessLevel.Edit, true, false);
                Actions.Add(GetNextActionID(), Localization.GetString("actionStatsCat.Text", LocalResourceFile), ModuleActionType.AddContent, "", "", exportUrlCat, false, SecurityAccessLevel.Edit, true, false);
                Actions.Add(GetNextActionID(), Localization.GetString("actionBack.Text", LocalResourceFile), ModuleActionType.AddContent, "", "", Globals.NavigateURL(TabId), false, SecurityAccessLevel.Edit, true, false);

                return Actions;
            }
        }

        #endregion
    }

}
