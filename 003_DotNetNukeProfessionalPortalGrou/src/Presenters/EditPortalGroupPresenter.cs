/*
 * Handles the edit-portal-group view: loading a group into the view model, listing candidate
 * portals, saving or deleting the group, and adding or removing member portals. Each view event is
 * wired to a handler in the constructor; the handlers read and fill the shared view model and then
 * redirect. Adding or removing a portal passes a per-user callback to the group controller. That
 * callback turns the user count and the portal's batch position, stored in two fields, into the
 * primary and secondary percentages of the progress context.
 */
using System;
using System.Linq;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.ComponentModel;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Portals.Data;
using DotNetNuke.Professional.PortalGroups.Components;
using DotNetNuke.Professional.PortalGroups.Views;
using DotNetNuke.Web.Mvp;
using DotNetNuke.Web.Validators;
using Telerik.Web.UI;
using Telerik.Web.UI.Upload;
using WebFormsMvp;

namespace DotNetNuke.Professional.PortalGroups.Presenters
{
	public class EditPortalGroupPresenter : ModulePresenter<IEditPortalGroupView, ViewModels.EditPortalGroupViewModel>
	{
		#region Private Members

		private readonly IPortalGroupController _portalGroupController;
		private readonly IPortalController _portalController;
		/// <summary>
		/// Zero-based index of the portal being processed and the batch size, set by AddPortal or
		/// RemovePortal and read by the user-copy callback during that same call.
		/// </summary>
		private float _portalNumber;
		private float _totalPortals;

		#endregion

		#region Constructors

		public EditPortalGroupPresenter(IEditPortalGroupView editView)
			: this(editView, new PortalGroupController(ComponentBase<IDataService, DataService>.Instance, new PortalController()), new PortalController())
		{
		}

		/// <summary>
		/// Takes its controllers as arguments so they can be replaced; the one-argument constructor
		/// builds the default ones.
		/// </summary>
		public EditPortalGroupPresenter(IEditPortalGroupView editView, IPortalGroupController portalGroupController, IPortalController portalController)
			: base(editView)
		{
			Requires.NotNull("portalGroupController", portalGroupController);
			Requires.NotNull("portalController", portalController);

			_portalGroupController = portalGroupController;
			_portalController = portalController;

			View.AddPortal += AddPortal;
			View.DeletePortalGroup += DeletePortalGroup;
			View.GetPortalGroup += GetPortalGroup;
			View.GetAvailablePortals += GetAvailablePortals;
			View.RemovePortal += RemovePortal;
			View.SavePortalGroup += SavePortalGroup;
		}

		#endregion

		#region Event Handlers

		private void AddPortal(object sender, PortalEventArgs e)
		{
			try
			{
				// A portal object in the event args takes precedence; otherwise it is loaded by
				// PortalId.
				PortalInfo portal = e.Portal;

				_totalPortals = e.TotalPortals;
				_portalNumber = e.PortalNo - 1;

				if (portal == null)
				{
					portal = _portalController.GetPortal(e.PortalId);
				}

				PortalGroupInfo portalGroup = e.PortalGroup;
				// With no group, or no portal found, nothing is added, but the redirect below is
				// still attempted.
				if (portalGroup != null && portal != null)
				{
					_portalGroupController.AddPortalToGroup(portal, portalGroup, UserAddedToPortal);
				}

				// The redirect reads portalGroup.PortalGroupId even when the group was null and
				// nothing was added; the throw ends in the catch below. The request goes on, so that
				// the view can raise this event for the next portal.
				Response.Redirect(string.Format(View.Model.EditPortalGroupUrlFormatString, portalGroup.PortalGroupId), false);
			}
			catch (Exception exc)
			{
				ProcessModuleLoadException(exc);
			}
		}

