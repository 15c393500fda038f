using System.Web;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.PaymentControllers;
using DotNetNuke.Security.Permissions;
using Microsoft.VisualBasic;

namespace DotNetNuke.Professional.Commerce.Utilities
{
    /// <summary>
    /// Specifies possible country values.  Coutnry code is the 2 digit web country
    /// code, countryname is the english country name.
    /// </summary>
    public enum CountryValueOptions
    {
        /// <summary>
        /// CountryCode is 0, so it is the default when no option is given in an unset field.
        /// </summary>
        CountryCode = 0,
        CountryName = 1
    }
}
