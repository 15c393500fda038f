/*
 * Fills in a store's starting state for a portal and module. It reads the saved settings once and
 * writes each default whose key has no value or an empty one. It seeds four order statuses only
 * when the module has none, so calling it again leaves existing values alone.
 */
using System.Collections;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Professional.Commerce.Data;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// The store's first-run setup: the settings a new store starts with (where none is saved yet)
    /// and its order statuses. The store's page becomes its checkout page.
    /// </summary>
    public class PurchaseConfig
    {
        public void PurchaseInit(int PortalId, int ModuleId)
        {
            Hashtable current = CommerceSettingsController.GetSettings(PortalId, ModuleId);
            PortalInfo portal = new PortalController().GetPortal(PortalId);
            PortalSettings page = PortalController.GetCurrentPortalSettings();
            // The sender address is the portal's e-mail, or empty when the portal is not found.
            // The checkout page is the active tab's id, or "-1" when there is no current page or
            // tab.
            string[,] defaults =
            {
                { "OrderSeed", "0" },
                { "Theme", "default" },
                { "Currency", "USD" },
                { "DateFormat", "MM/dd/yyyy" },
                { "TimeFormat", "hh:mm tt" },
                { "PaymentOptions", "Bank Transfer;Other;PO" },
                { "Sources", "Web,Phone,Email" },
                { "FromEmail", portal == null ? string.Empty : portal.Email },
                { "CollectTax", "False" },
                { "CollectShipping", "False" },
                { "CheckoutTabId", page == null || page.ActiveTab == null ? "-1" : page.ActiveTab.TabID.ToString() }
            };
            for (int i = 0; i < defaults.GetLength(0); i++)
            {
                // Checks use the table read at the start. A saved Currency of "EUR" stays, while a
                // missing or empty Theme becomes "default".
                if (string.IsNullOrEmpty(System.Convert.ToString(current[defaults[i, 0]])))
                {
                    CommerceSettingsController.Update(defaults[i, 0], defaults[i, 1], PortalId, ModuleId);
                }
            }
            if (new OrderStatusController().OrderStatus_List(PortalId, ModuleId).Count == 0)
            {
                foreach (string status in new[] { "Pending", "Processing", "Shipped", "Complete" })
                {
                    // The statuses are saved with id -1, in the listed order.
                    DataProvider.Instance().OrderStatus_Save(PortalId, ModuleId, -1, status);
                }
            }
        }
    }
}
