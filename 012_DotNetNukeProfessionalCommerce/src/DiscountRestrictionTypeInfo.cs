using System;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>One restriction of a discount: 1 product, 2 required product (within dates), 3 required role.</summary>
    public class DiscountRestrictionTypeInfo
    {
        public int restrictType;
        public string objectId;
        public string objectName;
        public DateTime startDate;
        public DateTime endDate;
    }
}
