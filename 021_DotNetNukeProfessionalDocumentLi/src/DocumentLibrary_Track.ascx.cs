/*
 * Shows the current user's document tracks for one chosen folder in a paged, sortable grid. Each
 * row has a button that removes that track. Page_Load builds the script tag on every request, and
 * Page_PreRender registers it. On the first request it also fills the labels, the pager images and
 * the folder list, then binds. On postbacks the sort, page and page-size handlers change the grid
 * state and call BindData. BindData reads the count and the current page from
 * DocumentLibraryController and then updates the pager. Sort field, sort direction and flags live
 * in ViewState, so they survive postbacks.
 */
using System;
using System.Collections;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Common;
using DotNetNuke.Security;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Entities.Tabs;
using DotNetNuke;
using DotNetNuke.Services.Localization;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Common.Utilities;
using System.Collections.Generic;

namespace DotNetNuke.Professional.DocumentLibrary
{
	public class DocumentLibraryTrack : PortalModuleBase, IActionable
	{
        #region "Web Form Designer Generated Code"

		protected DropDownList cboFolder;
		protected DropDownList cboJumpToPage;
		protected DropDownList cboJumpToPageTop;
		protected DropDownList cboPageSize;
		protected HyperLink cmdBack;
		protected ImageButton cmdEdit;
		protected LinkButton cmdViewTrack;
		protected DataGrid dgDocument;
		protected System.Web.UI.HtmlControls.HtmlGenericControl divDocumentLibrary;
		protected ImageButton imgFirst;
		protected ImageButton imgFirstTop;
		protected ImageButton imgLast;
		protected ImageButton imgLastTop;
		protected ImageButton imgNext;
		protected ImageButton imgNextTop;
		protected ImageButton imgPrevious;
		protected ImageButton imgPreviousTop;
		protected Label lblDetTabName;
		protected Label lblDetTabNameValue;
		protected Label lblDocument;
		protected Label lblFilterOptions;
		protected Label lblFolder;
		protected Label lblMessage;
		protected Label lblPageCount;
		protected Label lblPageSize;
		protected Label lblRecordCount;
		protected Label lblTotalRecords;
		protected HyperLink lnkDownload;
		protected System.Web.UI.HtmlControls.HtmlTable tbNav1;
		protected System.Web.UI.HtmlControls.HtmlTable tbNav2;

		/// <summary>
		/// Counts as true until something stores a value, so the grid headers get localized on the
		/// first load. After that, SetupUIFirstLoad stores false.
		/// </summary>
		protected bool LocalizeDataGrid
		{
			get
			{
				return (ViewState["LDG"]==null || (bool)ViewState["LDG"]);
			}
			set
			{
				ViewState["LDG"] = value;
			}
		}
		protected StringBuilder JavaScript {get; set;}
		

		/// <summary>
		/// Backed by ViewState and returns -1 when nothing has been stored.
		/// </summary>
		public int FolderOrCategoryID
		{
			get
			{
				if (ViewState["FCId"] != null)
					return (int)ViewState["FCId"];
				else
					return -1;
			}
			set
			{
				ViewState["FCId"] = value;
			}
		}

		/// <summary>
		/// Backed by ViewState and is false until it is set to true.
		/// </summary>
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

		/// <summary>
		/// Stays null until the first sort. BindData then sends no sort expression to the paging
		/// query.
		/// </summary>
		private string SortFieldName
		{
			get
			{
				if (ViewState["SFN"] != null)
					return ViewState["SFN"].ToString();
				else
					return null;
			}
			set
			{
				ViewState["SFN"] = value;
			}
		}

		/// <summary>
		/// Holds "ASC" or "DESC" and reads as "ASC" while unset. BindData appends it to
		/// SortFieldName, giving a value such as "Title DESC".
		/// </summary>
		private string SortFieldDirection
		{
			get
			{
				if (ViewState["SFD"] != null)
					return ViewState["SFD"].ToString();
				else
					return "ASC";
			}
			set
			{
				ViewState["SFD"] = value;
			}
		}

		protected int CurrentPageIndex
		{
			get
			{
				if (ViewState["CPI"] != null)
					return (int)ViewState["CPI"];
				else
					return 0;
			}
			set
			{
				ViewState["CPI"] = value;
			}
		}

