/*
 * Code-behind for the compact shopping cart. The class declares nothing of its own beyond an empty
 * Page_Load, so its server-side behaviour is whatever CartBase supplies.
 */
#region Using Directives

using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls.WebParts;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Icons;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;

using DotNetNuke.Professional.Commerce;
using DotNetNuke.Professional.Commerce.CatalogProvider;
using DotNetNuke.Professional.Commerce.Checkout;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.UI.Utilities;

#endregion

namespace DotNetNuke.Professional.Commerce
{
	/// <summary>
	/// view_mini_cart is the container for the compact shopping cart view
	/// </summary>
	public class view_mini_cart : CartBase
	{
        #region Event Handlers

        /// <summary>
        /// Performs no work on load.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {

        }
   
        #endregion

    
	}
}
