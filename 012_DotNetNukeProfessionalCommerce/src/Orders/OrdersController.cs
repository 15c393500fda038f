/*
 * Reads and writes orders and their lines through the data provider. Orders are filled straight
 * from readers. Lines go through FillDetails, which also parses each line's stored XML and
 * attaches its product. OrderDetails_ListAsJson turns those lines into a JSON array with money in
 * the store's currency, while Orders_ListAsJSON serializes whole orders by reflection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Xml;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce.Orders
{
    public class OrdersController
    {
        public OrderInfo Order_Get(int ModuleId, int PortalId, Guid OrderId)
        {
            return (OrderInfo)CBO.FillObject(DataProvider.Instance().Orders_Get(ModuleId, PortalId, OrderId), typeof(OrderInfo));
        }

        public OrderInfo Order_GetByInvoice(int ModuleId, int PortalId, string InvoiceNumber, int UserId)
        {
            return (OrderInfo)CBO.FillObject(DataProvider.Instance().Orders_GetByInvoice(ModuleId, PortalId, InvoiceNumber, UserId), typeof(OrderInfo));
        }

        public Guid Order_Save(OrderInfo o)
        {
            return DataProvider.Instance().Order_Save(o.OrderId, o.InvoiceNumber, o.ModuleId, o.PortalId, o.UserId, o.PurchaseDate, o.PaymentMethod, o.PaymentRef, o.PaymentCustom1, o.PaymentCustom2, o.SubTotal, o.Tax, o.Disc, o.Misc, o.Shipping, o.GrandTotal, o.OrderNote, o.OrderStatus, o.CustomerName, o.Source, o.SalesRepId, o.DatePaid, o.IsPaid, o.CustomerId, o.DiscountId, o.ShippingAddress, o.BillingAddress, o.IsDeleted);
        }

        /// <summary>Moves the shopper's cart lines into the order.</summary>
        public void Order_TransferFromTemp(Guid ShopperId, int UserId, Guid OrderId)
        {
            DataProvider.Instance().Order_MoveDetails(ShopperId, UserId, OrderId);
        }

        public List<OrderDetailsInfo> OrderDetails_List(int PortalId, Guid OrderId)
        {
            List<OrderDetailsInfo> list = new List<OrderDetailsInfo>();
            // The loop calls Read itself, and FillDetails works on the current row. The using
            // block disposes the reader even if a line fails to parse.
            using (IDataReader dr = DataProvider.Instance().OrderDetails_List(OrderId))
            {
                while (dr.Read())
                {
                    list.Add(FillDetails(dr, PortalId));
                }
            }
            return list;
        }

        public OrderDetailsInfo OrderDetails_Get(int PortalId, Guid OrderId, Guid OrderDetailsId)
        {
            using (IDataReader dr = DataProvider.Instance().OrderDetails_Get(OrderDetailsId, OrderId))
            {
                // Returns null when no row matches the line id within that order.
                return dr.Read() ? FillDetails(dr, PortalId) : null;
            }
        }

        public Guid OrderDetails_Save(OrderDetailsInfo od)
        {
            // A line without item data is saved with an empty string; otherwise its XML document
            // is stored as its outer XML text.
            return DataProvider.Instance().OrderDetails_Save(od.OrderId, od.OrderDetailsId, od.ProductId, od.Price, od.Qty, od.Disc, od.Misc, od.SubTotal, od.Note, od.OrderItemData == null ? string.Empty : od.OrderItemData.OuterXml);
        }

        public string OrderDetails_ListAsJson(int PortalId, Guid OrderId)
        {
            // Settings are read for the portal with module -1; the currency they give formats each
            // amount below.
            CommerceSettings settings = new CommerceSettings(PortalId, -1);
            StringBuilder sb = new StringBuilder("[");
            foreach (OrderDetailsInfo od in OrderDetails_List(PortalId, OrderId))
            {
                // The builder starts as "[" (length 1), so a comma goes before every object except
                // the first, and an order with no lines gives "[]".
                if (sb.Length > 1) sb.Append(",");
                sb.Append("{");
                sb.Append(JSON.Pair("OrderDetailsId", od.OrderDetailsId.ToString()) + ",");
                sb.Append(JSON.Pair("OrderId", od.OrderId.ToString()) + ",");
                sb.Append(JSON.Pair("ProductId", od.ProductId.ToString()) + ",");
                sb.Append(JSON.Pair("ProductName", od.ProductName) + ",");
                sb.Append(JSON.Pair("ProductSKU", od.ProductSKU) + ",");
                // Qty is written raw, as a JSON number, while the money fields below are quoted
                // formatted text.
                sb.Append(JSON.Pair("Qty", od.Qty.ToString(), true) + ",");
                sb.Append(JSON.Pair("Price", Format.FormatMoney(od.Price, settings.Currency)) + ",");
                sb.Append(JSON.Pair("Disc", Format.FormatMoney(od.Disc, settings.Currency)) + ",");
                sb.Append(JSON.Pair("SubTotal", Format.FormatMoney(od.SubTotal, settings.Currency)) + ",");
                sb.Append(JSON.Pair("Note", od.Note));
                sb.Append("}");
            }
            return sb.Append("]").ToString();
        }

        public string Orders_ListAsJSON(int ModuleId, int PortalId, int PageIndex, int PageSize, string Sort, string SortColumn, string Search, int Status, string Currency)
        {
            // The currency is passed on, so decimal fields are formatted as money. Serializing
            // reads every property of each order, so each order's OrderDetails list and both
            // address objects are loaded while the JSON is built.
            return JSON.ConvertFromListToJSON(CBO.FillCollection<OrderInfo>(DataProvider.Instance().Orders_List(ModuleId, PortalId, PageIndex, PageSize, Sort, SortColumn, Search, Status)), Currency);
        }

        public List<OrderInfo> OrdersSearch(int PortalId, int RowIndex, int MaxRows, string SortColumn, string SortDirection, string Query, int PaidOnly)
        {
            return CBO.FillCollection<OrderInfo>(DataProvider.Instance().Orders_Search(PortalId, RowIndex, MaxRows, SortColumn, SortDirection, Query, PaidOnly));
        }

        private static OrderDetailsInfo FillDetails(IDataReader dr, int PortalId)
        {
            // The reader is already on the row. This fills the scalar columns, while the calling
            // method advances and disposes the reader.
            OrderDetailsInfo od = (OrderDetailsInfo)CBO.FillObject(dr, typeof(OrderDetailsInfo), false);
            string data = Convert.ToString(dr["OrderData"]);
            // An empty OrderData column leaves OrderItemData null. Non-empty text that is not
            // valid XML makes LoadXml throw, which stops the whole list.
            if (!string.IsNullOrEmpty(data))
            {
                od.OrderItemData = new XmlDocument();
                od.OrderItemData.LoadXml(data);
            }
            // One product lookup per line, so n lines cost n product queries after the line query.
            od.ProductInfo = new ProductController().Product_Get(PortalId, -1, od.ProductId);
            return od;
        }
    }
}