        #endregion
        
        #region "Base Method Implementations"

		/// <summary>
		/// SetupUI rebuilds JavaScript on every request, so the same script is registered each time
		/// under the key "DocumentLibraryStats".
		/// </summary>
		protected void Page_PreRender(object sender, System.EventArgs e)
		{
			if (JavaScript != null)
			{
				Page.ClientScript.RegisterStartupScript(GetType(), "DocumentLibraryStats", JavaScript.ToString());
			}
		}

        /// <summary>
        /// Postbacks skip the first-load setup and the bind. The grid then keeps its data from
        /// ViewState until an event handler calls BindData.
        /// </summary>
        protected void Page_Load(System.Object sender, System.EventArgs e)
        {
            try
            {
                this.SetupUI();
                if (!Page.IsPostBack)
                {
                    SetupUIFirstLoad();
                    this.BindData();
                }
            }
            catch (Exception exc) // Module failed to load
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }
 
        /// <summary>
        /// Rebinds with the folder now selected in cboFolder, since BindData reads the folder from
        /// that list.
        /// </summary>
        protected void cmdViewTrack_Click(object sender, EventArgs e)
        {
			BindData();
        }

 		/// <summary>
 		/// Runs only on the first request. It sets the localized text, the "off" pager images and
 		/// the folder list, and these then persist through ViewState.
 		/// </summary>
 		private void SetupUIFirstLoad()
        {
			//Labels
            this.lblDocument.Visible = false;
            this.lblDocument.Text = Localization.GetString("lblDocument.Text", this.LocalResourceFile);
			// The flag makes header localization happen once. After it runs, LocalizeDataGrid is
			// set to false.
			if (LocalizeDataGrid)
			{
				dgDocument.Columns[0].FooterText = ".";
				DataGrid DG = this.dgDocument;
				Localization.LocalizeDataGrid(ref DG, this.LocalResourceFile);
				LocalizeDataGrid = false;
			}
            this.lblPageSize.Text = Localization.GetString("lblPageSize.Text", this.LocalResourceFile);
            this.lblTotalRecords.Text = Localization.GetString("lblTotalRecords.Text", this.LocalResourceFile);

            //Buttons
            string imgUrl = "";
            string imgText = "";
            imgUrl = Localization.GetString("imgFirst.ImageUrlOff", this.LocalResourceFile);
            imgText = Localization.GetString("imgFirst.Text", this.LocalResourceFile);
            this.imgFirst.ImageUrl = imgUrl;
            this.imgFirst.ToolTip = imgText;
            this.imgFirst.Attributes.Add("onclick", "processRequest('');");
            this.imgFirstTop.ImageUrl = imgUrl;
            this.imgFirstTop.ToolTip = imgText;
            this.imgFirstTop.Attributes.Add("onclick", "processRequest('');");

            imgUrl = Localization.GetString("imgLast.ImageUrlOff", this.LocalResourceFile);
            imgText = Localization.GetString("imgLast.Text", this.LocalResourceFile);
            this.imgLast.ImageUrl = imgUrl;
            this.imgLast.ToolTip = imgText;
            this.imgLastTop.ImageUrl = imgUrl;
            this.imgLastTop.ToolTip = imgText;

            imgUrl = Localization.GetString("imgNext.ImageUrlOff", this.LocalResourceFile);
            imgText = Localization.GetString("imgNext.Text", this.LocalResourceFile);
            this.imgNext.ImageUrl = imgUrl;
            this.imgNext.ToolTip = imgText;
            this.imgNextTop.ImageUrl = imgUrl;
            this.imgNextTop.ToolTip = imgText;

            imgUrl = Localization.GetString("imgPrevious.ImageUrlOff", this.LocalResourceFile);
            imgText = Localization.GetString("imgPrevious.Text", this.LocalResourceFile);
            this.imgPrevious.ImageUrl = imgUrl;
            this.imgPrevious.ToolTip = imgText;
            this.imgPreviousTop.ImageUrl = imgUrl;
            this.imgPreviousTop.ToolTip = imgText;

			//Dropdown Lists
			DocumentLibraryController DC = new DocumentLibraryController();
			ArrayList AL = DC.SelectFolderAll(true, PortalId);
			ArrayList AL2 = new ArrayList();
			foreach (object item in AL)
			{
				string L = "";
				DocumentLibraryInfoFolder folder = (DocumentLibraryInfoFolder)item;
				// Adds one "... " for each level beyond the first. A folder at FolderLevel 3 named
				// Reports is shown as "... ... Reports". This changes FolderName on the folder
				// objects themselves.
				for (int count = 1; count < folder.FolderLevel; count++)
				{
					L += "... ";
				}
				folder.FolderName = L + folder.FolderName;
				AL2.Add(folder);
			}
			this.cboFolder.DataSource = AL2;
			this.cboFolder.DataBind();
			// Puts a prompt item first, with the value int.MinValue. BindData parses this value as
			// the folder id when nothing else is chosen.
			cboFolder.Items.Insert(0, new ListItem(Localization.GetString("cboFolder.Text", this.LocalResourceFile), int.MinValue.ToString()));

			//BackLink
			Hashtable parameters = Security.GetReturnUrlParameters(this.Page.Request.Url);
			string sURL = Globals.NavigateURL(this.TabId);
			if (parameters != null)
			{
				sURL = Security.GetNavigateUrl(this.TabId, "", parameters);
			}
			this.cmdBack.NavigateUrl = sURL;

        }

