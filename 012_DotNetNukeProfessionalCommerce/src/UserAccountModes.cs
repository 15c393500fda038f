/*
 * Names four user account modes, each with a fixed numeric value from 0 to 3.
 */
using System.Web;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.PaymentControllers;
using DotNetNuke.Professional.Commerce.Payments;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Security.Permissions;
using Microsoft.VisualBasic;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Specifies the types of user account modes.
    /// </summary>
    public enum UserAccountModes
    {
        /// <summary>
        /// The explicit numbers keep each mode's integer value unchanged if members are reordered
        /// or added.
        /// </summary>
        Required = 0,
        Optional = 1,
        Disabled = 2,
        Automatic = 3
    }

}
