/*
 * Runs the post-purchase steps for a stored order. It loads the order and walks its lines in
 * order, looking up each line's product. It then applies that product's role, e-mail and
 * custom-action settings, in that sequence. Lines whose product cannot be found are passed over,
 * and an order that cannot be found ends the call with nothing done.
 */
using System;
using System.Web.Compilation;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Security.Roles;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce.Orders
{
    /// <summary>
    /// What follows a placed order, for each product bought: the customer joins the product's roles,
    /// gets the product's e-mail, and the product's custom action (an IOrderAction) runs. Each step
    /// is written to the order's post log.
    /// </summary>
    public class OrderActions
    {
        public static void PostOrder(int PortalId, int ModuleId, Guid OrderId, Guid ShopperId)
        {
            OrderInfo order = new OrdersController().Order_Get(ModuleId, PortalId, OrderId);
            if (order == null)
            {
                return;
            }
            CommerceSettings settings = new CommerceSettings(PortalId, ModuleId);
            ProductController products = new ProductController();
            foreach (OrderDetailsInfo od in order.OrderDetails)
            {
                ProductInfo p = products.Product_Get(PortalId, -1, od.ProductId);
                if (p == null)
                {
                    continue;
                }
                // Roles are added only when the order's CustomerId is positive. Entries may be
                // split by ';' or ','. For "3;5,,x", roles 3 and 5 are added, and "x" is skipped
                // because it is not a number.
                if (!string.IsNullOrEmpty(p.AddToRoles) && order.CustomerId > 0)
                {
                    RoleController roles = new RoleController();
                    foreach (string role in p.AddToRoles.Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        int roleId;
                        if (int.TryParse(role, out roleId) && roleId >= 0)
                        {
                            roles.AddUserRole(PortalId, order.CustomerId, roleId, Null.NullDate);
                        }
                    }
                    // The log keeps the whole AddToRoles text with status 1, even when some
                    // entries were skipped.
                    DataProvider.Instance().OrderLog_Save(OrderId, ShopperId, ActionTypes.AddUserToRoles, 1, p.AddToRoles);
                }
                // Needs both a template number above zero and a configured sender address; this
                // step writes no log entry here.
                if (p.SendEmailTemplate > 0 && !string.IsNullOrEmpty(settings.FromEmail))
                {
                    Email.SendOrderNotification(PortalId, ShopperId, ModuleId, settings.FromEmail, OrderId, order.CustomerId, p.SendEmailTemplate);
                }
                if (!string.IsNullOrEmpty(p.CustomAction))
                {
                    try
                    {
                        // The type name is resolved ignoring case and throws if not found. That
                        // error, a type that does not implement IOrderAction, or an error inside
                        // the action is logged with status 2 and the message, and the loop moves
                        // to the next line. Only this step is wrapped; an exception from the role
                        // or e-mail steps leaves the remaining lines unprocessed.
                        Type t = BuildManager.GetType(p.CustomAction, true, true);
                        ((IOrderAction)Activator.CreateInstance(t)).ProcessOrderAction(ModuleId, PortalId, OrderId);
                        DataProvider.Instance().OrderLog_Save(OrderId, ShopperId, ActionTypes.ProcessCustomAction, 1, p.CustomAction);
                    }
                    catch (Exception ex)
                    {
                        DataProvider.Instance().OrderLog_Save(OrderId, ShopperId, ActionTypes.ProcessCustomAction, 2, ex.Message);
                    }
                }
            }
        }
    }
}
