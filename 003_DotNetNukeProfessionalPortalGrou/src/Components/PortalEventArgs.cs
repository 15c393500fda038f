/*
 * Carries one portal's add or remove request for a group, with its place in the batch for progress
 * reporting.
 */
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Professional.PortalGroups.Components
{
	public class PortalEventArgs : PortalGroupEventArgs
	{
		#region Public Properties

		public bool CopyUsers { get; set; }

		public PortalInfo Portal { get; set; }

		public int PortalId { get; set; }

		/// <summary>
		/// One-based position of this portal in the batch; the edit presenter subtracts one before
		/// using it in progress percentages.
		/// </summary>
		public float PortalNo { get; set; }

		public float TotalPortals { get; set; }

		#endregion
	}
}
