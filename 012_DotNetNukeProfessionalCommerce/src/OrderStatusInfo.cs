/*
 * One order status of a store module, with the text shown for it.
 */
namespace DotNetNuke.Professional.Commerce
{
    public class OrderStatusInfo
    {
        public int OrderStatusId { get; set; }
        public int PortalId { get; set; }
        public int ModuleId { get; set; }
        public string DisplayText { get; set; }
    }
}