		private void DeletePortalGroup(object sender, PortalGroupEventArgs e)
		{
			try
			{
				PortalGroupInfo portalGroup = e.PortalGroup;

				_portalGroupController.DeletePortalGroup(portalGroup);

				// Passing true ends the response after the redirect.
				Response.Redirect(View.Model.ListViewUrl, true);
			}
			catch (Exception exc)
			{
				ProcessModuleLoadException(exc);
			}
		}

		private void GetPortalGroup(object sender, System.EventArgs e)
		{
			// No PortalGroupID in the query string means add mode, with -1 standing for both the
			// group and its master portal; a non-numeric value makes int.Parse throw.
			int portalGroupId = -1;

			if (!string.IsNullOrEmpty(Request.QueryString["PortalGroupID"]))
				portalGroupId = int.Parse(Request.QueryString["PortalGroupID"]);

			View.Model.PortalGroup = portalGroupId == -1
				                         ? new PortalGroupInfo {PortalGroupId = -1, MasterPortalId = -1}
				                         : _portalGroupController.GetPortalGroups().Where(p => p.PortalGroupId == portalGroupId).SingleOrDefault();

			if (View.Model.PortalGroup != null)
			{
				int masterPortalId = View.Model.PortalGroup.MasterPortalId;
				View.Model.MasterPortal = _portalController.GetPortal(masterPortalId);
				// The master portal is also returned as a group member, so it is filtered out
				// here; MemberPortals lists only the other portals.
				View.Model.MemberPortals = _portalGroupController.GetPortalsByGroup(View.Model.PortalGroup.PortalGroupId).Cast<PortalInfo>().Where(p => p.PortalID != masterPortalId).ToList();
				View.Model.AuthenticationDomain = View.Model.PortalGroup.AuthenticationDomain;
				// Without its own domain, the group falls back to the master portal's
				// DefaultPortalAlias setting, or an empty string.
				if (string.IsNullOrEmpty(View.Model.AuthenticationDomain) && View.Model.MasterPortal != null)
				{
					View.Model.AuthenticationDomain = PortalController.GetPortalSetting("DefaultPortalAlias", View.Model.MasterPortal.PortalID, "");
				}
			}

			// Delete is offered only for an existing group that has no members besides its master.
			View.Model.ShowDelete = portalGroupId > 0 && View.Model.PortalGroup != null && View.Model.MemberPortals.Count() == 0;
			View.Model.IsAddMode = portalGroupId == -1;
			if (string.IsNullOrEmpty(View.Model.ListViewUrl))
			{
				View.Model.ListViewUrl = Common.Globals.NavigateURL(TabId);
			}

			if (ModuleContext != null)
			{
				// The literal "PortalGroupID={0}" survives NavigateURL as a placeholder, so the
				// handlers later fill in a group id with string.Format, e.g. id 7 gives a popup
				// URL ending in PortalGroupID=7.
				View.Model.EditPortalGroupUrlFormatString = UrlUtils.PopUpUrl(
					Common.Globals.NavigateURL(TabId, "Edit", string.Format("mid={0}", ModuleId), "PortalGroupID={0}"), null, null, false, true);
			}
		}

		private void GetAvailablePortals(object sender, System.EventArgs e)
		{
			// Portals returned for group id -1 are the master candidates; member candidates are a
			// subset of them.
			View.Model.AvailableMasterPortals = _portalGroupController.GetPortalsByGroup(-1).ToList();
			View.Model.AvailableMemberPortals = new System.Collections.Generic.List<PortalInfo>();
			foreach (var portal in View.Model.AvailableMasterPortals)
			{
				var lPortal = new PortalAliasController();
				// A portal qualifies as a member when any of its aliases contains
				// AuthenticationDomain as a substring; the break adds each portal once. With an
				// empty domain the member list stays empty, so this depends on the domain having
				// been set first.
				foreach (PortalAliasInfo portalAliasInfo in lPortal.GetPortalAliasArrayByPortalID(portal.PortalID))
				{
					if (!string.IsNullOrEmpty(View.Model.AuthenticationDomain) && portalAliasInfo.HTTPAlias.Contains(View.Model.AuthenticationDomain))
					{
						View.Model.AvailableMemberPortals.Add(portal);
						break;
					}
				}
			}
		}