		public string GetFullUrl(string sRelativeUrl)
		{
			System.Web.HttpRequest Request = HttpContext.Current.Request;
			Uri uri = Request.Url;
			string sPort = uri.IsDefaultPort ? string.Empty : string.Format(":{0}", Request.Url.Port);

			// sRelativeUrl is joined onto the format string itself, not passed as an argument. Any
			// braces in it are read as format placeholders.
			string A = string.Format("{0}://{1}{2}{3}" + sRelativeUrl,
				uri.Scheme, uri.Host, sPort, Request.ApplicationPath);

			return A;
		}

        /// <summary>
        /// Only builds the script-include tag for js/utils.js. Page_PreRender writes it out.
        /// </summary>
        private void SetupUI()
        {
			StringBuilder JS = new StringBuilder();
			JS.Append("<script language=\"javascript\" src=\"" + ResolveUrl("js/utils.js") + "\" type=\"text/javascript\"></script>");
			JavaScript = JS;
        }

		/// <summary>
		/// Header rows get the sort arrow. Data rows get their track button set up from the
		/// resource file, and its onclick attribute is removed.
		/// </summary>
		protected void dgDocument_ItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
        {
            if (e.Item.ItemType == ListItemType.Header)
            {
                this.SetupDatagridSort(e);
            }

            if ((e.Item.ItemType == ListItemType.Item|e.Item.ItemType == ListItemType.AlternatingItem|e.Item.ItemType == ListItemType.SelectedItem))
            {
				ImageButton cmdTrack = (ImageButton)e.Item.FindControl("cmdTrack");
				cmdTrack.Attributes.Remove("onclick");
                cmdTrack.ImageUrl = Localization.GetString("cmdTrack.ImageUrl", this.LocalResourceFile);
                cmdTrack.ToolTip = Localization.GetString("cmdTrack.AlternateText", this.LocalResourceFile);
            }
        }

		/// <summary>
		/// Runs only for the "Track" argument. It finds the DocumentID through DataKeys, using the
		/// row's ItemIndex, because BindData sets DataKeyField to "DocumentID".
		/// </summary>
		protected void dgDocument_ItemCommand(object source, System.Web.UI.WebControls.DataGridCommandEventArgs e)
		{
            if (e.CommandArgument.ToString() == "Track")
            {
				// The page index is saved before rebinding. Removing the only row on the last page
				// is handled by BindData, which moves back to the last page.
				CurrentPageIndex = dgDocument.CurrentPageIndex;
				DocumentLibraryController dc = new DocumentLibraryController();
				dc.SelectDocument(int.Parse(dgDocument.DataKeys[e.Item.ItemIndex].ToString()), UserId);
				// Removes the current user's track for that document. The rebind that follows
				// updates the count and the pager.
				dc.DeleteDocumentTrack(int.Parse(dgDocument.DataKeys[e.Item.ItemIndex].ToString()), UserId);
				this.BindData();
			}
		}

