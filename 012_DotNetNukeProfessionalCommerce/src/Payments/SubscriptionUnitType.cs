using System.Web;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.PaymentControllers;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce.Payments
{   
    /// <summary>
    /// Specifies the units to use for subscription time periods. (i.e. month or days)
    /// </summary>
    public enum SubscriptionUnitType
    {
        /// <summary>
        /// Lower-case names, so ToString and Enum.Parse without ignoring case give "days" and
        /// "months" exactly.
        /// </summary>
        days,
        months
    }

}
