/*
 * Drives the portal group list view: fills the model with all groups, decides whether the grid and
 * the add button show, and sets each row's edit link. The constructor subscribes the three
 * handlers to the view's events.
 */
using System;
using System.Linq;
using System.Web.UI.WebControls;
using DotNetNuke.Common;
using DotNetNuke.ComponentModel;
using DotNetNuke.Entities.Portals.Data;
using DotNetNuke.Professional.PortalGroups.ViewModels;
using DotNetNuke.Professional.PortalGroups.Views;
using DotNetNuke.Web.Mvp;
using Telerik.Web.UI;
using WebFormsMvp;
using DotNetNuke.Entities.Portals;


namespace DotNetNuke.Professional.PortalGroups.Presenters
{
	public class PortalGroupListPresenter : ModulePresenter<IPortalGroupListView, PortalGroupListViewModel>
	{
		#region Private Members

		private readonly IPortalGroupController _portalGroupController;

		#endregion

		#region Constructors

		public PortalGroupListPresenter(IPortalGroupListView listView)
			: this(listView, new PortalGroupController(ComponentBase<IDataService, DataService>.Instance, new PortalController()))
		{
			
		}

		public PortalGroupListPresenter(IPortalGroupListView listView, IPortalGroupController portalGroupController)
			: base(listView)
		{
			Requires.NotNull("portalGroupController", portalGroupController);

			_portalGroupController = portalGroupController;

			View.GetAvailablePortals += GetAvailablePortals;
			View.GetPortalGroups += GetPortalGroups;
			View.GridItemDataBound += GridItemDataBound;
		}

		#endregion

		#region Event Handlers

		private void GetAvailablePortals(object sender, EventArgs e)
		{
			// The add button appears only when more than one portal is returned for group id -1.
			View.Model.ShowButton = (_portalGroupController.GetPortalsByGroup(-1).Count() > 1);
		}

		private void GridItemDataBound(object sender, GridItemEventArgs e)
		{
			// Header, footer and other non-data rows carry no PortalGroupId key, so they are
			// skipped.
			if (!(e.Item is GridDataItem))
			{
				return;
			}

			var id = (int)e.Item.OwnerTableView.DataKeyValues[e.Item.ItemIndex]["PortalGroupId"];

			var dataItem = (GridDataItem)e.Item;
			var editHyperLink = (HyperLink)dataItem["EditItem"].FindControl("editLink");
			editHyperLink.NavigateUrl = ModuleContext.EditUrl("PortalGroupID", id.ToString(), "Edit");
			// The link gets its URL in every case but is shown only to users who can edit the
			// module.
			editHyperLink.Visible = IsEditable;
		}

		private void GetPortalGroups(object sender, EventArgs e)
		{
			View.Model.PortalGroups = _portalGroupController.GetPortalGroups().ToList();
			// An empty list hides the grid.
			View.Model.ShowGrid = View.Model.PortalGroups.Count > 0;

			if (ModuleContext != null)
			{
				View.Model.EditPortalGroupUrl = ModuleContext.EditUrl("Edit");
			}
		}

		#endregion
	}
}
