/*
 * Renders a paged, sortable grid of per-category statistics for the current portal, filtered by an
 * optional user name and a start and end date, with a details panel for a chosen row. Page_Load
 * runs SetupUI on every request and, on first load only, localizes labels and pager images and
 * calls BindData. Later postbacks reach BindData through the view button and the sort, pager,
 * page-size and jump-list handlers. BindData asks DocumentLibraryController for the total count,
 * stores it as the grid's VirtualItemCount, then fetches only the current page and refreshes both
 * pager bars. Sort field, sort direction and grid page survive postbacks in ViewState, and
 * TotalPages and LastPage derive page bounds from VirtualItemCount and PageSize.
 */
using System;
using System.Collections;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.Caching;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using System.Text;
using System.Threading;
using System.Security;

using DotNetNuke.Common;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Security;
using DotNetNuke.Security.Roles;
using DotNetNuke.Entities.Users;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Instrumentation;

namespace DotNetNuke.Professional.DocumentLibrary 
{
	public partial class DocumentLibraryStatsCat : PortalModuleBase, IActionable {

        /// <summary>
        /// Reads true while the ViewState key is unset, so the grid headers are localized once on
        /// first load, after which SetupUIFirstLoad stores false.
        /// </summary>
        protected bool LocalizeDataGrid { get { return ((ViewState["LDG"] == null) || ((bool)ViewState["LDG"])); } set { ViewState["LDG"] = value; } }

        protected System.Text.StringBuilder JavaScript { get; set; }

        /// <summary>
        /// Returns -1 when nothing has been stored in ViewState.
        /// </summary>
        public int FolderOrCategoryID { get { if (ViewState["FCId"] == null) return -1; else return (int)ViewState["FCId"]; } set { ViewState["FCId"] = value; } }
        public bool IsFolderTree { get { return (ViewState["IsFT"] != null && (bool)ViewState["IsFT"]); } set { ViewState["IsFT"] = value; } }
        public bool IsFlatView { get { return (ViewState["IsFV"] != null && (bool)ViewState["IsFV"]); } set { ViewState["IsFV"] = value; } }

        /// <summary>
        /// Null until a sort command stores a field; BindData then passes a null sort to the paging
        /// query.
        /// </summary>
        private string SortFieldName { get { if (ViewState["SFN"] == null) return (null); else return ViewState["SFN"].ToString(); } set { ViewState["SFN"] = value; } }
        /// <summary>
        /// Defaults to "ASC" when unset; SetupDatagridSort picks the up arrow for "ASC" and the
        /// down arrow otherwise.
        /// </summary>
        private string SortFieldDirection { get { if (ViewState["SFD"] == null) return ("ASC"); else return ViewState["SFD"].ToString(); } set { ViewState["SFD"] = value; } }

        protected bool AllowDocumentAdd { get; set; }
        protected bool AllowDocumentEdit { get; set; }

        private bool _bDisplayDocumentDescription = true;
        public bool DisplayDocumentDescription { get { return (_bDisplayDocumentDescription); } set { _bDisplayDocumentDescription = value; } }

        private bool _bDisplayDocumentSize = true;
        public bool DisplayDocumentSize { get { return (_bDisplayDocumentSize); } set { _bDisplayDocumentSize = value; } }

        protected int CurrentPageIndex { get { return (ViewState["CPI"] == null) ? 0 : (int)ViewState["CPI"]; } set { ViewState["CPI"] = value; } }

#region  Base Method Implementations

        /// <summary>
        /// SetupUI rebuilds JavaScript on every request, so the script tag is registered on
        /// postbacks too; the type and key pair keeps it to one startup block per page.
        /// </summary>
        protected void Page_PreRender(object sender, EventArgs e)
        {
            if (this.JavaScript != null)
                Page.ClientScript.RegisterStartupScript(this.GetType(), "DocumentLibraryStatsFol", this.JavaScript.ToString());
        }
        
