/*
 * Carries one order's stored fields, as filled from the data layer and written back by
 * OrdersController.Order_Save. The addresses are kept as strings, and the two address properties
 * rebuild AddressInfo objects from them on each read. The order's lines are fetched once and then
 * cached in a private field.
 */
using System;
using System.Collections.Generic;

namespace DotNetNuke.Professional.Commerce.Orders
{
    public class OrderInfo
    {
        public Guid OrderId { get; set; }
        public string InvoiceNumber { get; set; }
        public int ModuleId { get; set; }
        public int PortalId { get; set; }
        public int UserId { get; set; }
        public int CustomerId { get; set; }
        public string CustomerName { get; set; }
        public DateTime PurchaseDate { get; set; }
        public DateTime DateUpdated { get; set; }
        public DateTime DatePaid { get; set; }
        public bool IsPaid { get; set; }
        public bool IsDeleted { get; set; }
        public string PaymentMethod { get; set; }
        public string PaymentRef { get; set; }
        public string PaymentCustom1 { get; set; }
        public string PaymentCustom2 { get; set; }
        public decimal SubTotal { get; set; }
        public decimal Tax { get; set; }
        public decimal Disc { get; set; }
        public decimal Misc { get; set; }
        public decimal Shipping { get; set; }
        public decimal GrandTotal { get; set; }
        public string OrderNote { get; set; }
        public int OrderStatus { get; set; }
        public string Source { get; set; }
        public int SalesRepId { get; set; }
        public int DiscountId { get; set; }
        public string ShippingAddress { get; set; }
        public string BillingAddress { get; set; }

        /// <summary>
        /// Each read creates a new AddressController and parses BillingAddress again, so edits to
        /// the returned object are not reflected in the stored string. ShipAddress works the same
        /// way.
        /// </summary>
        public AddressInfo BillAddress
        {
            get { return new AddressController().LoadAddress(BillingAddress); }
        }

        public AddressInfo ShipAddress
        {
            get { return new AddressController().LoadAddress(ShippingAddress); }
        }

        /// <summary>The order's lines, read when first asked for.</summary>
        public List<OrderDetailsInfo> OrderDetails
        {
            get
            {
                // The list is fetched with the PortalId and OrderId current at first read. An
                // empty list is cached too, and a later change to OrderId does not refresh it.
                // Serializers that read every property also trigger this fetch.
                if (_orderDetails == null)
                {
                    _orderDetails = new OrdersController().OrderDetails_List(PortalId, OrderId);
                }
                return _orderDetails;
            }
        }

        private List<OrderDetailsInfo> _orderDetails;
    }
}
