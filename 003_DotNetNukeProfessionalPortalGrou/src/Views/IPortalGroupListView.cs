using System;
using DotNetNuke.Professional.PortalGroups.ViewModels;
using DotNetNuke.Web.Mvp;
using Telerik.Web.UI;

namespace DotNetNuke.Professional.PortalGroups.Views
{
    /// <summary>
    /// View interface for the list view.
    /// </summary>
    public interface IPortalGroupListView : IModuleView<PortalGroupListViewModel>
    {
        /// <summary>
        /// Get all portals which are not a master portal
        /// </summary>
        event EventHandler GetAvailablePortals;

        /// <summary>
        /// Get all portal groups (including portals)
        /// </summary>
        event EventHandler GetPortalGroups;

        /// <summary>
        /// Raised once per bound grid row, passing the grid's own event data unchanged.
        /// </summary>
        event GridItemEventHandler GridItemDataBound;

    }
}