		private void RemovePortal(object sender, PortalEventArgs e)
		{
			try
			{
				PortalInfo portal = e.Portal;
				_totalPortals = e.TotalPortals;
				_portalNumber = e.PortalNo - 1;

				if (portal == null)
				{
					portal = _portalController.GetPortal(e.PortalId);
				}

				PortalGroupInfo portalGroup = e.PortalGroup;

				if (portalGroup != null && portal != null)
				{
					_portalGroupController.RemovePortalFromGroup(portal, portalGroup, e.CopyUsers, UserRemovedFromPortal);
				}

				// As in AddPortal, the false argument lets the request continue after the
				// redirect.
				Response.Redirect(string.Format(View.Model.EditPortalGroupUrlFormatString, portalGroup.PortalGroupId), false);
			}
			catch (Exception exc)
			{
				ProcessModuleLoadException(exc);
			}
		}

		private void SavePortalGroup(object sender, PortalGroupEventArgs e)
		{
			try
			{
				PortalGroupInfo portalGroup = e.PortalGroup;
				// An id of -1 is the marker for a group not yet stored, as set up in
				// GetPortalGroup.
				bool isAdd = (portalGroup.PortalGroupId == -1);
				ValidationResult result = Validator.ValidateObject(portalGroup);
				// An invalid group causes no save and no redirect, so the same page is shown
				// again.
				if (result.IsValid)
				{
					if (isAdd)
					{
						var lPortalGroupId = _portalGroupController.AddPortalGroup(portalGroup);

						// After adding a group, the page goes to the new group's edit URL so
						// portals can be added to it.
						Response.Redirect(string.Format(View.Model.EditPortalGroupUrlFormatString, lPortalGroupId), true);
					}
					else
					{
						_portalGroupController.UpdatePortalGroup(portalGroup);

						Response.Redirect(View.Model.ListViewUrl, true);
					}
				}
			}
			catch (Exception exc)
			{
				ProcessModuleLoadException(exc);
			}
		}

		#endregion

		#region Private Methods

		private void UserAddedToPortal(UserCopiedEventArgs e)
		{
			UserCopied(e, "MovingUser");
		}

		/// <summary>
		/// Both callbacks share this method and differ only in the resource key of the status text,
		/// which receives portal name, user number, user total and user name as {0} to {3}.
		/// </summary>
		private void UserCopied(UserCopiedEventArgs e, string key)
		{
			ProgressData data = RadProgressContext.Current;

			float total = e.TotalUsers;
			float value = e.UserNo;

			data.SecondaryTotal = total;
			data.SecondaryValue = value;

			float portalPercent = value / total * 100;

			data.SecondaryPercent = Convert.ToInt32(portalPercent);

			// Overall progress counts the finished portals plus this portal's fraction: portal 2
			// of 4 with user 5 of 10 gives (1 + 0.5) / 4 * 100 = 37.5, which Convert.ToInt32
			// rounds to 38, while the secondary percent is 50.
			float percent = (_portalNumber + (value / total)) / _totalPortals * 100;

			data.PrimaryPercent = Convert.ToInt32(percent);

			data.CurrentOperationText = string.Format(LocalizeString(key), e.PortalName, value, total, e.UserName);

			// When the browser has disconnected, the callback flags the event as cancelled for the
			// copying code to read.
			if (!Response.IsClientConnected)
			{
				e.Cancel = true;
			}

			// The estimate is the number of remaining users times 100.
			data.TimeEstimated = (total - value) * 100;
		}

		private void UserRemovedFromPortal(UserCopiedEventArgs e)
		{
			UserCopied(e, "CopyingUser");
		}

		#endregion
	}
}
