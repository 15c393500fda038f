/*
 * Shows a grid of the pages and modules the current user can edit, with links to each page, to
 * each module's spot on its page, and to per-module actions. On the first request OnLoad builds
 * four columns in code, turns on sorting and paging, and binds data by calling the data-source
 * handler directly. On every request it hooks NeedDataSource and ItemDataBound, so later rebinds
 * reload the list from TabModuleInstance. As each data row binds, its Actions cell is filled with
 * a Settings link when the user can manage the module, then with edit links chosen by the module's
 * name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using DotNetNuke;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Web.UI.WebControls;
using Telerik.Web.UI;

namespace DotNetNuke.Professional.MyModules {
    /// -----------------------------------------------------------------------------
    /// <summary>
    /// The View class displays the content
    /// 
    /// Typically your view control would be used to display content or functionality in your module.
    /// 
    /// View may be the only control you have in your project depending on the complexity of your module
    /// 
    /// Because the control inherits from PortalModuleBase you have access to
    /// properties from DORVATOR such as PortalId, ModuleId, TabId, UserId and many more.
    /// 
    /// </summary>
    /// -----------------------------------------------------------------------------
    public class ViewMyModules : PortalModuleBase {
        protected DorvatorGrid grdMyModules;

        /// -----------------------------------------------------------------------------
        /// <summary>
        /// OnLoad runs when the control is loaded
        /// </summary>
        /// -----------------------------------------------------------------------------
        protected override void OnLoad(EventArgs e) {
            try {
                // Columns are created only on the first request; postbacks rely on the grid's
                // retained column state rather than building them again.
                if (!Page.IsPostBack) {
                    // MyModules grid
                    // Tab name column
                    GridHyperLinkColumn tabColumn = new GridHyperLinkColumn();
                    // Each column is added to the collection before its properties are set, the
                    // order the grid expects for columns created in code on first load.
                    grdMyModules.MasterTableView.Columns.Add(tabColumn);
                    tabColumn.HeaderText = Services.Localization.Localization.GetString("Name", base.LocalResourceFile);
                    tabColumn.UniqueName = "TabNameColumn";
                    // Field names are property paths into TabModuleInstance, so the link and text
                    // come from the nested TabInfo object.
                    tabColumn.DataNavigateUrlFields = new string[] { "TabInfo.FullUrl" };
                    tabColumn.DataTextField = "TabInfo.LocalizedTabName";
                    // Module Title
                    GridHyperLinkColumn moduleColumn = new GridHyperLinkColumn();
                    grdMyModules.MasterTableView.Columns.Add(moduleColumn);
                    moduleColumn.HeaderText = Services.Localization.Localization.GetString("Module Title", base.LocalResourceFile);
                    moduleColumn.UniqueName = "ModuleTitleColumn";
                    moduleColumn.DataNavigateUrlFields = new string[] { "TabInfo.FullUrl", "ModuleInfo.KeyID" };
                    // The module's KeyID is appended as a fragment, so a page URL of /Home with a
                    // KeyID of 42 gives /Home#42.
                    moduleColumn.DataNavigateUrlFormatString = "{0}#{1}";
                    moduleColumn.DataTextField = "ModuleInfo.ModuleTitle";
                    // ModuleType
                    GridBoundColumn moduleTypeColumn = new GridBoundColumn();
                    grdMyModules.MasterTableView.Columns.Add(moduleTypeColumn);
                    moduleTypeColumn.HeaderText = Services.Localization.Localization.GetString("ModuleType",
                                                                                               base.LocalResourceFile);
                    moduleTypeColumn.UniqueName = "ModuleTypeColumn";
                    moduleTypeColumn.DataField = "ModuleInfo.DesktopModule.FriendlyName";
                    // The friendly name is wrapped by the format string, so a value of HTML is
                    // shown as "HTML Module".
                    moduleTypeColumn.DataFormatString = "{0} Module";
                    // Actions
                    GridTemplateColumn actionsColumn = new GridTemplateColumn();
                    grdMyModules.MasterTableView.Columns.Add(actionsColumn);
                    actionsColumn.HeaderText = Services.Localization.Localization.GetString("Actions",
                                                                                             base.LocalResourceFile);
                    // This column has no template; ItemDataBound finds it by this unique name and
                    // adds its link controls row by row.
                    actionsColumn.UniqueName = "ActionsColumn";

                    grdMyModules.MasterTableView.AllowSorting = true;
                    grdMyModules.MasterTableView.AllowPaging = true;
                    // The handler is called directly so the grid has a data source for the initial
                    // bind; the event args only satisfy its signature.
                    grdMyModules_needDataSorce(this, new GridNeedDataSourceEventArgs(GridRebindReason.InitialLoad));
                }

                // Handlers are attached on every request, postbacks included, because event wiring
                // is not kept between requests; NeedDataSource lets paging and sorting reload the
                // list.
                grdMyModules.NeedDataSource += new GridNeedDataSourceEventHandler(grdMyModules_needDataSorce);
                grdMyModules.ItemDataBound += new GridItemEventHandler(grdMyModules_ItemDataBound);
            } catch (Exception exc) //Module failed to load
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }
        #region button and grid handling events

        private void grdMyModules_needDataSorce(object sender, GridNeedDataSourceEventArgs args) {
            grdMyModules.DataSource = TabModuleInstance.ListOfPagesWithModuleEditPermissions(PortalId);
        }

        /// <summary>
        /// Format the grid and show inline action links
        /// </summary>
        protected void grdMyModules_ItemDataBound(Object sender, GridItemEventArgs e) {
            // Only data rows, plain or alternating, get action links; header, footer and pager
            // rows are left alone.
            if (e.Item.ItemType == GridItemType.AlternatingItem || e.Item.ItemType == GridItemType.Item) {
                Label lbl = new Label();
                // Data items are the TabModuleInstance objects returned by
                // ListOfPagesWithModuleEditPermissions.
                TabModuleInstance tabModuleItem = e.Item.DataItem as TabModuleInstance;
                lbl.Text = tabModuleItem.ModuleInfo.DesktopModule.FriendlyName;

                // Dynamically create the Action controls (based on the current module)
                List<HyperLink> actionControls = GetActions(tabModuleItem);

                // The cell index comes from the column's OrderIndex, which counts the grid's
                // built-in leading columns, so it matches the row's cell positions.
                TableCell actionsCell = ((TableRow)e.Item).Cells[grdMyModules.Columns.FindByUniqueName("ActionsColumn").OrderIndex];
                // Settings link
                if (ModulePermissionController.CanManageModule(tabModuleItem.ModuleInfo)) {
                    actionsCell.Controls.Add(new HyperLink {
                        NavigateUrl = Common.Globals.NavigateURL(tabModuleItem.TabInfo.TabID, "Module",
                                                                  "ModuleId=" +
                                                                  tabModuleItem.ModuleInfo.ModuleID),
                        Text = "[Settings]"
                    });
                    actionsCell.Controls.Add(new LiteralControl("&nbsp;"));
                }
                // loop through the action controls to insert them into the Actions cell
                foreach (HyperLink control in actionControls) {
                    actionsCell.Controls.Add(control);
                    actionsCell.Controls.Add(new LiteralControl("&nbsp;"));
                }
            }
        }
        #endregion

        #region Private (helper) methods

        private List<HyperLink> GetActions(TabModuleInstance tabModule) {
            List<HyperLink> actionControls = new List<HyperLink>();
            // The choice is made on the module's internal name; any name not listed here gets no
            // extra links, leaving at most the Settings link.
            switch (tabModule.ModuleInfo.DesktopModule.ModuleName) {
                case "DORVATOR_HTML":
                case "Banners":
                    // A single Edit link goes to the page's "edit" control key with the module id
                    // in a mid parameter.
                    actionControls.Add(new HyperLink {
                        NavigateUrl = Common.Globals.NavigateURL(tabModule.TabInfo.TabID, "edit", "mid=" + tabModule.ModuleInfo.ModuleID),
                        Text = "[Edit] "
                    });
                    break;
                case "Vendors":
                case "Security":
                case "FileManager":
                    // roles, vendors add the Edit button and only work when editing the tab
                    actionControls.AddRange(GetActionControls(tabModule));
                    break;
            }
            return actionControls;
        }
        private List<HyperLink> GetActionControls(TabModuleInstance tabModule) {
            List<HyperLink> actionControls = new List<HyperLink>();
            string ctlUrl;
            foreach (string key in tabModule.ModuleInfo.ModuleDefinition.ModuleControls.Keys) {
                ModuleControlInfo mc = tabModule.ModuleInfo.ModuleDefinition.ModuleControls[key];
                // A control needs both a non-empty title and the Edit access level; untitled
                // controls or controls at any other level give no link.
                if (mc.ControlTitle != "" && mc.ControlType == Security.SecurityAccessLevel.Edit) {
                    // control has a title and is targeted at an edit/admin roll
                    HyperLink actionLink = new HyperLink();
                    if (mc.ControlKey != "Settings") {
                        // settings link is handled separatly above
                        ctlUrl = Common.Globals.NavigateURL(tabModule.TabInfo.TabID, mc.ControlKey, "mid=" + tabModule.ModuleInfo.ModuleID);
                        actionLink.NavigateUrl = ctlUrl;
                        // The title is bracketed to match the other links, so a title of Add
                        // becomes "[Add]".
                        actionLink.Text = string.Format("[{0}]", mc.ControlTitle);
                        actionControls.Add(actionLink);
                    }
                }
            }
            // The list can be empty when no control passes the filters, and then only the Settings
            // link, if any, appears.
            return actionControls;
        }

        #endregion
    }
}
