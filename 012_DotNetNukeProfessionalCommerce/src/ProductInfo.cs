/*
 * Carries one product's fields between the data layer, CBO mapping and JSON output, and CBO fills
 * properties by name from reader columns. The constructor sets a new product as active, visible
 * and not deleted, with zero prices and portal and module set to -1. ProductId stays Guid.Empty
 * until it is set, which is also how Product_GetFromSource marks external products.
 */
using System;

namespace DotNetNuke.Professional.Commerce
{
    public class ProductInfo
    {
        public Guid ProductId { get; set; }
        public int PortalId { get; set; }
        public int ModuleId { get; set; }
        public int ProductGroupId { get; set; }
        public string ProductSKU { get; set; }
        public string ProductName { get; set; }
        public string ProductDescription { get; set; }
        public decimal Price { get; set; }
        public decimal Cost { get; set; }
        public decimal Retail { get; set; }
        /// <summary>
        /// SortOrder, Deleted, DateAdded and DateUpdated are not sent by Product_Save, so they only
        /// arrive through reads; sort changes go through Product_ChangeSort.
        /// </summary>
        public int SortOrder { get; set; }
        public bool Active { get; set; }
        public bool Deleted { get; set; }
        public DateTime DateAdded { get; set; }
        public DateTime DateUpdated { get; set; }
        public string AddToRoles { get; set; }
        public int SendEmailTemplate { get; set; }
        public string CustomAction { get; set; }
        public bool Taxable { get; set; }
        public decimal ShipFee { get; set; }
        public int ProductType { get; set; }
        public bool RequireShipAddress { get; set; }
        public bool Visible { get; set; }
        public string AllowedRoles { get; set; }
        public string Agreements { get; set; }
        public string PostOrderInstructions { get; set; }
        public bool InstructionsEnabled { get; set; }
        public string ProductDetailPage { get; set; }
        /// <summary>
        /// RecLength, RecInterval and RecOccurances are saved together by Product_Save, in that
        /// order, after ProductDetailPage.
        /// </summary>
        public int RecLength { get; set; }
        public string RecInterval { get; set; }
        public int RecOccurances { get; set; }

        public ProductInfo()
        {
            PortalId = -1;
            ModuleId = -1;
            Price = 0;
            Cost = 0;
            Retail = 0;
            Visible = true;
            Active = true;
            Deleted = false;
        }
    }
}
