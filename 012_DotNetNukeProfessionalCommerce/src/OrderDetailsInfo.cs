using System;
using System.Xml;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// OrderItemInfo makes it much cleaner to reference Order Line Items
    /// </summary>
    /// <remarks>
    /// OrderDetailsId and OrderItemId are the same thing. Both exist to make it easy to
    /// reference the line items in an order you just pulled up from the database
    /// </remarks>
    public class OrderDetailsInfo
    {
        public Guid OrderDetailsId { get; set; }
        public Guid OrderItemId
        {
            get
            {
                return OrderDetailsId;
            }
        }

        public Guid OrderId { get; set; }
        public Guid ProductId { get; set; }
        public int Qty { get; set; }
        public decimal Price { get; set; }
        public decimal SubTotal { get; set; }
        public decimal Disc { get; set; }
        public decimal Discount
        {
            get
            {
                return Disc;
            }
        }
        public decimal Misc { get; set; }
        public int DiscountId { get; set; }

        public string Note { get; set; }

        public ProductInfo ProductInfo { get; set; }

        public string ProductName { get; set; }
        public string ProductSKU { get; set; }

        public XmlDocument OrderItemData { get; set; }
        
        public OrderDetailsInfo()
        {
            XmlDocument d = new XmlDocument();
            d.LoadXml("<orderitemdata><properties></properties><custom></custom></orderitemdata>");
            OrderItemData = d;
        }
    }
}
