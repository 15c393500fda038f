/*
 * Lists the signed-in user's recent orders on a profile page, but only when the profile's userId
 * query value is the current user's own id. Without a userId the module shows a red error message,
 * and with another user's id it binds nothing. The list is bound straight from a data reader to
 * rptMyOrders.
 */
#region Using Directives

using System;
using System.Data;
using System.Web.UI;
using System.Web.UI.WebControls;

using DotNetNuke.Common;
using DotNetNuke.UI.Skins;
using DotNetNuke.Entities.Icons;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Security;
using DotNetNuke.Security.Roles;
using DotNetNuke.UI.Modules;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Orders;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Security;

#endregion

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// view_myorders lists the recent orders of the current user on the user profile page
    /// </summary>
    public class view_myorders : CommerceModuleBase
    {
        protected Repeater rptMyOrders;

        #region Event Handlers

        protected void Page_Load(object sender, EventArgs e)
        {
            if(this.Request.QueryString["userId"] == null)
            {
                Skin.AddModuleMessage(this, "This view can only be used on the user profile page.", DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                return;
            }
            // A non-numeric userId makes Convert.ToInt32 throw.
            int uId = Convert.ToInt32(this.Request.QueryString["userId"].ToString());
            if (uId == this.UserId)
            {
                this.BindMyOrders();
            }
        }
        private void BindMyOrders()
        {
            // Anonymous users have a negative UserId and get no list.
            if (this.UserId < 0) return;            
            try
            {
                // The 0, 20, "DESC" and "PurchaseDate" arguments set the paging and sort order of
                // this user's orders.
                using (IDataReader dr = DotNetNuke.Professional.Commerce.Data.DataProvider.Instance().Orders_ListByCustomer(-1, this.PortalId, 0, 20, "DESC", "PurchaseDate", this.UserId,-1))
                {
                    // The first result set is read once and skipped, and the repeater binds to the
                    // second.
                    dr.Read();
                    dr.NextResult();
                    this.rptMyOrders.DataSource = dr;
                    // DataBind reads the reader before the using block disposes it, so binding has
                    // to stay inside the block.
                    this.rptMyOrders.DataBind();
                }
            }
            catch
            {
            }

        }

        #endregion

    }
}