        protected void Page_Load(object sender, System.EventArgs e) 
		{
			try
			{
                // Runs before the postback check because it must hide tbDetails and rebuild the
                // script on every request; event handlers run after Load and can show the details
                // table again.
                SetupUI();

                if (!Page.IsPostBack)
                {
                    // Localization and the first BindData happen only on the initial GET;
                    // postbacks rely on ViewState and on the event handlers calling BindData.
                    SetupUIFirstLoad();
                    BindData();
                }

			}
			catch (Exception exc) 	//Module failed to load
			{
				Exceptions.ProcessModuleLoadException(this, exc);
			}
        }

        protected void cmdViewStatistics_Click(object sender, EventArgs e)
        {
            this.BindData();
        }

        /// <summary>
        /// All four pager pairs start with their "Off" images here; the BindData call that follows
        /// swaps in the enabled images through SetupNavigationPager when there is more than one
        /// page.
        /// </summary>
        private void SetupUIFirstLoad()
        {
            this.lblDocument.Visible = false;

            this.lblDocument.Text = Localization.GetString("lblDocument.Text", this.LocalResourceFile);

            // Localization.LocalizeDataGrid takes the grid by ref, so a local copy is passed;
            // storing false afterwards keeps the headers from being localized again.
            if (this.LocalizeDataGrid)
            {
                this.dgDocument.Columns[0].FooterText = ".";
                System.Web.UI.WebControls.DataGrid dgDocumentTemp = this.dgDocument;
                Localization.LocalizeDataGrid(ref dgDocumentTemp, this.LocalResourceFile);
                this.LocalizeDataGrid = false;
            }

            this.lblPageSize.Text = Localization.GetString("lblPageSize.Text", this.LocalResourceFile);
            this.lblTotalRecords.Text = Localization.GetString("lblTotalRecords.Text", this.LocalResourceFile);

            string sUrl;
            string sToolTip;

            sUrl = Localization.GetString("imgFirst.ImageUrlOff", this.LocalResourceFile);
            sToolTip = Localization.GetString("imgFirst.Text", this.LocalResourceFile);
            this.imgFirst.ImageUrl = sUrl;
            this.imgFirst.ToolTip = sToolTip;
            // Only the First buttons get this client handler here; SetupNavigationPager later
            // removes or replaces the onclick on all eight pager buttons.
            this.imgFirst.Attributes.Add("onclick", "processRequest('');");
            this.imgFirstTop.ImageUrl = sUrl;
            this.imgFirstTop.ToolTip = sToolTip;
            this.imgFirstTop.Attributes.Add("onclick", "processRequest('');");

            sUrl = Localization.GetString("imgLast.ImageUrlOff", this.LocalResourceFile);
            sToolTip = Localization.GetString("imgLast.Text", this.LocalResourceFile);
            this.imgLast.ImageUrl = sUrl;
            this.imgLast.ToolTip = sToolTip;
            this.imgLastTop.ImageUrl = sUrl;
            this.imgLastTop.ToolTip = sToolTip;

            sUrl = Localization.GetString("imgNext.ImageUrlOff", this.LocalResourceFile);
            sToolTip = Localization.GetString("imgNext.Text", this.LocalResourceFile);
            this.imgNext.ImageUrl = sUrl;
            this.imgNext.ToolTip = sToolTip;
            this.imgNextTop.ImageUrl = sUrl;
            this.imgNextTop.ToolTip = sToolTip;

            sUrl = Localization.GetString("imgPrevious.ImageUrlOff", this.LocalResourceFile);
            sToolTip = Localization.GetString("imgPrevious.Text", this.LocalResourceFile);
            this.imgPrevious.ImageUrl = sUrl;
            this.imgPrevious.ToolTip = sToolTip;
            this.imgPreviousTop.ImageUrl = sUrl;
            this.imgPreviousTop.ToolTip = sToolTip;

            this.imgUser.Src = Localization.GetString("imgUser.ImageUrl", this.LocalResourceFile);
            this.imgUser.Alt = Localization.GetString("imgUser.AlternateText", this.LocalResourceFile);

            string sCulture = System.Threading.Thread.CurrentThread.CurrentCulture.ToString();
            // The popup URL is made absolute with GetFullUrl and carries the tab, portal, resource
            // file, current culture, control path and the client ID of txtUser in its query
            // string.
            this.cmdUser.Attributes.Add("href", "javascript:popUp3('" + this.GetFullUrl(Page.ResolveUrl("/DesktopModules/DrameTra/DocumentLibrary/Components/UserPicker/UserPickerPage.aspx?tabid=")) + this.TabId + "&pid=" + this.PortalId + "&lrf=" + this.LocalResourceFile + "&l=" + sCulture + "&mcs=" + this.ControlPath + "&rccid=" + this.txtUser.ClientID + "', 'Statistics');");

            // The back link defaults to the current tab and is replaced by a URL built from
            // return-URL parameters when the request carries them.
            Hashtable parameters = Security.GetReturnUrlParameters(Request.Url);
            var url = Globals.NavigateURL(TabId);
            if (parameters != null)
                url = Security.GetNavigateUrl(TabId, "", parameters);
            this.cmdBack.NavigateUrl = url;
        }

