/*
 * Lists portal users in a paged, searchable grid and lets a host superuser sign in as any listed
 * user. OnInit wires the search button and grid events, reads the page number and filter from the
 * query string, falls back to a filter chosen by the portal's display-mode setting, and shows or
 * hides grid columns from per-column settings. OnLoad sends anyone who is not a superuser on a
 * host menu page to the access-denied page, then on the first request fills the search-type list
 * and calls BindData with the filter. BindData picks a UserController query from the filter text
 * and search field, binds the result to the grid and passes the paging state to the pager. The
 * grid's Impersonate command signs the current user out and logs in as the chosen user.
 */
namespace DotNetNuke.Professional.UserSwitcher
{
    using System;
    using System.Collections;
    using System.Web;
    using System.Web.UI.WebControls;
	using DotNetNuke;
	using DotNetNuke.Common;
	using DotNetNuke.Common.Utilities;
	using DotNetNuke.Entities.Modules;
	using DotNetNuke.Entities.Modules.Actions;
	using DotNetNuke.Entities.Portals;
	using DotNetNuke.Entities.Profile;
	using DotNetNuke.Entities.Users;
	using DotNetNuke.Security;
	using DotNetNuke.Services.Exceptions;
	using DotNetNuke.Services.Localization;
	using DotNetNuke.UI.WebControls;

	/// <summary>
	/// Implements IActionable but returns an empty action collection, so the module adds no menu
	/// actions of its own.
	/// </summary>
	public class View : DotNetNuke.Professional.Entities.Modules.LicensedModuleBase, IActionable
    {
        protected TextBox txtSearch;
        protected DropDownList ddlSearchType;

        protected LinkButton btnSearch;

        protected Repeater rptLetterSearch;

        protected DataGrid grdUsers;

        protected PagingControl ctlPagingControl;
        /// <summary>
        /// Filled by ref from the paged UserController calls; the online-users query leaves it at
        /// 0.
        /// </summary>
        protected int TotalRecords;
        protected int TotalPages = -1;

        /// <summary>
        /// One-based page number; BindData subtracts 1 to get the zero-based page index
        /// UserController expects.
        /// </summary>
        private int _currentPage = 1;
        /// <summary>
        /// Holds a search prefix, the localized "All" or "OnLine" text, or the literal "None", each
        /// of which BindData treats differently.
        /// </summary>
        private string _filter = "";
        private ArrayList _users = new ArrayList();

        protected int CurrentPage
        {
            get
            {
                return _currentPage;
            }

            set
            {
                _currentPage = value;
            }
        }

        protected string Filter
        {
            get
            {
                return _filter;
            }

            set
            {
                _filter = value;
            }
        }

        /// <summary>
        /// Needs both a superuser account and a host menu page; OnLoad redirects the request when
        /// either is missing.
        /// </summary>
        protected bool IsSuperUser
        {
            get
            {
                return UserInfo.IsSuperUser && this.IsHostMenu;
            }
        }

        /// <summary>
        /// Read from portal settings on every access; a missing setting converts to 0.
        /// </summary>
        protected int PageSize
        {
            get
            {
                object setting;
                setting = UserModuleBase.GetSetting(PortalId, "Records_PerPage");
                return Convert.ToInt32(setting);
            }
        }

        /// <summary>
        /// A missing setting converts to false, so the pager is then never suppressed.
        /// </summary>
        protected bool SuppressPager
        {
            get
            {
                object setting;
                setting = UserModuleBase.GetSetting(PortalId, "Display_SuppressPager");
                return Convert.ToBoolean(setting);
            }
        }

        protected string UserFilter
        {
            get
            {
                // Filter "A" on page 2 gives "filter=A&currentpage=2". An empty filter on page 1
                // gives "currentpage=1".
                string filter = string.IsNullOrEmpty(Filter) ? "" : "filter=" + Filter;
                // A page of 0 or less drops the page part entirely.
                string currentPage = CurrentPage > 0 ? "currentpage=" + CurrentPage : "";
                if (!string.IsNullOrEmpty(filter))
                {
                    filter += "&";
                }

                if (!string.IsNullOrEmpty(currentPage))
                {
                    filter += currentPage;
                }

                return filter;
            }
        }

        protected ArrayList Users
        {
            get
            {
                return _users;
            }

            set
            {
                _users = value;
            }
        }

