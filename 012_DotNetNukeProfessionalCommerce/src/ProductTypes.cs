using System.Web;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Security.Permissions;
using Microsoft.VisualBasic;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// An enumeration containing the available product types.
    /// </summary>
    public enum ProductTypes
    {
        /// <summary>
        /// Without explicit values, members number from 0 in order, so reordering changes stored
        /// numbers.
        /// </summary>
        Product,
        Service, // an example of a service might be personal training... 
        Subscription, // a subscription might be used for a specific product for a certain time...
        Other // Other is used in more complex scenarios...
    }


}