        public string GetFullUrl(string sRelativeUrl)
        {
            HttpRequest request = HttpContext.Current.Request;
            Uri url = request.Url;
            string port = url.IsDefaultPort ? string.Empty : string.Format(":{0}", request.Url.Port);
            // The relative URL is appended to the format string itself, not passed as an argument.
            return string.Format("{0}://{1}{2}{3}" + sRelativeUrl, url.Scheme, url.Host, port, request.ApplicationPath);
        }

        private void SetupUI()
        {
            // A new builder is created on every request, so the script tag appears once per
            // render.
            StringBuilder sJavaScript = new StringBuilder();
            sJavaScript.Append("<script language=\"javascript\" src=\"" + ResolveUrl("js/utils.js") + "\" type=\"text/javascript\"></script>");
            this.JavaScript = sJavaScript;

            tbDetails.Visible = false;
        }

        /// <summary>
        /// Header rows get the sort arrow; of the body rows only item, alternating and selected
        /// rows are given the details button image and tooltip.
        /// </summary>
        protected void dgDocument_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            if (e.Item.ItemType == ListItemType.Header) SetupDatagridSort(e);

            if (e.Item.ItemType != ListItemType.Item && e.Item.ItemType != ListItemType.AlternatingItem && e.Item.ItemType != ListItemType.SelectedItem) return;

            // Rows whose template has no cmdDetails control are left as they are.
            if (e.Item.FindControl("cmdDetails") == null) return;
            ImageButton cmd = (ImageButton)e.Item.FindControl("cmdDetails");
            cmd.ImageUrl = Localization.GetString("cmdDetails.ImageUrl", this.LocalResourceFile);
            cmd.ToolTip = Localization.GetString("cmdDetails.AlternateText", this.LocalResourceFile);
        }

        /// <summary>
        /// Only the "Details" command is handled; any other command argument leaves the page
        /// unchanged.
        /// </summary>
        protected void dgDocument_ItemCommand(object source, DataGridCommandEventArgs e)
        {
            if (e.CommandArgument.ToString() != "Details") return;

            // The details table is shown before validation, so it appears even when the filters
            // fail validation and no statistics are loaded.
            tbDetails.Visible = true;

            Page.Validate();
            if (!Page.IsValid) return;

            // The first grid cell's text is reused as the category hierarchy label.
            lblDetCategoryHierarchyValue.Text = e.Item.Cells[0].Text;

            // Uses the same user and date filters as BindData, so the detail rows match the grid
            // row they belong to.
            int iUserId = int.MinValue; // int.MinValue=all
            if (txtUser.Text.Trim() != string.Empty)
            {
                UserInfo objUser;
                objUser = UserController.GetUserByName(PortalId, txtUser.Text.Trim());
                if (objUser != null) iUserId = objUser.UserID;
            }

            DateTime dateStart;
            DateTime dateEnd;
            dateStart = this.datepickerStartDate.SelectedDate.HasValue ? this.datepickerStartDate.SelectedDate.Value : DateTime.MinValue;
            // A date left empty is sent as DateTime.MinValue.
            dateEnd = this.datepickerEndDate.SelectedDate.HasValue ? this.datepickerEndDate.SelectedDate.Value : DateTime.MinValue;

            DocumentLibraryController objController = new DocumentLibraryController();
            ArrayList objStatistics = new ArrayList();

            // The data key is the CategoryID, because BindData sets DataKeyField before binding.
            objStatistics = objController.SelectCategoryStatsFK((int)dgDocument.DataKeys[e.Item.ItemIndex], iUserId, dateStart, dateEnd);

            // An empty result hides the repeater instead of binding an empty list.
            if (objStatistics.Count > 0)
            {
                repDetDocumentDownloads.Visible = true;
                repDetDocumentDownloads.DataSource = objStatistics;
                repDetDocumentDownloads.DataBind();
            }
            else
                repDetDocumentDownloads.Visible = false;
        }

