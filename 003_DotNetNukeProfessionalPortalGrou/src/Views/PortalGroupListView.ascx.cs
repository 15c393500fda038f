/*
 * Lists portal groups in a grid. On every load it raises GetPortalGroups, binds or hides the grid
 * from Model, then raises GetAvailablePortals and decides between the create button and a "not
 * enough portals" notice. The grid's ItemDataBound is re-raised as this view's own
 * GridItemDataBound event.
 */
using System;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using DotNetNuke.Professional.PortalGroups.ViewModels;
using DotNetNuke.Web.Mvp;
using DotNetNuke.Web.UI.WebControls;
using Telerik.Web.UI;

namespace DotNetNuke.Professional.PortalGroups.Views
{
    public class PortalGroupListView : ModuleView<PortalGroupListViewModel>, IPortalGroupListView
    {
        protected HtmlGenericControl noPortalGroupsMessage;
        protected DorvatorGrid groupsGrid;
        protected HtmlGenericControl buttonRow;
        protected HyperLink createButton;
        protected HtmlGenericControl notEnoughPortalsMessage;

        #region IPortalGroupListView Members

        public event EventHandler GetAvailablePortals;
        public event EventHandler GetPortalGroups;
        public event GridItemEventHandler GridItemDataBound;

        #endregion

        #region Event handlers

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            // Hooked in Init so it is attached before the grid binds during Load.
            groupsGrid.ItemDataBound += groupsGrid_ItemDataBound;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            AutoDataBind = false;
            if (GetPortalGroups != null)
            {
                GetPortalGroups(this, EventArgs.Empty);
            }

            // With ShowGrid false the grid is not bound at all, and the empty-list message takes
            // its place.
            if (Model.ShowGrid)
            {
                groupsGrid.DataSource = Model.PortalGroups;
                groupsGrid.DataBind();
            }
            groupsGrid.Visible = Model.ShowGrid;
            noPortalGroupsMessage.Visible = !Model.ShowGrid;

            // Raised after the grid work, so ShowButton below reflects the available-portal
            // lookup.
            if (GetAvailablePortals != null)
            {
                GetAvailablePortals(this, EventArgs.Empty);
            }

            buttonRow.Visible = Model.ShowButton;
            notEnoughPortalsMessage.Visible = !Model.ShowButton;

            createButton.NavigateUrl = Model.EditPortalGroupUrl;
        }

        /// <summary>
        /// Forwards each grid row event with this view as the sender, keeping the same
        /// GridItemEventArgs.
        /// </summary>
        private void groupsGrid_ItemDataBound(object sender, GridItemEventArgs e)
        {
            if (GridItemDataBound != null)
            {
                GridItemDataBound(this, e);
            }
        }

        #endregion
    }

}
