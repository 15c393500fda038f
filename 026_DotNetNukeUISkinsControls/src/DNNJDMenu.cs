/*
 * Renders the portal's page tree as nested HTML lists and puts the markup into a Literal.
 * Page_Init registers the AJAX script manager when it is installed and requests jQuery. Page_Load
 * then adds three jQuery plugin includes, copies cssname into JDMenu and sets ltContent.Text from
 * DefaultRootMenuRead. That method walks PortalSettings.DesktopTabs and keeps visible, undeleted,
 * role-authorized tabs at the configured pagelevel, building one li per tab whose classes mark
 * children and the active branch. DefaultChildMenuRead then recursively appends nested lists of
 * descendants, and the public string options pick layout, arrows, separator, order and whether
 * children render.
 */
namespace DotNetNuke.UI.Skins.Controls
{
    using System;
    using System.Web.UI;
    using System.Web.UI.WebControls;

    using DotNetNuke.Entities.Portals;
    using DotNetNuke.Entities.Tabs;
    using DotNetNuke.Entities.Users;
    using DotNetNuke.Framework;
    using DotNetNuke.Security;

    /// <summary>
    /// Every option is held as a string and compared with exact literals such as "true" or "V", so
    /// any other value, "True" included, takes the default branch.
    /// </summary>
    public class DNNJDMenu : NavObjectBase
    {
        // non-standard properties
        private string _display = string.Empty;
        private string _mainarrow = string.Empty;
        private string _subarrow = string.Empty;
        private string _righttoleft = string.Empty;
        private string _separator = string.Empty;
        private string _cssname = "jd_menu";
        /// <summary>
        /// Parsed with Convert.ToInt32 in ShowLevel and ToParentId, so a non-numeric value throws
        /// FormatException while the menu is built.
        /// </summary>
        private string _pagelevel = "0";
        private string _displaychild = "true";
        /// <summary>
        /// Shared by HasParentId for its ancestor walk; ToParentId creates its own TabController
        /// instead.
        /// </summary>
        private readonly TabController _tabcontr = new TabController();
        public string Url = "0";
        /// <summary>
        /// Page_Load overwrites this with cssname on every load.
        /// </summary>
        public string JDMenu = "jd_menu";

        /// <summary>
        /// Only "V" selects the vertical layout, which adds a cssname_vertical class to the outer
        /// list; anything else renders horizontally.
        /// </summary>
        public string display
        {
            get
            {
                return this._display;
            }

            set
            {
                this._display = value;
            }
        }

        /// <summary>
        /// Appended inside the span of top-level items that have visible children.
        /// </summary>
        public string mainarrow
        {
            get
            {
                return this._mainarrow;
            }

            set
            {
                this._mainarrow = value;
            }
        }

        /// <summary>
        /// Appended inside the span of nested items that have visible children.
        /// </summary>
        public string subarrow
        {
            get
            {
                return this._subarrow;
            }

            set
            {
                this._subarrow = value;
            }
        }

        /// <summary>
        /// When "true", each top-level item is prepended rather than appended, so tabs A, B, C
        /// render as C, B, A.
        /// </summary>
        public string righttoleft
        {
            get
            {
                return this._righttoleft;
            }

            set
            {
                this._righttoleft = value;
            }
        }

        /// <summary>
        /// Appended after the name of every top-level item except the one whose id equals
        /// GetMaxTabOrder; nested items never get it.
        /// </summary>
        public string separator
        {
            get
            {
                return this._separator;
            }

            set
            {
                this._separator = value;
            }
        }

        public string cssname
        {
            get
            {
                return this._cssname;
            }

            set
            {
                this._cssname = value;
            }
        }

        /// <summary>
        /// The tab level shown at the root of the menu; 0 shows the top level regardless of which
        /// page is active.
        /// </summary>
        public string pagelevel
        {
            get
            {
                return this._pagelevel;
            }

            set
            {
                this._pagelevel = value;
            }
        }

        /// <summary>
        /// Only the exact text "true" renders nested child lists.
        /// </summary>
        public string displaychild
        {
            get
            {
                return this._displaychild;
            }

            set
            {
                this._displaychild = value;
            }
        }

        protected Literal ltContent;