        /// <summary>
        /// Ceiling of VirtualItemCount over PageSize. Example: 23 rows at size 10 give 23 % 10 = 3,
        /// so 2 + 1 = 3 pages; 20 rows give 2; 0 rows give 0.
        /// </summary>
        private static int TotalPages(DataGrid dg)
        {
            if (dg.VirtualItemCount % dg.PageSize != 0)
                return (dg.VirtualItemCount / dg.PageSize) + 1;
            else
                return (dg.VirtualItemCount / dg.PageSize);
        }

        /// <summary>
        /// Zero-based index of the last page. Example: 23 rows at size 10 give 2; 20 rows give 1; 0
        /// rows give -1.
        /// </summary>
        private static int LastPage(DataGrid dg)
        {
            if (dg.VirtualItemCount % dg.PageSize != 0)
                return (dg.VirtualItemCount / dg.PageSize);
            else
                return (dg.VirtualItemCount / dg.PageSize) - 1;
        }

        /// <summary>
        /// Fills the record count, the page label and the page-size and jump lists from the values
        /// BindData has just set on the grid.
        /// </summary>
        private void SetupNavigationStatistics()
        {
            this.lblRecordCount.Text = dgDocument.VirtualItemCount.ToString();
            // The resource text's {0} becomes the one-based current page, or "0" when there are no
            // pages, and {1} becomes the page total.
            this.lblPageCount.Text = Localization.GetString("lblPageCount.Text", this.LocalResourceFile).Replace("{0}", ((TotalPages(dgDocument)==0) ? "0" : (dgDocument.CurrentPageIndex + 1).ToString())).Replace("{1}", TotalPages(dgDocument).ToString());

            // The page-size list is rebuilt on every bind with fixed choices of 10, 25, 50 and
            // 100.
            this.cboPageSize.Items.Clear();
            this.cboPageSize.Items.Add(new ListItem("10", "10"));
            this.cboPageSize.Items.Add(new ListItem("25", "25"));
            this.cboPageSize.Items.Add(new ListItem("50", "50"));
            this.cboPageSize.Items.Add(new ListItem("100", "100"));
            try
            {
                // Assigning a value that is not in the list throws; the error is logged and the
                // list keeps its default selection.
                this.cboPageSize.SelectedValue = dgDocument.PageSize.ToString();
            }
            catch (Exception ex)
            {
                DorvatorLog.Error(ex);
            }

            this.cboJumpToPageTop.Items.Clear();
            this.cboJumpToPage.Items.Clear();
            // Both jump lists show one-based page numbers but hold zero-based indexes as values,
            // which cboJumpToPage_SelectedIndexChanged assigns straight to CurrentPageIndex.
            for (int i = 0; i < TotalPages(dgDocument); i++)
            {
                this.cboJumpToPageTop.Items.Add(new ListItem((i + 1).ToString(), i.ToString()));
                this.cboJumpToPage.Items.Add(new ListItem((i + 1).ToString(), i.ToString()));
            }
            this.cboJumpToPageTop.SelectedIndex = dgDocument.CurrentPageIndex;
            this.cboJumpToPage.SelectedIndex = dgDocument.CurrentPageIndex;
        }

