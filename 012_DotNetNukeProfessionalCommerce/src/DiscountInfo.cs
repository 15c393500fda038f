/*
 * Holds one discount's settings and usage counters, filled by DiscountController from data rows or
 * through CBO mapping. The constructor describes an unsaved, active discount with id -1, an open
 * date range from 1900 to 9999, no amount or percent, and one use per user and one in total.
 * Discount_Qualify treats a TotalMaxUsage of 0 or less as unlimited.
 */
using System;

namespace DotNetNuke.Professional.Commerce
{
    public class DiscountInfo
    {
        public int DiscountId { get; set; }
        public int PortalId { get; set; }
        public int ModuleId { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public string Description { get; set; }
        public decimal DiscountAmount { get; set; }
        public decimal DiscountPercent { get; set; }
        public int UserMaxUsage { get; set; }
        public int TotalMaxUsage { get; set; }
        public bool Active { get; set; }
        public int Restriction { get; set; }
        public string DiscountCode { get; set; }
        /// <summary>
        /// Semicolon-terminated id list, for example "A;B;", filled only by CheckForDiscount, as is
        /// RequiresProducts.
        /// </summary>
        public string AppliesToProducts { get; set; }
        public string RequiresProducts { get; set; }
        public string RequiresRoles { get; set; }
        public bool DiscountCodeRequired { get; set; }
        public int TotalUsageCount { get; set; }

        public DiscountInfo()
        {
            this.DiscountId = -1;
            this.StartDate = new DateTime(1900, 1, 1);
            this.EndDate = new DateTime(9999, 12, 31);
            this.PortalId = -1;
            this.ModuleId = -1;
            this.DiscountAmount = 0;
            this.DiscountPercent = 0;
            this.UserMaxUsage = 1;
            this.TotalMaxUsage = 1;
            this.Active = true;
        }
    }



}
