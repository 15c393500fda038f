using System;

namespace DotNetNuke.Professional.Commerce.Orders
{
    /// <summary>
    /// Implement thie interface to perform custom actions when a order status is changed. 
    /// </summary>
    public interface IOrderAction
    {
        /// <summary>
        /// Performs the orderaction for the orderstatus specified
        /// </summary>
        void ProcessOrderAction(int ModuleId, int PortalId, Guid OrderId);

        /// <summary>
        /// Reverses the orderaction for the orderstatus specified, used when switching back to the orginal orderstatus.
        /// </summary>
        void ReverseOrderAction(int ModuleId, int PortalId, Guid OrderId);
    }
}
