using System;
using System.Linq;
using DotNetNuke.Professional.PortalGroups.Components;
using DotNetNuke.Professional.PortalGroups.ViewModels;
using DotNetNuke.Web.Mvp;

namespace DotNetNuke.Professional.PortalGroups.Views
{
    /// <summary>
    /// Events the edit screen raises; the presenter handles them and updates the shared model.
    /// </summary>
    public interface IEditPortalGroupView : IModuleView<EditPortalGroupViewModel>
    {
        /// <summary>
        /// Add a portal to the portal group
        /// </summary>
        event EventHandler<PortalEventArgs> AddPortal;
         
        /// <summary>
        /// Delete a portal group
        /// </summary>
        event EventHandler<PortalGroupEventArgs> DeletePortalGroup;
        
        /// <summary>
        /// Get a portal group
        /// </summary>
        event EventHandler GetPortalGroup;

        /// <summary>
        /// Fills the portals that can become the master or members of the group.
        /// </summary>
        event EventHandler GetAvailablePortals;

        /// <summary>
        /// Remove a portal from the portal group
        /// </summary>
        event EventHandler<PortalEventArgs> RemovePortal;

        /// <summary>
        /// Save a portal group
        /// </summary>
        event EventHandler<PortalGroupEventArgs> SavePortalGroup;
    }
}