        /// <summary>
        /// Each button pair gets its enabled image and loses its onclick, or gets its "Off" image
        /// and an onclick of "return false;" so the click never posts back.
        /// </summary>
        private void SetupNavigationPager()
        {
            string sUrl;
            // First and Previous are active only with more than one page and a current page past
            // the first.
            if ((dgDocument.VirtualItemCount > dgDocument.PageSize) && (dgDocument.CurrentPageIndex > 0))
            {
                sUrl = Localization.GetString("imgFirst.ImageUrl", this.LocalResourceFile);
                this.imgFirst.Attributes.Remove("onclick");
                this.imgFirstTop.Attributes.Remove("onclick");
            }
            else
            {
                sUrl = Localization.GetString("imgFirst.ImageUrlOff", this.LocalResourceFile);
                this.imgFirst.Attributes.Add("onclick", "return false;");
                this.imgFirstTop.Attributes.Add("onclick", "return false;");
            }
            this.imgFirst.ImageUrl = sUrl;
            this.imgFirstTop.ImageUrl = sUrl;

            // Last and Next are active only with more than one page and a current page before
            // LastPage. Example: 23 rows, size 10, page index 2 equals LastPage 2, so both are
            // off.
            if ((dgDocument.VirtualItemCount > dgDocument.PageSize) && (dgDocument.CurrentPageIndex < LastPage(dgDocument)))
            {
                sUrl = Localization.GetString("imgLast.ImageUrl", this.LocalResourceFile);
                this.imgLast.Attributes.Remove("onclick");
                this.imgLastTop.Attributes.Remove("onclick");
            }
            else
            {
                sUrl = Localization.GetString("imgLast.ImageUrlOff", this.LocalResourceFile);
                this.imgLast.Attributes.Add("onclick", "return false;");
                this.imgLastTop.Attributes.Add("onclick", "return false;");
            }
            this.imgLast.ImageUrl = sUrl;
            this.imgLastTop.ImageUrl = sUrl;

            if ((dgDocument.VirtualItemCount > dgDocument.PageSize) && (dgDocument.CurrentPageIndex < LastPage(dgDocument)))
            {
                sUrl = Localization.GetString("imgNext.ImageUrl", this.LocalResourceFile);
                this.imgNext.Attributes.Remove("onclick");
                this.imgNextTop.Attributes.Remove("onclick");
            }
            else
            {
                sUrl = Localization.GetString("imgNext.ImageUrlOff", this.LocalResourceFile);
                this.imgNext.Attributes.Add("onclick", "return false;");
                this.imgNextTop.Attributes.Add("onclick", "return false;");
            }
            this.imgNext.ImageUrl = sUrl;
            this.imgNextTop.ImageUrl = sUrl;

            if ((dgDocument.VirtualItemCount > dgDocument.PageSize) && (dgDocument.CurrentPageIndex >= 1))
            {
                sUrl = Localization.GetString("imgPrevious.ImageUrl", this.LocalResourceFile);
                this.imgPrevious.Attributes.Remove("onclick");
                this.imgPreviousTop.Attributes.Remove("onclick");
            }
            else
            {
                sUrl = Localization.GetString("imgPrevious.ImageUrlOff", this.LocalResourceFile);
                this.imgPrevious.Attributes.Add("onclick", "return false;");
                this.imgPreviousTop.Attributes.Add("onclick", "return false;");
            }
            this.imgPrevious.ImageUrl = sUrl;
            this.imgPreviousTop.ImageUrl = sUrl;
        }