        /// <summary>
        /// Registration runs at Init, so jQuery is requested before Page_Load adds the plugin
        /// includes.
        /// </summary>
        protected void Page_Init(object sender, EventArgs e)
        {
            if (AJAX.IsInstalled())
            {
                AJAX.RegisterScriptManager();
            }

            jQuery.RequestRegistration();
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            AddScripts();
            this.JDMenu = this.cssname;
            this.ltContent.Text = this.DefaultRootMenuRead();
        }

        private void AddScripts()
        {
            // Each include is keyed by name, so a second registration with the same key on the
            // page is not emitted twice; paths resolve under the control's template directory.
            this.Page.ClientScript.RegisterClientScriptInclude("bigframe", this.TemplateSourceDirectory + "/scripts/jquery.bgiframe.js");
            this.Page.ClientScript.RegisterClientScriptInclude("dimensions", this.TemplateSourceDirectory + "/scripts/jquery.dimensions.js");
            this.Page.ClientScript.RegisterClientScriptInclude("positionBy", this.TemplateSourceDirectory + "/scripts/jquery.positionBy.js");
        }

        /// <summary>
        /// Picks the tab id that loses the separator. A superuser admin always gets 7; another
        /// admin gets the first desktop tab whose TabOrder is 10001; everyone else gets the visible
        /// root tab with the highest TabOrder. It returns 0 when nothing matches, and it runs again
        /// for every rendered top-level tab.
        /// </summary>
        private int GetMaxTabOrder()
        {
            var maxTab = 0;
            var maxTabId = 0;
            var user = UserController.GetCurrentUserInfo();
            if (user.IsInRole("Administrators"))
            {
                if (user.IsSuperUser)
                {
                    maxTabId = 7;
                }
                else
                {
                    var tmpArray = this.PortalSettings.DesktopTabs;
                    foreach (TabInfo tb in tmpArray)
                    {
                        if (tb.TabOrder != 10001)
                        {
                            continue;
                        }

                        maxTabId = tb.TabID;
                        break;
                    }
                }
            }
            else
            {
                var tmpArray = Common.Globals.GetPortalTabs(this.PortalSettings.DesktopTabs, false, true, false, true);
                foreach (TabInfo tb in tmpArray)
                {
                    // The strict comparison keeps the first of equal orders; with root TabOrders
                    // 1, 3 and 5 the id of the tab with order 5 wins.
                    if (tb.TabOrder <= maxTab || tb.ParentId != -1 || !tb.IsVisible)
                    {
                        continue;
                    }

                    maxTab = tb.TabOrder;
                    maxTabId = tb.TabID;
                }
            }

            return maxTabId;
        }

        /// <summary>
        /// Climbs ParentId links from activeTabId until it meets levelParentId (true) or -1
        /// (false). Because equality is tested first, a levelParentId of -1 always returns true.
        /// Example: active 50, parent 40, parent -1; asking for 40 returns true on the second step.
        /// </summary>
        private bool HasParentId(int activeTabId, int levelParentId)
        {
            var currretTab = activeTabId;
            while (true)
            {
                if (currretTab == levelParentId)
                {
                    return true;
                }

                if (currretTab == -1)
                {
                    return false;
                }

                currretTab = this._tabcontr.GetTab(currretTab).ParentId;
            }
        }

        /// <summary>
        /// With pagelevel 1 and the active tab 50 under 40 under root 10, tab 40 and its level-1
        /// siblings under 10 pass, because HasParentId(50, 10) walks 50, 40, 10; level-1 tabs under
        /// other roots are hidden.
        /// </summary>
        private bool ShowLevel(int tablevel, int parentId)
        {
            if (Convert.ToInt32(this.pagelevel) == 0)
            {
                return tablevel == 0;
            }

            return tablevel == Convert.ToInt32(this.pagelevel) && this.HasParentId(this.PortalSettings.ActiveTab.TabID, parentId);
        }