		/// <summary>
		/// Rounds the page count up. With 23 items and a page size of 10 it gives 3, with 20 it
		/// gives 2, and with 0 it gives 0.
		/// </summary>
		private int TotalPages(System.Web.UI.WebControls.DataGrid dg)
		{
			if (dg.VirtualItemCount % dg.PageSize == 0)
				return dg.VirtualItemCount / dg.PageSize;
			else
				return dg.VirtualItemCount / dg.PageSize + 1;
		}

		/// <summary>
		/// Returns the zero-based index of the last page. For 23 items at 10 per page it gives 2,
		/// for 20 it gives 1, and for 0 it would give -1. BindData calls it only when the count is
		/// above zero.
		/// </summary>
		private int LastPage(System.Web.UI.WebControls.DataGrid dg)
		{
			if (dg.VirtualItemCount % dg.PageSize == 0)
				return dg.VirtualItemCount / dg.PageSize- 1;
			else
				return dg.VirtualItemCount / dg.PageSize;
		}

		private void SetupNavigationStatistics()
		{
			lblRecordCount.Text = dgDocument.VirtualItemCount.ToString();
			// {0} is the one-based current page, or "0" when there are no pages. {1} is the total
			// page count. With 23 records, 10 per page, on index 1, the text shows 2 and 3.
			lblPageCount.Text = Localization.GetString("lblPageCount.Text", this.LocalResourceFile).Replace("{0}", TotalPages(dgDocument) == 0 ? "0" : (dgDocument.CurrentPageIndex + 1).ToString()).Replace("{1}", TotalPages(dgDocument).ToString());
			this.cboPageSize.Items.Clear();
			cboPageSize.Items.Add(new ListItem("10", "10"));
			cboPageSize.Items.Add(new ListItem("25", "25"));
			cboPageSize.Items.Add(new ListItem("50", "50"));
			cboPageSize.Items.Add(new ListItem("100", "100"));
			// Setting SelectedValue throws if the grid's PageSize is not one of the four listed
			// sizes. The error is logged and the list stays at its default selection.
			try
			{
				cboPageSize.SelectedValue = dgDocument.PageSize.ToString();
			}
			catch (Exception exc)
			{
				DotNetNuke.Instrumentation.DorvatorLog.Error(exc);
			}

			cboJumpToPageTop.Items.Clear();
			this.cboJumpToPage.Items.Clear();
			// Item values are zero-based page indexes and their text is one-based.
			// cboJumpToPage_SelectedIndexChanged parses the value straight into CurrentPageIndex.
			for (int count = 0; count <= TotalPages(dgDocument) - 1; count++)
			{
				cboJumpToPageTop.Items.Add(new ListItem((count + 1).ToString(), count.ToString()));
				cboJumpToPage.Items.Add(new ListItem((count + 1).ToString(), count.ToString()));
			}
			cboJumpToPageTop.SelectedIndex = dgDocument.CurrentPageIndex;
			cboJumpToPage.SelectedIndex = dgDocument.CurrentPageIndex;
		}

		/// <summary>
		/// Each button is enabled only when there is more than one page and the current index
		/// leaves room to move that way. A disabled button gets the "off" image and an onclick of
		/// "return false;", which stops the browser from posting back.
		/// </summary>
		private void SetupNavigationPager()
		{
			//MAKE BUTTONS ENABLED
			string strImgIcon = "";

			//TOP - FIRST
			if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex > 0)
			{
				strImgIcon = Localization.GetString("imgFirst.ImageUrl", this.LocalResourceFile);
				this.imgFirst.Attributes.Remove("onclick");
				this.imgFirstTop.Attributes.Remove("onclick");
			}
			else
			{
				strImgIcon = Localization.GetString("imgFirst.ImageUrlOff", this.LocalResourceFile);
				this.imgFirst.Attributes.Add("onclick", "return false;");
				this.imgFirstTop.Attributes.Add("onclick", "return false;");
			}
			imgFirst.ImageUrl = strImgIcon;
			imgFirstTop.ImageUrl = strImgIcon;

