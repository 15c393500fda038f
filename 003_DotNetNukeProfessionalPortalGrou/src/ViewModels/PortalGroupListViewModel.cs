/*
 * Holds the portal group list, the edit URL and flags saying whether the grid and the add button
 * are shown.
 */
using System.Collections.Generic;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Professional.PortalGroups.ViewModels
{
	public class PortalGroupListViewModel
	{
		#region Public Properties

		public string EditPortalGroupUrl { get; set; }
		public List<PortalGroupInfo> PortalGroups { get; set; }

		public bool ShowButton { get; set; }

		public bool ShowGrid { get; set; }

		#endregion
	}
}
