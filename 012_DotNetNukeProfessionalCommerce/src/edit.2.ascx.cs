/*
 * Prepares the data for an order edit screen. Page_Load turns the Params string into an order id,
 * then fills public string fields with HTML option lists for order sources, sales reps, statuses
 * and products, serializes the order to JSON and binds the order's log entries to a repeater. An
 * empty or missing Params means a new order. GetStatus maps a numeric status to display markup.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;
using DotNetNuke.Web.UI;
using DotNetNuke.Security;
using DotNetNuke.Security.Roles;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Orders;
using DotNetNuke.Entities.Portals;
using DotNetNuke.UI.WebControls;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Entities.Users;
using System.Data;
using DotNetNuke.Entities.Urls;

namespace DotNetNuke.Professional.Commerce
{
    public class admin_orders_edit : DotNetNuke.Professional.Commerce.CommerceControlPanelBase
    {
        /// <summary>
        /// Guid.Empty unless Params holds a GUID; BindOrder treats Guid.Empty as a new order.
        /// </summary>
        public Guid OrderId;
        public string SalesReps = string.Empty;
        public string OrderSources = string.Empty;
        public string OrderStatuses = string.Empty;
        public string Products = string.Empty;
        /// <summary>
        /// Stays an empty string when Order_Get finds no order, because BindOrder only serializes a
        /// non-null order.
        /// </summary>
        public string Order = string.Empty;

        protected System.Web.UI.WebControls.Repeater rptPostLog;

        protected void Page_Load(object sender, System.EventArgs e)
        {
            // new Guid throws FormatException when Params is not a GUID string, so a malformed
            // value stops the page load.
            if (!string.IsNullOrEmpty(Params))
                OrderId = new Guid(Params);

            BindSources();
            BindSalesReps();
            BindStatus();
            BindOrder();
            BindProducts();
        }

        private void BindOrder()
        {
            OrderInfo order = null;
            OrdersController obj = new OrdersController();

            if (OrderId != Guid.Empty)
            {
                order = obj.Order_Get(ModuleId, PortalId, OrderId);
            }
            else
            {
                // A new order starts with an empty id and the current time as purchase date, so
                // the client gets a complete object to edit.
                order = new OrderInfo();
                order.OrderId = Guid.Empty;
                order.PurchaseDate = DateTime.Now;
            }

            if (order != null)
                Order = JSON.ConvertFromObjectToJSON(order, Settings.Currency);

            // Runs even for a new order, and then queries the log with Guid.Empty.
            rptPostLog.DataSource = DataProvider.Instance().OrderLog_List(OrderId);
            rptPostLog.DataBind();
        }

        private void BindSources()
        {
            // The leading blank option with value -1 stands for no source selected; BindSalesReps
            // and BindStatus use the same convention.
            OrderSources = "<option value=\"-1\"></option>";
            if (!string.IsNullOrEmpty(Settings.Sources))
            { 
                // Sources is a comma-separated setting. For example "web, Phone" yields option
                // values WEB and PHONE with texts web and Phone, since the value is upper-cased
                // and trimmed while the text is only trimmed.
                string[] Sources = Settings.Sources.Split(Convert.ToChar(","));
                for (int i = 0; i <= Sources.GetUpperBound(0); i++)
                {
                    OrderSources += "<option value=\"" + HttpUtility.HtmlAttributeEncode(Sources[i].ToUpper().Trim()) + "\">" + HttpUtility.HtmlEncode(Sources[i].Trim()) + "</option>";
                }
            }
        }

        private void BindSalesReps()
        {
            RoleController obj = new RoleController();
            SalesReps = "<option value=\"-1\"></option>";
            // Settings.SalesReps names a role, and every user in that role becomes an option keyed
            // by UserID; with no role set only the blank option remains.
            if (!string.IsNullOrEmpty(Settings.SalesReps))
            {
                foreach (UserInfo user in obj.GetUsersByRoleName(PortalId, Settings.SalesReps))
                {
                    SalesReps += "<option value=\"" + user.UserID + "\">" + HttpUtility.HtmlEncode(user.DisplayName) + "</option>";
                }
            }
        }

        private void BindStatus()
        {
            // load statuses
            OrderStatuses = "<option value=\"-1\"></option>";
            // The using block disposes the reader even if reading a row throws.
            using (IDataReader dr = DataProvider.Instance().OrderStatus_List(PortalId, ModuleId))
            {
                while (dr.Read())
                {
                    OrderStatuses += "<option value=\"" + HttpUtility.HtmlAttributeEncode(dr["OrderStatusId"].ToString()) + "\">" + HttpUtility.HtmlEncode(dr["DisplayText"].ToString()) + "</option>";
                }
                dr.Close();
            }
        }

        private void BindProducts()
        {
             // get all products
            using (IDataReader dr = DataProvider.Instance().Product_List(PortalId, ModuleId, true, true))
            {
                while (dr.Read())
                {
                    // Unlike the other lists, no blank leading option is added, and each row is
                    // appended to whatever Products already holds.
                    Products += "<option value=\"" + HttpUtility.HtmlAttributeEncode(dr["ProductId"].ToString()) + "\">" + HttpUtility.HtmlEncode(dr["ProductName"].ToString()) + "</option>";
                }
                dr.Close();
            }
        }

        /// <summary>
        /// Maps 1 to a check image and 2 to a stop image, each with a localized Yes or No alt text;
        /// 0 and every other value give N/A. For example GetStatus(2) returns the stop.gif tag.
        /// </summary>
        public string GetStatus(Int32 StatusId)
        {
            switch (StatusId)
            {
                case 0: 
                    return "N/A";
                case 1:
                    return "<img src=\"" + Page.ResolveUrl("~/DesktopModules/DrameTra/Commerce/images/check.gif") + "\" height=\"16\" width=\"16\" alt=\"" + GetSharedResource("[RESX:Yes]") + "\" />";
                case 2:
                    return "<img src=\"" + Page.ResolveUrl("~/DesktopModules/DrameTra/Commerce/images/stop.gif") + "\" height=\"16\" width=\"16\" alt=\"" + GetSharedResource("[RESX:No]") + "\" />";
                default:
                    return "N/A";
            }
        }
    }
}
