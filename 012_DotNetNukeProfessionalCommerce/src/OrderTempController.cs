/*
 * Wraps DataProvider calls for temporary cart rows and saved order lines, and maps reader rows
 * onto OrderTempInfo with CBO.FillCollection, which matches columns to property names.
 * OrderTemp_Add passes each field in the provider's argument order, which is the same call
 * Discount_Qualify makes when it writes a discounted cart row.
 */
using System;
using System.Collections;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;

namespace DotNetNuke.Professional.Commerce
{
    public class OrderTempController
    {
        public void OrderTemp_Add(OrderTempInfo info)
        {
            DataProvider.Instance().OrderTemp_Add(info.SessionId, info.UserID, info.ProductId, info.Qty, info.Price, info.SubTotal, info.Discount, info.DiscountId, info.Note, info.ShopperId, info.ProductSku, info.ProductName);
        }

        public ArrayList OrderTemp_List(Guid ShopperId)
        {
            return CBO.FillCollection(DataProvider.Instance().OrderTemp_List(ShopperId), typeof(OrderTempInfo));
        }

        /// <summary>
        /// Rows are selected by OrderId alone and mapped to the same OrderTempInfo type as cart
        /// rows, so order lines and cart rows share one shape.
        /// </summary>
        public ArrayList OrderDetails_List(int PortalId, int ModuleId, Guid OrderId)
        {
            return CBO.FillCollection(DataProvider.Instance().OrderDetails_List(OrderId), typeof(OrderTempInfo));
        }
    }

    /// <summary>
    /// CBO fills these properties by name from reader columns, so renaming one breaks its mapping
    /// from both cart and order-line readers.
    /// </summary>
    public class OrderTempInfo
    {
        public Guid ShopperId { get; set; }
        public Guid OrderItemId { get; set; }
        public string SessionId { get; set; }
        public int UserID { get; set; }
        public Guid ProductId { get; set; }
        public int Qty { get; set; }
        public decimal Price { get; set; }
        public decimal SubTotal { get; set; }
        public decimal Discount { get; set; }
        public decimal Misc { get; set; }
        public int DiscountId { get; set; }
        public DateTime DateAdded { get; set; }
        public Guid OrderDetailsId { get; set; }
        public Guid OrderId { get; set; }
        public string ProductName { get; set; }
        public double ProductPrice { get; set; }
        public string ProductSku { get; set; }
        public string Note { get; set; }
    }
}