        /// <summary>
        /// The item's value is the raw property name and its text the localized one; it is
        /// preselected when it matches filterProperty in the query string, which is how a
        /// profile-property search survives a pager link.
        /// </summary>
        private ListItem AddSearchItem(string name)
        {
            string SelectedProperty = Null.NullString;
            if (Request.QueryString["filterProperty"] != null)
            {
                SelectedProperty = Request.QueryString["filterProperty"];
            }

            string displayName = Localization.GetString(name, this.LocalResourceFile);
            // Falls back to the raw name when the resource file has no entry.
            if (string.IsNullOrEmpty(displayName))
            {
                displayName = name;
            }

            ListItem item = new ListItem(displayName, name);
            if (name == SelectedProperty)
            {
                item.Selected = true;
            }

            return item;
        }

        private void BindData()
        {
            BindData(null, null);
        }

        /// <summary>
        /// SearchText is checked against the localized "OnLine" and "All" texts first, then "None";
        /// anything else becomes a prefix search with "%" appended, so "jo" matches values starting
        /// with "jo". The letter buttons are rebuilt on every bind.
        /// </summary>
        private void BindData(string SearchText, string SearchField)
        {
            CreateLetterSearch();
            string url = Null.NullString;
            if (!string.IsNullOrEmpty(SearchText))
            {
                url += "filter=" + SearchText;
            }

            if (SearchText == Localization.GetString("OnLine"))
            {
                Users = UserController.GetOnlineUsers(PortalId);
                // Online users are not paged; hiding the pager here also stops the SuppressPager
                // check below from showing it again.
                ctlPagingControl.Visible = false;
            }
            else if (SearchText == Localization.GetString("All"))
            {
                Users = UserController.GetUsers(PortalId, CurrentPage - 1, PageSize, ref TotalRecords);
            }
            else if (SearchText != "None")
            {
                switch (SearchField)
                {
                    case "Email":
                        Users = UserController.GetUsersByEmail(PortalId, SearchText + "%", CurrentPage - 1, PageSize, ref TotalRecords);
                        break;
                    case "Username":
                        Users = UserController.GetUsersByUserName(PortalId, SearchText + "%", CurrentPage - 1, PageSize, ref TotalRecords);
                        break;
                    default:
                        // The property name comes from the drop-down and is added to the pager URL
                        // so AddSearchItem reselects it on the next page.
                        string propertyName = ddlSearchType.SelectedItem.Value;
                        Users = UserController.GetUsersByProfileProperty(PortalId, propertyName, SearchText + "%", CurrentPage - 1, PageSize, ref TotalRecords);
                        url += "&filterProperty=" + propertyName;
                        break;
                }
            }

            // With suppression on, the pager shows only when records exceed one page: PageSize 10
            // with 8 records hides it, with 25 shows it.
            if (SuppressPager && ctlPagingControl.Visible)
            {
                ctlPagingControl.Visible = (PageSize < TotalRecords);
            }

			this.grdUsers.DataSource = this.Users;
			this.grdUsers.DataBind();
		
			// The pager builds its page links from these values together with url and the tab id.
			this.ctlPagingControl.TotalRecords = this.TotalRecords;
            this.ctlPagingControl.PageSize = this.PageSize;
            this.ctlPagingControl.CurrentPage = this.CurrentPage;
            this.ctlPagingControl.QuerystringParams = url;
            this.ctlPagingControl.TabID = this.TabId;
        }

        private void CreateLetterSearch()
        {
            // Filter.Text is a comma-separated list of letters; "All" and "OnLine" are appended as
            // extra buttons, and their text comes back as filter values that BindData matches.
            string letters = Localization.GetString("Filter.Text", this.LocalResourceFile);
            letters = letters + "," + Localization.GetString("All");
            letters = letters + "," + Localization.GetString("OnLine");
            string[] arrLetters = letters.Split(',');
			this.rptLetterSearch.DataSource = arrLetters;
			this.rptLetterSearch.DataBind();
        }