        /// <summary>
        /// Walks up from the given tab to its ancestor at pagelevel; a tab already at or above that
        /// level is returned unchanged. With pagelevel 0 and active tab 50 at level 2, it returns
        /// root 10, so 10 is marked active.
        /// </summary>
        private int ToParentId(int currentid)
        {
            var tb = new TabController();
            if ((tb.GetTab(currentid).Level > Convert.ToInt32(this.pagelevel)))
            {
                while (tb.GetTab(currentid).Level != Convert.ToInt32(this.pagelevel))
                {
                    currentid = tb.GetTab(currentid).ParentId;
                }
            }

            return currentid;
        }

        /// <summary>
        /// Builds the full menu markup; each kept tab's li is left open until its children are
        /// appended.
        /// </summary>
        private string DefaultRootMenuRead()
        {
            var oneTab = string.Empty;
            var allTabs = string.Empty;
            for (var z = 0; z < this.PortalSettings.DesktopTabs.Count; z++)
            {
                var td = (TabInfo)this.PortalSettings.DesktopTabs[z];
                if ((!td.IsVisible) || (td.IsDeleted))
                {
                    continue;
                }

                if (!PortalSecurity.IsInRoles(td.AuthorizedRoles))
                {
                    continue;
                }

                if (!this.ShowLevel(td.Level, td.ParentId))
                {
                    continue;
                }

                // This count checks only IsVisible and the parent id, not deletion or roles;
                // together with HasChildren it decides the haschild class and main arrow.
                var children = 0;
                var tmpArray = this.PortalSettings.DesktopTabs;
                for (var i = 0; i < tmpArray.Count; i++)
                {
                    var tb = (TabInfo)tmpArray[i];
                    if (tb.IsVisible && tb.ParentId == td.TabID)
                    {
                        children++;
                    }
                }

                if (td.HasChildren && children > 0)
                {
                    // The item is marked active when it is the current page or that page's
                    // ancestor at pagelevel.
                    if ((this.PortalSettings.ActiveTab.TabID == td.TabID) || (td.TabID == this.ToParentId(this.PortalSettings.ActiveTab.TabID)))
                    {
                        if (!td.DisableLink)
                        {
                            // Disabled links render an anchor without href; in every branch the
                            // separator is dropped only for the tab chosen by GetMaxTabOrder.
                            oneTab = td.TabID == this.GetMaxTabOrder()
                                         ? $"<li class='haschild activetab'><a href='{td.FullUrl}'><span>{td.TabName}" + this.mainarrow + "</span></a>"
                                         : $"<li class='haschild activetab'><a href='{td.FullUrl}'><span>{td.TabName}" + this.mainarrow + this.separator + "</span></a>";
                        }
                        else
                        {
                            oneTab = td.TabID == this.GetMaxTabOrder()
                                         ? $"<li class='haschild activetab'><a><span>{td.TabName}" + this.mainarrow + "</span></a>"
                                         : $"<li class='haschild activetab'><a><span>{td.TabName}" + this.mainarrow + this.separator + "</span></a>";
                        }
                    }
                    else
                    {
                        if (!td.DisableLink)
                        {
                            oneTab = td.TabID == this.GetMaxTabOrder()
                                         ? $"<li class='haschild'><a href='{td.FullUrl}'><span>{td.TabName}" + this.mainarrow + "</span></a>"
                                         : $"<li class='haschild'><a href='{td.FullUrl}'><span>{td.TabName}" + this.mainarrow + this.separator + "</span></a>";
                        }
                        else
                        {
                            oneTab = td.TabID == this.GetMaxTabOrder() ? "<li class='haschild'><a><span>" + td.TabName + this.mainarrow + "</span></a>" : "<li class='haschild'><a><span>" + td.TabName + this.mainarrow + this.separator + "</span></a>";
                        }
                    }
                }
                else
                {
                    if ((this.PortalSettings.ActiveTab.TabID == td.TabID) || (td.TabID == this.ToParentId(this.PortalSettings.ActiveTab.TabID)))
                    {
                        if (!td.DisableLink)
                        {
                            oneTab = td.TabID == this.GetMaxTabOrder()
                                         ? $"<li class='activetab'><a href='{td.FullUrl}'><span>{td.TabName}</span></a>"
                                         : $"<li class='activetab'><a href='{td.FullUrl}'><span>{td.TabName}" + this.separator + "</span></a>";
                        }
                        else
                        {
                            oneTab = td.TabID == this.GetMaxTabOrder() ? $"<li class='activetab'><a><span>{td.TabName}</span></a>" : $"<li class='activetab'><a><span>{td.TabName}" + this.separator + "</span></a>";
                        }
                    }
                    else
                    {
                        if (!td.DisableLink)
                        {
                            oneTab = td.TabID == this.GetMaxTabOrder() ? $"<li><a href='{td.FullUrl}'><span>{td.TabName}</span></a>" : $"<li><a href='{td.FullUrl}'><span>{td.TabName}" + this.separator + "</span></a>";
                        }
                        else
                        {
                            oneTab = td.TabID == this.GetMaxTabOrder() ? "<li><a><span>" + td.TabName + "</span></a>" : "<li><a><span>" + td.TabName + this.separator + "</span></a>";
                        }
                    }
                }

                // Children go inside the still-open li, before it is closed below.
                if (this.displaychild == "true")
                {
                    this.DefaultChildMenuRead(td.TabID, ref oneTab);
                }

                oneTab += "</li>\n";
                if (this.righttoleft == "true")
                {
                    allTabs = oneTab + allTabs;
                }
                else
                {
                    allTabs += oneTab;
                }
            }

            // The outer class string gets a trailing space in the horizontal case and two classes
            // in the vertical case.
            if (this.display == "V")
            {
                allTabs = "<div class='content' ><ul class='" + this.cssname + "_vertical " + this.cssname + "'>" + allTabs +
                          "</ul>\n</div>";
            }
            else
            {
                allTabs = "<div class='content' ><ul class='" + this.cssname + " '>" + allTabs + "</ul>\n</div>";
            }

            return allTabs;
        }