			//TOP - LAST
			if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex < LastPage(dgDocument))
			{
				strImgIcon = Localization.GetString("imgLast.ImageUrl", this.LocalResourceFile);
				this.imgLast.Attributes.Remove("onclick");
				this.imgLastTop.Attributes.Remove("onclick");
			}
			else
			{
				strImgIcon = Localization.GetString("imgLast.ImageUrlOff", this.LocalResourceFile);
				this.imgLast.Attributes.Add("onclick", "return false;");
				this.imgLastTop.Attributes.Add("onclick", "return false;");
			}
			imgLast.ImageUrl = strImgIcon;
			imgLastTop.ImageUrl = strImgIcon;

			//TOP - NEXT
			if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex < LastPage(dgDocument))
			{
				strImgIcon = Localization.GetString("imgNext.ImageUrl", this.LocalResourceFile);
				this.imgNext.Attributes.Remove("onclick");
				this.imgNextTop.Attributes.Remove("onclick");
			}
			else
			{
				strImgIcon = Localization.GetString("imgNext.ImageUrlOff", this.LocalResourceFile);
				this.imgNext.Attributes.Add("onclick", "return false;");
				this.imgNextTop.Attributes.Add("onclick", "return false;");
			}
			imgNext.ImageUrl = strImgIcon;
			imgNextTop.ImageUrl = strImgIcon;

			//TOP - PREVIOUS
			if (dgDocument.VirtualItemCount > dgDocument.PageSize && dgDocument.CurrentPageIndex >= 1)
			{
				strImgIcon = Localization.GetString("imgPrevious.ImageUrl", this.LocalResourceFile);
				this.imgPrevious.Attributes.Remove("onclick");
				this.imgPreviousTop.Attributes.Remove("onclick");
			}
			else
			{
				strImgIcon = Localization.GetString("imgPrevious.ImageUrlOff", this.LocalResourceFile);
				this.imgPrevious.Attributes.Add("onclick", "return false;");
				this.imgPreviousTop.Attributes.Add("onclick", "return false;");
			}
			imgPrevious.ImageUrl = strImgIcon;
			imgPreviousTop.ImageUrl = strImgIcon;
		}

		/// <summary>
		/// The command argument picks F (first), P (previous), N (next) or L (last). Any other
		/// value leaves the index unchanged and just rebinds.
		/// </summary>
		protected void imgNavigation_Command(object sender, System.Web.UI.WebControls.CommandEventArgs e)
		{
			switch (e.CommandArgument.ToString())
			{
				case "F":
					dgDocument.CurrentPageIndex = 0;
					break;
				case "P":
					// Previous and Next do no range check here. They depend on the client-side
					// disabling, and BindData moves back to the last page if the index is past it.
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

		protected void cboJumpToPage_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			dgDocument.CurrentPageIndex = int.Parse(((DropDownList)sender).SelectedItem.Value);
			BindData();
		}

		/// <summary>
		/// Reads the record count from lblRecordCount, which the last bind filled in. It then pulls
		/// the current index back to the last page if the new size leaves fewer pages.
		/// </summary>
		protected void cboPageSize_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			int iNumberOfRecords = int.Parse(lblRecordCount.Text);
			dgDocument.PageSize = int.Parse(((DropDownList)sender).SelectedItem.Value);
			int iRemainder = 0;
			int iDivisionAnswer = 0;
			int iMaxPageIndex = 0;
			// With 23 records and a new size of 25: remainder 23, quotient 0, raised to 1 page.
			// Any index of 1 or more becomes 0. With 0 records the page count is 0 and the index
			// stays as it is.
			iRemainder = (iNumberOfRecords % dgDocument.PageSize);
			iDivisionAnswer = iNumberOfRecords / dgDocument.PageSize;
			if (iRemainder > 0)
			{
				iDivisionAnswer = iDivisionAnswer + 1;
			}
			iMaxPageIndex = iDivisionAnswer;
			if (dgDocument.CurrentPageIndex >= iMaxPageIndex && (iMaxPageIndex - 1) >= 0)
			{
				dgDocument.CurrentPageIndex = (iMaxPageIndex - 1);
			}
			BindData();
		}

		/// <summary>
		/// Looks for the first column whose SortExpression matches SortFieldName. It adds an up or
		/// down arrow to that header cell, matching SortFieldDirection.
		/// </summary>
		private void SetupDatagridSort(System.Web.UI.WebControls.DataGridItemEventArgs e)
		{
			int iMaxCol = dgDocument.Columns.Count;
			int iCol = 0;
			string strImgIcon = "";

			// show sort icon
			if (SortFieldName != string.Empty)
			{
				if (SortFieldDirection == "ASC")
				{
					strImgIcon = ResolveUrl("images/dgArrowU.png");
				}
				else
				{
					strImgIcon = ResolveUrl("images/dgArrowD.png");
				}

				for (iCol = 0; iCol <= iMaxCol - 1; iCol++)
				{
					if (dgDocument.Columns[iCol].SortExpression == SortFieldName)
					{
						e.Item.Cells[iCol].Controls.Add(new LiteralControl("&nbsp;<img src='" + strImgIcon + "'>"));
						break;
					}
				}
			}
		}

		protected void dgDocument_SortCommand(object source, System.Web.UI.WebControls.DataGridSortCommandEventArgs e)
		{
			// Sort results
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
					SortFieldDirection = "ASC";
			}
			SortFieldName = e.SortExpression;

			// Refresh data
			dgDocument.CurrentPageIndex = 0;
			BindData();
		}

		/// <summary>
		/// Reads the total count first, so paging limits are based on the current data. It then
		/// fetches one page and refreshes the pager and statistics. When there are no records, it
		/// shows the lblDocument message and hides the grid and both nav tables.
		/// </summary>
		protected void BindData()
		{
			this.lblDocument.Visible = false;
			dgDocument.Visible = true;
			tbNav1.Visible = true;
			tbNav2.Visible = true;
			DocumentLibraryController dc = new DocumentLibraryController();
			dgDocument.VirtualItemCount = dc.SelectDocumentTrackCount(int.Parse(cboFolder.SelectedValue), UserId, PortalId);

			if (dgDocument.VirtualItemCount > 0)
			{
				if (dgDocument.CurrentPageIndex > 0)
				{
					//check if past the last page.  if so, move to the last page.
					if (dgDocument.CurrentPageIndex > LastPage(dgDocument))
						dgDocument.CurrentPageIndex = LastPage(dgDocument);
				}

				ArrayList AL;
				// The paging call gets a one-based page number, CurrentPageIndex + 1, along with
				// the page size. The sort argument is either null or a field name followed by the
				// direction.
				AL = dc.SelectDocumentTrackPaging(int.Parse(cboFolder.SelectedValue), UserId, PortalId, SortFieldName == null ? null : SortFieldName + " " + SortFieldDirection, dgDocument.CurrentPageIndex + 1, dgDocument.PageSize);
				if (AL.Count > 0)
				{
					dgDocument.DataSource = AL;
					// DataKeyField has to be set before DataBind. That way DataKeys holds the
					// DocumentID values that dgDocument_ItemCommand reads.
					dgDocument.DataKeyField = "DocumentID";
					dgDocument.DataBind();
					//Pager
					SetupNavigationPager();
					//Current Page Statistics
					SetupNavigationStatistics();
				}
				else
				{
					this.lblDocument.Visible = true;
					dgDocument.Visible = false;
					tbNav1.Visible = false;
					tbNav2.Visible = false;
				}
			}
			else
			{
				this.lblDocument.Visible = true;
				dgDocument.Visible = false;
				tbNav1.Visible  = false;
				tbNav2.Visible = false;
			}
		}

		/// <summary>
		/// Builds a new collection each time it is read. It holds one back action that points to
		/// the same URL as cmdBack and needs Edit access.
		/// </summary>
		public ModuleActionCollection ModuleActions
		{
			get
			{
				ModuleActionCollection Actions = new ModuleActionCollection();

				//BackLink
				Hashtable parameters = Security.GetReturnUrlParameters(this.Page.Request.Url);
				string sURL = Globals.NavigateURL(this.TabId);
				if (parameters != null)
				{
					sURL = Security.GetNavigateUrl(this.TabId, "", parameters);
				}
				Actions.Add(GetNextActionID(), Localization.GetString("actionBack.Text", LocalResourceFile), ModuleActionType.AddContent, "", "", sURL, false, SecurityAccessLevel.Edit, true, false);

				return Actions;
			}
		}
        #endregion
	}
}
