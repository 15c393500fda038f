/*
 * Holds what the edit view shows and what the edit presenter fills on load: the group, its master
 * and member portals, candidate portals and navigation URLs.
 */
using System.Collections.Generic;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Professional.PortalGroups.ViewModels
{
	public class EditPortalGroupViewModel
	{
		public IList<PortalInfo> AvailableMasterPortals { get; set; }

		public IList<PortalInfo> AvailableMemberPortals { get; set; }

		public string AuthenticationDomain { get; set; }

		/// <summary>
		/// Holds a {0} placeholder that receives a group id.
		/// </summary>
		public string EditPortalGroupUrlFormatString { get; set; }

		public bool IsAddMode { get; set; }

		public string ListViewUrl { get; set; }

		public PortalInfo MasterPortal { get; set; }

		public IList<PortalInfo> MemberPortals { get; set; }

		public PortalGroupInfo PortalGroup { get; set; }

		public bool ShowDelete { get; set; }
	}
}