        /// <summary>
        /// Appends to oneTab a list of rootTabId's visible, undeleted, authorized children in
        /// DesktopTabs order, recursing into each. Nested items ignore pagelevel, righttoleft and
        /// the active branch, use subarrow instead of mainarrow and never get a separator.
        /// </summary>
        public void DefaultChildMenuRead(int rootTabId, ref string oneTab)
        {
            int add = 0;
            int z;
            for (z = 0; z < this.PortalSettings.DesktopTabs.Count; z++)
            {
                var tb2 = (TabInfo)this.PortalSettings.DesktopTabs[z];
                if (!tb2.IsVisible || tb2.IsDeleted)
                {
                    continue;
                }

                if (!PortalSecurity.IsInRoles(tb2.AuthorizedRoles))
                {
                    continue;
                }

                if (tb2.ParentId != rootTabId)
                {
                    continue;
                }

                // The ul is opened lazily on the first matching child, so a tab with no qualifying
                // children adds no empty list.
                if (add == 0)
                {
                    oneTab = oneTab + "<ul>";
                    add = 1;
                }

                var children = 0;
                var tmpArray = this.PortalSettings.DesktopTabs;
                for (var i = 0; i < tmpArray.Count; i++)
                {
                    var tb = (TabInfo)tmpArray[i];
                    if (tb.IsVisible && tb.ParentId == tb2.TabID)
                    {
                        children++;
                    }
                }

                if (tb2.HasChildren && children > 0)
                {
                    if (!tb2.DisableLink)
                    {
                        oneTab += $"<li class='haschild'><a href='{tb2.FullUrl}'><span>{tb2.TabName}" + this.subarrow + "</span></a>";
                    }
                    else
                    {
                        oneTab += "<li class='haschild'><a><span>" + tb2.TabName + this.subarrow + "</span></a>";
                    }
                }
                else
                {
                    if (!tb2.DisableLink)
                    {
                        oneTab += $"<li><a href='{tb2.FullUrl}'><span>{tb2.TabName}</span></a>";
                    }
                    else
                    {
                        oneTab += "<li><a><span>" + tb2.TabName + "</span></a>";
                    }
                }

                // Recursing before the li closes nests grandchildren inside their parent's item,
                // to any depth.
                this.DefaultChildMenuRead(tb2.TabID, ref oneTab);
                oneTab += "</li>\n";
            }

            // Closes the list only if one was opened above.
            if (add == 1)
            {
                oneTab += "</ul>\n";
            }
        }
    }
}