        /// <summary>
        /// Arguments "F", "P", "N" and "L" move to first, previous, next or last page; any other
        /// argument only rebinds the current page.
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
        /// Shared by the top and bottom jump lists, so the chosen value is read from the sender
        /// rather than from a named list.
        /// </summary>
        protected void cboJumpToPage_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            dgDocument.CurrentPageIndex = int.Parse(((DropDownList)sender).SelectedItem.Value);
            BindData();
        }

        protected void cboPageSize_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // The total is read back from the label SetupNavigationStatistics filled on the last
            // bind, since the grid's count is not re-queried here.
            int iTotalRecords = int.Parse(this.lblRecordCount.Text);

            dgDocument.PageSize = int.Parse(((DropDownList)sender).SelectedItem.Value);

            int iTotalPages;
            int RemainderPages;

            RemainderPages = iTotalRecords % dgDocument.PageSize;
            iTotalPages = iTotalRecords / dgDocument.PageSize;
            if (RemainderPages > 0) iTotalPages = iTotalPages + 1;

            // Moves the page back when the larger size leaves fewer pages. Example: 23 rows, new
            // size 25, gives 1 page, so index 2 becomes 0; when there are no pages the index is
            // left alone.
            if (dgDocument.CurrentPageIndex >= iTotalPages && (iTotalPages - 1) >= 0) dgDocument.CurrentPageIndex = iTotalPages - 1;

            BindData();
        }

        /// <summary>
        /// Appends an arrow image to the header cell whose column SortExpression equals the stored
        /// sort field, stopping at the first match.
        /// </summary>
        private void SetupDatagridSort(DataGridItemEventArgs e)
        {
            if (SortFieldName == string.Empty) return;

            string sDirectionImage = ResolveUrl((SortFieldDirection == "ASC") ? "images/dgArrowU.png" : "images/dgArrowD.png");

            for (int x = 0; x <= dgDocument.Columns.Count - 1; x++)
            {
                if (dgDocument.Columns[x].SortExpression == SortFieldName)
                {
                    // Add sorting indicator to column
                    e.Item.Cells[x].Controls.Add(new LiteralControl("&nbsp;<img src='" + sDirectionImage + "'>"));
                    break;
                }
            }
        }

        /// <summary>
        /// Clicking the current sort column flips between ASC and DESC; any other column sorts ASC.
        /// While SortFieldName is still null, the comparison fails and the direction is set to ASC.
        /// </summary>
        protected void dgDocument_SortCommand(object source, DataGridSortCommandEventArgs e)
        {
            if (SortFieldName != string.Empty)
            {
                if (SortFieldName == e.SortExpression)
                    SortFieldDirection = (SortFieldDirection == "ASC") ? "DESC" : "ASC";
                else
                    SortFieldDirection = "ASC";
            }
            SortFieldName = e.SortExpression;

            // A new sort returns to the first page, since the old page index no longer points at
            // the same rows.
            dgDocument.CurrentPageIndex = 0;
            BindData();
        }

        /// <summary>
        /// An empty box passes; otherwise the value is valid only when a user with that name exists
        /// in the current portal.
        /// </summary>
        public void ValidateDataUser(object source, ServerValidateEventArgs args)
        {
            if (txtUser.Text.Trim() == string.Empty) return;

            UserInfo objUser;
            objUser = UserController.GetUserByName(PortalId, txtUser.Text.Trim());
            args.IsValid = !(objUser == null);
        }

        /// <summary>
        /// Visibility is reset first so that a bind with results undoes an earlier empty-result
        /// state.
        /// </summary>
        protected void BindData()
        {
            lblDocument.Visible = false;
            dgDocument.Visible = true;
            tbNav1.Visible = true;
            tbNav2.Visible = true;

            // When validation fails the method returns before any query, and the grid is not
            // rebound.
            Page.Validate();
            if (!Page.IsValid) return;

            int iUserId = int.MinValue; // int.MinValue=all
            if (txtUser.Text.Trim() != string.Empty)
            {
                UserInfo objUser;
                objUser = UserController.GetUserByName(PortalId, txtUser.Text.Trim());
                if (objUser != null) iUserId = objUser.UserID;
            }

            DateTime dateStart;
            DateTime dateEnd;
            dateStart=this.datepickerStartDate.SelectedDate.HasValue ? this.datepickerStartDate.SelectedDate.Value : DateTime.MinValue;
            dateEnd=this.datepickerEndDate.SelectedDate.HasValue ? this.datepickerEndDate.SelectedDate.Value : DateTime.MinValue;

            DocumentLibraryController objController = new DocumentLibraryController();
            ArrayList objStatistics = new ArrayList();

            // Only the count is queried first; it sets VirtualItemCount, which TotalPages,
            // LastPage and the pager logic all depend on.
            dgDocument.VirtualItemCount = objController.SelectCategoryStatsCount(iUserId, PortalId, dateStart, dateEnd);

            if (dgDocument.VirtualItemCount > 0)
            {
                if (dgDocument.CurrentPageIndex > 0)
                {
                    // When rows vanish between postbacks the saved page can lie past the end; it
                    // is moved back to LastPage.
                    if (dgDocument.CurrentPageIndex > LastPage(dgDocument))
                    {
                        dgDocument.CurrentPageIndex = LastPage(dgDocument);
                    }
                }
                // The query takes a one-based page number, so CurrentPageIndex + 1 is passed, plus
                // a sort string such as "Name DESC", or null when no sort has been chosen.
                objStatistics = objController.SelectCategoryStatsPaging(iUserId, PortalId, dateStart, dateEnd, ((SortFieldName == null) ? null : SortFieldName + " " + SortFieldDirection), dgDocument.CurrentPageIndex + 1, dgDocument.PageSize);

                if (objStatistics.Count > 0)
                {
                    dgDocument.DataSource = objStatistics;
                    // DataKeyField must be set before DataBind so that DataKeys holds the
                    // CategoryID values read in dgDocument_ItemCommand.
                    dgDocument.DataKeyField = "CategoryID";
                    dgDocument.DataBind();

                    // Both pager routines run only after DataBind, because they read the page
                    // index that was just clamped and the count that was just set.
                    SetupNavigationPager();
                    SetupNavigationStatistics();
                }
                else
                {
                    // A positive count with an empty page shows the no-records label and hides the
                    // grid and both pager tables, the same as a zero count.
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
        /// Builds three edit-level actions: one to the "statsdoc" control, one to the "statsfol"
        /// control and one back to the tab's default view.
        /// </summary>
        public ModuleActionCollection ModuleActions
        {
            get
            {
                String sUrl;
                String sUrlFol;

                Hashtable parameters = Security.GetReturnUrlParameters(Request.Url);

                // With return-URL parameters the module ID is added to them; without them, the
                // only query parameter is "mid".
                if (parameters != null)
                {
                    parameters.Add("mid", ModuleId);

                    sUrl = Security.GetNavigateUrl(PortalSettings.ActiveTab.TabID, "statsdoc", parameters);
                    sUrlFol = Security.GetNavigateUrl(PortalSettings.ActiveTab.TabID, "statsfol", parameters);
                }
                else
                {
                    string[] parms = { "mid=" + ModuleId };

                    sUrl = Globals.NavigateURL(PortalSettings.ActiveTab.TabID, "statsdoc", parms);
                    sUrlFol = Globals.NavigateURL(PortalSettings.ActiveTab.TabID, "statsfol", parms);
                }

                ModuleActionCollection Actions = new ModuleActionCollection();
                Actions.Add(GetNextActionID(), Localization.GetString("actionStatsDoc.Text", this.LocalResourceFile), ModuleActionType.AddContent, "", "", sUrl, false, SecurityAccessLevel.Edit, true, false);
                Actions.Add(GetNextActionID(), Localization.GetString("actionStatsFol.Text", this.LocalResourceFile), ModuleActionType.AddContent, "", "", sUrlFol, false, SecurityAccessLevel.Edit, true, false);
                Actions.Add(GetNextActionID(), Localization.GetString("actionBack.Text", this.LocalResourceFile), ModuleActionType.AddContent, "", "", Globals.NavigateURL(this.TabId), false, SecurityAccessLevel.Edit, true, false);
                return Actions;
            }
        }

#endregion

	}


}