        /// <summary>
        /// Formatting errors are handed to the module load exception handler, and the method then
        /// returns Null.NullString.
        /// </summary>
        public string DisplayAddress(object Unit, object Street, object City, object Region, object Country, object PostalCode)
        {
            string asHtml = Null.NullString;
            try
            {
                asHtml = DotNetNuke.Common.Globals.FormatAddress(Unit, Street, City, Region, Country, PostalCode);
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
            return asHtml;
        }

        public string DisplayEmail(string Email)
        {
            string asHtml = Null.NullString;
            try
            {
                // A null address returns Null.NullString without calling FormatEmail.
                if (Email != null)
                {
                    asHtml = DotNetNuke.Common.Utilities.HtmlUtils.FormatEmail(Email);
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
            return asHtml;
        }

        public string DisplayDate(DateTime UserDate)
        {
            string asHtml = Null.NullString;
            try
            {
                // Null.IsNull recognises DotNetNuke's null-date value, which is shown as empty
                // text rather than as a date.
                if (!Null.IsNull(UserDate))
                {
                    asHtml = UserDate.ToString();
                }
                else
                {
                    asHtml = "";
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
            return asHtml;
        }

        /// <summary>
        /// Carries the current filter into the edit link when there is one, so the link keeps the
        /// list's filter.
        /// </summary>
        protected string FormatURL(string strKeyName, string strKeyValue)
        {
            string sURL = Null.NullString;
            try
            {
                if (!string.IsNullOrEmpty(Filter))
                {
                    sURL = EditUrl(strKeyName, strKeyValue, "", new string[] { "filter=" + Filter });
                }
                else
                {
                    sURL = EditUrl(strKeyName, strKeyValue);
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }

            return sURL;
        }

        /// <summary>
        /// The parameters hide the Filter and CurrentPage properties; one of four tab URLs is built
        /// from which are non-empty, e.g. Filter "B" with empty CurrentPage gives a URL with only
        /// filter=B.
        /// </summary>
        protected string FilterURL(string Filter, string CurrentPage)
        {
            string sURL = Null.NullString;
            if (!string.IsNullOrEmpty(Filter))
            {
                if (!string.IsNullOrEmpty(CurrentPage))
                {
                    sURL = DotNetNuke.Common.Globals.NavigateURL(TabId, "", "filter=" + Filter, "currentpage=" + CurrentPage);
                }
                else
                {
                    sURL = DotNetNuke.Common.Globals.NavigateURL(TabId, "", "filter=" + Filter);
                }
            }
            else if (!string.IsNullOrEmpty(CurrentPage))
            {
                sURL = DotNetNuke.Common.Globals.NavigateURL(TabId, "", "currentpage=" + CurrentPage);
            }
            else
            {
                sURL = DotNetNuke.Common.Globals.NavigateURL(TabId, "");
            }

            return sURL;
        }

        /// <summary>
        /// Query parameters are read here so that Filter and CurrentPage are set before OnLoad
        /// binds the grid.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            this.btnSearch.Click += new EventHandler(OnSearchClick);
            this.grdUsers.ItemCommand += new DataGridCommandEventHandler(OnUsersItemCommand);
            this.grdUsers.ItemDataBound += new DataGridItemEventHandler(OnUsersItemDataBound);
            // QueryString lookups ignore case, so this matches the "currentpage" parameter built
            // by FilterURL and UserFilter.
            if (Request.QueryString["CurrentPage"] != null)
            {
                CurrentPage = Convert.ToInt32(Request.QueryString["CurrentPage"]);
            }

            if (Request.QueryString["filter"] != null )
            {
                Filter = Request.QueryString["filter"];
            }
            
            // With no filter in the URL, Display_Mode chooses one: All gives the localized "All",
            // FirstLetter the first character of the letter list (e.g. "A,B,C" gives "A"), None
            // the literal "None"; any other mode leaves Filter empty.
            if (string.IsNullOrEmpty(Filter))
            {
                object setting = UserModuleBase.GetSetting(PortalId, "Display_Mode");
                switch ((DotNetNuke.Entities.Modules.DisplayMode)setting)
                {
                    case DotNetNuke.Entities.Modules.DisplayMode.All:
                        Filter = Localization.GetString("All");
                        break;
                    case DotNetNuke.Entities.Modules.DisplayMode.FirstLetter:
                        Filter = Localization.GetString("Filter.Text", this.LocalResourceFile).Substring(0, 1);
                        break;
                    case DotNetNuke.Entities.Modules.DisplayMode.None:
                        Filter = "None";
                        break;
                }
            }

			// Columns with no header and the Username column always show; others follow the
			// "Column_" plus header setting read with Null.NullInteger as portal id, and a missing
			// setting converts to false and hides the column.
			foreach (DataGridColumn col in grdUsers.Columns)
            {
                string colHeader = col.HeaderText;
                bool blnVisible;
                if (string.IsNullOrEmpty(colHeader) || colHeader.ToLower() == "username")
                {
                    blnVisible = true;
                }
                else
                {
                    string Setting = "Column_" + colHeader;
                    object setting = UserModuleBase.GetSetting(Null.NullInteger, Setting);
                    blnVisible = Convert.ToBoolean(setting);
                }

                // Exact type comparison, so columns of a type derived from ImageCommandColumn are
                // not relabelled.
                if (col.GetType() == typeof(ImageCommandColumn))
                {
                    ImageCommandColumn iCol = (ImageCommandColumn)col;
                    if (iCol.CommandName != "")
                    {
                        iCol.Text = Localization.GetString(iCol.CommandName, this.LocalResourceFile);
                    }
                }

                col.Visible = blnVisible;
                
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            try
            {
                if (!IsSuperUser)
                {
                    // Redirecting with endResponse true ends the request with a
                    // ThreadAbortException; the catch below receives it, but the runtime rethrows
                    // it at the end of that block.
                    Response.Redirect(DotNetNuke.Common.Globals.NavigateURL("Access Denied"), true);
                }

                // Search types and the first bind happen only on the initial request; on postbacks
                // the lists come from view state and binding is done by OnSearchClick.
                if (Page.IsPostBack == false)
                {
                    ddlSearchType.Items.Add(AddSearchItem("Username"));
                    ddlSearchType.Items.Add(AddSearchItem("Email"));
                    ProfilePropertyDefinitionCollection profileProperties = ProfileController.GetPropertyDefinitionsByPortal(PortalId, true, false);
                    foreach (ProfilePropertyDefinition propDefinition in profileProperties)
                    {
                        ddlSearchType.Items.Add(AddSearchItem(propDefinition.PropertyName));
                    }
                    Localization.LocalizeDataGrid(ref grdUsers, this.LocalResourceFile);
                    // Without a matching filterProperty in the URL, the first item, Username, is
                    // the selected search field.
                    BindData(Filter, ddlSearchType.SelectedItem.Value);
                }
            }
            catch (Exception exc) //Module failed to load
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        protected void OnSearchClick(object sender, EventArgs e)
        {
            // Resets to page 1 so a new search never opens on a page number carried over from the
            // previous results.
            CurrentPage = 1;
            BindData(txtSearch.Text, ddlSearchType.SelectedItem.Value);
        }

        protected void OnUsersItemCommand(object source, DataGridCommandEventArgs e)
        {
            switch (e.CommandName)
            {
                // CommandArgument holds the user id. Portal settings are read before sign-out, the
                // current user's cache is cleared, then the session is signed out and the chosen
                // user logged in with the request's remote address before redirecting to the
                // portal home tab.
                case "Impersonate":
                    try
                    {
                        int UserId = Convert.ToInt32(e.CommandArgument);
                        UserInfo impersonateUser = UserController.GetUserById(PortalId, UserId);
                        PortalSettings _portalSettings = PortalController.GetCurrentPortalSettings();
                        DataCache.ClearUserCache(PortalSettings.PortalId, UserController.GetCurrentUserInfo().Username);
                        PortalSecurity _portalSecurity = new PortalSecurity();
                        _portalSecurity.SignOut();
                        UserController.UserLogin(impersonateUser.PortalID, impersonateUser, _portalSettings.PortalName, HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"],false);
                        Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(_portalSettings.HomeTabId));
                    }
                    catch (Exception exc)
                    {
                        Exceptions.ProcessPageLoadException(exc);
                    }

                    break;
            }
        }

        /// <summary>
        /// Only data rows carry a UserInfo as DataItem, so header and footer rows are skipped.
        /// </summary>
        protected void OnUsersItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
        {
            //Get the Item being bound.
            DataGridItem item = e.Item;
            switch (item.ItemType)
            {
                //just get the collection for the item and set the visibility
                case ListItemType.Item:
                case ListItemType.AlternatingItem:
                case ListItemType.SelectedItem:
                    // Find the controls and bind using the typed value
                    System.Web.UI.Control ctlImage = item.Controls[1].FindControl("imgOnline");
                    if (ctlImage is System.Web.UI.WebControls.Image)
                    {
                        //Found an image control
                        System.Web.UI.WebControls.Image Online = (System.Web.UI.WebControls.Image)ctlImage;
                        UserInfo user = (UserInfo)item.DataItem;
                        // The online icon shows only when the user's membership reports them
                        // online.
                        Online.Visible = user.Membership.IsOnLine;
                    }

                    break;
            }
        }
		
		/// <summary>
		/// Builds a new, empty collection on every call.
		/// </summary>
		public ModuleActionCollection ModuleActions
		{
			get
			{
				ModuleActionCollection v_actions = new ModuleActionCollection();
				return v_actions;
			}
		}		
    }
}
