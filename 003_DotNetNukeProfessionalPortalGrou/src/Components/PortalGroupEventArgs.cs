/*
 * Event data naming the portal group that an edit or delete action targets.
 */
using System;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Professional.PortalGroups.Components
{
	public class PortalGroupEventArgs : EventArgs
	{
		#region Public Properties

		public PortalGroupInfo PortalGroup { get; set; }

		#endregion
	}
}
