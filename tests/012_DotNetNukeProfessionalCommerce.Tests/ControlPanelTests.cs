/*
 * Drives the store's control panel as the signed-in administrator through two channels: form posts
 * to the admin handler, keyed by a numeric action, and callback posts that render or save a named
 * view. Each test makes its changes through these channels and then checks the result, either in
 * the reply text (picked apart with regular expressions) or directly in the site database through
 * SiteDatabase. Names the tests create carry the Run suffix, so repeated runs against the same
 * database do not collide on SKUs, codes or user names. The class is in the "store" collection, so
 * it shares the InstalledStore fixture with the store front tests and runs after the first-run
 * visit to the control panel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

namespace Commerce.Tests
{
    /// <summary>The control panel as the administrator: its views (through the page's callback) and its AJAX handler.</summary>
    [Collection("store")]
    public class ControlPanelTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test signs in as the administrator
        /// afresh with its own cookies.
        /// </summary>
        private readonly Store _admin;
        /// <summary>
        /// Computed once per test run from the low six digits of the tick count, with no padding.
        /// For example, ticks ending in 0045123 give "45123".
        /// </summary>
        private static readonly string Run = (DateTime.Now.Ticks % 1000000).ToString();

        /// <summary>
        /// The fixture is never stored. Taking it as a parameter makes xUnit create InstalledStore
        /// before any test here runs, so the store has already been through its first control panel
        /// visit.
        /// </summary>
        public ControlPanelTests(InstalledStore store)
        {
            _admin = Store.Open("admin", "admin123!");
        }

        /// <summary>
        /// Posts action and ModuleId, then the pairs as name/value in turn. A trailing unpaired
        /// element is dropped by the loop bound, and a pair can override action or ModuleId because
        /// the indexer assigns over existing keys. Returns the reply body, and Send leaves the
        /// visitor's Url unchanged.
        /// </summary>
        private string Admin(int action, params string[] pairs)
        {
            var form = new Dictionary<string, string> { { "action", action.ToString() }, { "ModuleId", _admin.ModuleId.ToString() } };
            for (int i = 0; i + 1 < pairs.Length; i += 2) form[pairs[i]] = pairs[i + 1];
            return _admin.Send(SiteClient.SiteUrl + "DesktopModules/DrameTra/Commerce/Handlers/adminhelper.ashx", new System.Net.Http.FormUrlEncodedContent(form));
        }

        /// <summary>Loads a control panel view through the page's callback, with posted values.</summary>
        private string View(string view, string options, params string[] pairs)
        {
            // The fields mimic the page's own callback: cbid names the control panel's callback
            // control, built from the module id; cbparam0 carries the view name; cbparam1 carries
            // the options, which the tests fill with the record id or leave empty to get a blank
            // form.
            var form = new Dictionary<string, string> { { "cbid", "dnn$ctr" + _admin.ModuleId + "$ControlPanel$cbShell" }, { "cbparam0", view }, { "cbparam1", options } };
            for (int i = 0; i + 1 < pairs.Length; i += 2) form[pairs[i]] = pairs[i + 1];
            return _admin.Send(_admin.PageUrl + "&ctl=Edit&mid=" + _admin.ModuleId, new System.Net.Http.FormUrlEncodedContent(form));
        }

        /// <summary>
        /// The default "3" is also the customer whose page the customer test opens, so calling this
        /// gives that customer at least one order.
        /// </summary>
        private string NewOrder(string userId = "3")
        {
            var order = Admin(43, "OrderId", Guid.Empty.ToString(), "Misc", "0", "UserId", userId, "Source", "PHONE", "SalesRepId", "-1", "OrderStatus", "0", "PurchaseDate", DateTime.Now.ToString(), "GrandTotal", "40");
            // A failed match yields an empty string rather than throwing, because Groups[1].Value
            // of an unsuccessful match is empty.
            return Regex.Match(order, "\"OrderId\":\"([^\"]+)\"").Groups[1].Value;
        }

        [Fact]
        public void Handlers_RefuseANonAdministrator()
        {
            // A second session signed in as an ordinary user, posting only the action with no
            // ModuleId.
            var user = Store.Open("user1", "user123!");
            var reply = user.Send(SiteClient.SiteUrl + "DesktopModules/DrameTra/Commerce/Handlers/adminhelper.ashx", new System.Net.Http.FormUrlEncodedContent(new Dictionary<string, string> { { "action", "14" } }));
            Assert.Contains("Invalid Request", reply);
            Assert.DoesNotContain("BOOK1", reply);
            // The same action run by the administrator does list BOOK1, so the refusal above comes
            // from who asks, not from the action itself.
            Assert.Contains("BOOK1", Admin(14));
        }

        [Fact]
        public void Products_AddEditDeleteAndADuplicateSkuIsRefused()
        {
            var sku = "NEW" + Run;
            var saved = View("admin_products_edit", "", "action", "save", "ProductId", Guid.Empty.ToString(), "ProductSKU", sku, "ProductName", "New Lamp", "Price", "12.50", "ProductGroupId", "1", "Active", "true", "Visible", "true");
            var id = Regex.Match(saved, "\"ProductId\":\"([^\"]+)\"").Groups[1].Value;
            Assert.Equal("New Lamp", SiteDatabase.Scalar("SELECT ProductName FROM Commerce_Products WHERE ProductId = @p0", id));
            Assert.Contains(sku, Admin(14));
            // Second save with the same SKU. The count below proves it added no row.
            View("admin_products_edit", "", "action", "save", "ProductId", Guid.Empty.ToString(), "ProductSKU", sku, "ProductName", "Second Lamp", "Price", "1");
            Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Commerce_Products WHERE ProductSKU = @p0", sku)));
            // Sending the id both as options and as ProductId saves over the existing row instead
            // of adding one.
            View("admin_products_edit", id, "action", "save", "ProductId", id, "ProductSKU", sku, "ProductName", "Brass Lamp", "Price", "14.00");
            Assert.Equal(14.00m, Convert.ToDecimal(SiteDatabase.Scalar("SELECT Price FROM Commerce_Products WHERE ProductId = @p0", id)));
            Assert.Contains("Brass Lamp", View("admin_products_edit", id));
            // The handler answers the literal text "true", and the row stays in the table with
            // Deleted set to 1.
            Assert.Equal("true", Admin(16, "ProductId", id));
            Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT Deleted FROM Commerce_Products WHERE ProductId = @p0", id)));
        }

        [Fact]
        public void Products_TheFormAsShownSavesEditedPricesItsGroupAndAnUntickedBox()
        {
            var sku = "FORM" + Run;
            var id = Regex.Match(View("admin_products_edit", "", "action", "save", "ProductId", Guid.Empty.ToString(), "ProductSKU", sku, "ProductName", "Form Lamp", "Price", "1234.50", "ShipFee", "2.5", "ProductGroupId", "2", "Active", "true"), "\"ProductId\":\"([^\"]+)\"").Groups[1].Value;
            // Reloads the edit form to take the values exactly as rendered, so the save below
            // covers the round trip of the displayed number formats.
            var form = View("admin_products_edit", id);
            var price = Regex.Match(form, "name=\"Price\" value=\"([^\"]*)\"").Groups[1].Value;
            var fee = Regex.Match(form, "name=\"ShipFee\" value=\"([^\"]*)\"").Groups[1].Value;
            // The lazy .*? takes the first option marked selected after the group select's name;
            // -? allows a negative option value.
            var group = Regex.Match(form, "name=\"ProductGroupId\">.*?<option value=\"(-?\\d+)\" selected=\"selected\">").Groups[1].Value;
            // Edits the shown text in place. A price shown as "1234.50" becomes "1300.00", or
            // "1,300.00" if shown with a separator. A fee shown as "2.50" becomes "3.70". Either
            // way the stored values must come back as 1300.00 and 3.70, and Active "false" stands
            // for the unticked box.
            var saved = View("admin_products_edit", id, "action", "save", "ProductId", id, "ProductSKU", sku, "ProductName", "Form Lamp", "Price", price.Replace("234.50", "300.00"), "ShipFee", fee.Replace("2.5", "3.7"), "ProductGroupId", group, "Active", "false");
            // That text in the reply would mean the save request ended in an aborted thread.
            Assert.DoesNotContain("Thread was being aborted", saved);
            var row = SiteDatabase.Rows("SELECT Price, ShipFee, ProductGroupId, Active FROM Commerce_Products WHERE ProductId = @p0", id)[0];
            Assert.Equal(1300.00m, Convert.ToDecimal(row["Price"]));
            Assert.Equal(3.70m, Convert.ToDecimal(row["ShipFee"]));
            Assert.Equal(2, Convert.ToInt32(row["ProductGroupId"]));
            Assert.False(Convert.ToBoolean(row["Active"]));
        }

        [Fact]
        public void Products_GroupsPropertiesAndLists()
        {
            Assert.Contains("Garden " + Run, Admin(71, "ProductGroupId", "-1", "GroupName", "Garden " + Run));
            // A fresh owner key per run, so the list below holds only these two properties.
            var owner = Guid.NewGuid().ToString();
            Admin(7, "PropertyName", "Colour" + Run, "Label", "Colour", "ObjectType", "0", "ObjectOwnerKey", owner, "DataType", "text", "IsRequired", "false", "IsEnabled", "true", "ValidationExpression", "", "DefaultValue", "red");
            Admin(7, "PropertyName", "Size" + Run, "Label", "Size", "ObjectType", "0", "ObjectOwnerKey", owner, "DataType", "text", "IsRequired", "false", "IsEnabled", "true", "ValidationExpression", "", "DefaultValue", "");
            var list = Admin(9, "ObjectType", "0", "ObjectOwnerKey", owner);
            // The patterns rely on the field order of the list's JSON. If it changes, the ids come
            // back empty and the later calls act on nothing.
            var colour = Regex.Match(list, "\"PropertyDefId\":(\\d+),\"PortalId\":0,\"ObjectType\":0,\"ObjectOwnerKey\":\"[^\"]*\",\"PropertyName\":\"Colour" + Run).Groups[1].Value;
            var size = Regex.Match(list, "\"PropertyDefId\":(\\d+),\"PortalId\":0,\"ObjectType\":0,\"ObjectOwnerKey\":\"[^\"]*\",\"PropertyName\":\"Size" + Run).Groups[1].Value;
            // Each entry is "id|number^": Size gets 1 and Colour 2. The check below expects the
            // lower number to give the lower SortPriority.
            Admin(10, "props", size + "|1^" + colour + "|2^");
            Assert.True(Convert.ToInt32(SiteDatabase.Scalar("SELECT SortPriority FROM Commerce_Properties WHERE PropertyDefId = @p0", size)) < Convert.ToInt32(SiteDatabase.Scalar("SELECT SortPriority FROM Commerce_Properties WHERE PropertyDefId = @p0", colour)));
            Admin(8, "PropertyDefId", colour);
            Admin(8, "PropertyDefId", size);
            Assert.DoesNotContain("Colour" + Run, Admin(9, "ObjectType", "0", "ObjectOwnerKey", owner));
            // Only checks that the reply is a JSON array.
            Assert.StartsWith("[", Admin(11));
        }

        [Fact]
        public void Products_FilesAreListedAndDeleted()
        {
            // Built like a browser upload: a title field and a three-byte file under the field
            // name tmpUpload.
            var upload = new System.Net.Http.MultipartFormDataContent();
            upload.Add(new System.Net.Http.StringContent("Manual"), "title");
            upload.Add(new System.Net.Http.ByteArrayContent(new byte[] { 1, 2, 3 }), "tmpUpload", "manual.bin");
            // The upload handler's whole reply body is taken as the new file's id.
            var fileId = _admin.Send(SiteClient.SiteUrl + "DesktopModules/DrameTra/Commerce/Handlers/up.ashx?ModuleId=" + _admin.ModuleId + "&prod=33333333-3333-3333-3333-333333333333", upload);
            Assert.Contains(fileId, Admin(33, "prod", "33333333-3333-3333-3333-333333333333"));
            Admin(34, "fid", fileId);
            Assert.DoesNotContain(fileId, Admin(33, "prod", "33333333-3333-3333-3333-333333333333"));
        }

        [Fact]
        public void Discounts_AddEditDuplicateCodeAndRestrictions()
        {
            var code = "SPRING" + Run;
            // A DiscountId of -1 with empty dates. The reply's JSON carries the numeric id of the
            // saved discount.
            var saved = View("admin_discounts_edit", "", "action", "save", "DiscountId", "-1", "DiscountCode", code, "Description", "Spring sale", "DiscountPercent", "15", "StartDate", "", "EndDate", "", "Active", "true");
            var id = Regex.Match(saved, "\"DiscountId\":(\\d+)").Groups[1].Value;
            Assert.Equal("Spring sale", SiteDatabase.Scalar("SELECT Description FROM Commerce_Discounts WHERE DiscountId = @p0", id));
            // The refusal comes back as message text in the reply, not as JSON.
            Assert.Contains("This discount code is already in use.", View("admin_discounts_edit", "", "action", "save", "DiscountId", "-1", "DiscountCode", code, "Description", "Copy", "DiscountPercent", "5", "StartDate", "", "EndDate", ""));
            // One restriction of each type: 1 with a product, 2 with a qualifying product and date
            // window, 3 with a role. The sum over the three tables below expects exactly one row
            // each.
            View("admin_discounts_edit", id, "action", "restrictsave", "DiscountId", id, "restricttype", "1", "productid", "11111111-1111-1111-1111-111111111111");
            View("admin_discounts_edit", id, "action", "restrictsave", "DiscountId", id, "restricttype", "2", "productid", "22222222-2222-2222-2222-222222222222", "qualstart", "2020-01-01", "qualend", "2030-01-01");
            View("admin_discounts_edit", id, "action", "restrictsave", "DiscountId", id, "restricttype", "3", "roleid", "1");
            Assert.Equal(3L, Convert.ToInt64(SiteDatabase.Scalar("SELECT (SELECT COUNT(*) FROM Commerce_DiscountProducts WHERE DiscountId = @p0) + (SELECT COUNT(*) FROM Commerce_DiscountReqProducts WHERE DiscountId = @p0) + (SELECT COUNT(*) FROM Commerce_DiscountReqRoles WHERE DiscountId = @p0)", id)));
            // "3|1" mirrors the type 3 and role 1 posted above, so only the role table is checked
            // afterwards.
            View("admin_discounts_edit", id, "action", "restrictdelete", "DiscountId", id, "restrictid", "3|1");
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Commerce_DiscountReqRoles WHERE DiscountId = @p0", id)));
            Assert.Contains(code, Admin(50, "Search", "SPRING"));
            // Switches the discount to a fixed amount of 10 with month/day/year dates.
            View("admin_discounts_edit", id, "action", "save", "DiscountId", id, "DiscountCode", code, "Description", "Spring sale", "DiscountAmount", "10", "DiscountPercent", "0", "StartDate", "03/01/2026", "EndDate", "04/30/2026");
            var form = View("admin_discounts_edit", id);
            var shown = new List<string>();
            // Collects each field's name and shown value, so the resave posts exactly what the
            // form displays.
            foreach (var name in new[] { "DiscountAmount", "StartDate", "EndDate" }) shown.AddRange(new[] { name, Regex.Match(form, "name=\"" + name + "\" value=\"([^\"]*)\"").Groups[1].Value });
            var resaved = View("admin_discounts_edit", id, new[] { "action", "save", "DiscountId", id, "DiscountCode", code, "Description", "Spring sale", "DiscountPercent", "0" }.Concat(shown).ToArray());
            // The reply must be a bare JSON object with nothing written before or after it.
            Assert.StartsWith("{\"DiscountId\":" + id, resaved);
            Assert.EndsWith("}", resaved);
            // Stored dates and amount must survive the display round trip unchanged, whatever
            // format the form shows them in.
            Assert.Equal("2026-03-01 2026-04-30 10.00", (string)SiteDatabase.Scalar("SELECT CONCAT(DATE(StartDate), ' ', DATE(EndDate), ' ', ROUND(DiscountAmount, 2)) FROM Commerce_Discounts WHERE DiscountId = @p0", id));
        }

        [Fact]
        public void Orders_CreateAddRemoveItemsChangeStatusPostAndDelete()
        {
            Admin(31, "OrderStatusId", "-1", "DisplayText", "Packed " + Run);
            // The new status is found in the status list by its display text; the pattern assumes
            // that list's field order.
            var statusId = Regex.Match(Admin(30), "\"OrderStatusId\":(\\d+),\"PortalId\":0,\"ModuleId\":-?\\d+,\"DisplayText\":\"Packed " + Run).Groups[1].Value;
            Assert.NotEqual("", statusId);
            var orderId = NewOrder();
            // Two units at 20. The reply names the product, and its OrderDetailsId is kept for
            // removing the line later.
            var added = Admin(36, "OrderId", orderId, "ProductId", "11111111-1111-1111-1111-111111111111", "Price", "20", "Qty", "2", "Note", "", "OrderDetailsId", "");
            Assert.Contains("Field Guide", added);
            var itemId = Regex.Match(added, "\"OrderDetailsId\":\"([^\"]+)\"").Groups[1].Value;
            // Resaves the order with the new status, without a GrandTotal.
            Admin(43, "OrderId", orderId, "Misc", "0", "UserId", "3", "Source", "PHONE", "SalesRepId", "-1", "OrderStatus", statusId, "PurchaseDate", DateTime.Now.ToString());
            Assert.Equal(Convert.ToInt32(statusId), Convert.ToInt32(SiteDatabase.Scalar("SELECT OrderStatus FROM Commerce_Orders WHERE OrderId = @p0", orderId)));
            // The invoice number comes from the store's own row and serves as the search term
            // below.
            var invoice = (string)SiteDatabase.Scalar("SELECT InvoiceNumber FROM Commerce_Orders WHERE OrderId = @p0", orderId);
            Assert.Contains(orderId, Admin(44, "Search", invoice));
            Assert.Contains("\"OrderId\":\"" + orderId, Admin(41, "oid", orderId));
            Assert.Contains(invoice, View("admin_orders_edit", orderId));
            Admin(35, "oid", orderId);
            Admin(40, "oid", orderId, "oitemid", itemId);
            // After the line is removed, the order has no detail rows left.
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Commerce_OrderDetails WHERE OrderId = @p0", orderId)));
            // An empty query still returns this order.
            Assert.Contains(orderId, Admin(37, "query", ""));
            // Sets up deleting an order whose line points at a product deleted first: a throwaway
            // product is added to the order, then removed.
            var gone = Regex.Match(View("admin_products_edit", "", "action", "save", "ProductId", Guid.Empty.ToString(), "ProductSKU", "GONE" + Run, "ProductName", "Gone Lamp", "Price", "3"), "\"ProductId\":\"([^\"]+)\"").Groups[1].Value;
            Admin(36, "OrderId", orderId, "ProductId", gone, "Price", "3", "Qty", "1", "Note", "", "OrderDetailsId", "");
            Admin(16, "ProductId", gone);
            Admin(42, "OrderId", orderId);
            // The order row stays, flagged IsDeleted.
            Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT IsDeleted FROM Commerce_Orders WHERE OrderId = @p0", orderId)));
            Admin(32, "OrderStatusId", statusId);
            Assert.DoesNotContain("Packed " + Run, Admin(30));
        }

        [Fact]
        public void Dashboard_ShowsRecentPurchasesCustomersSummaryPendingAndBestProducts()
        {
            // UserID -1 with a new user name. The user's id is then read from the Users table to
            // own the order.
            Admin(21, "UserID", "-1", "Username", "regular" + Run, "DisplayName", "Regular", "FirstName", "Reg", "LastName", "Ular", "Email", "regular" + Run + "@example.com");
            var orderId = NewOrder(SiteDatabase.Scalar("SELECT UserID FROM Users WHERE Username = @p0", "regular" + Run).ToString());
            // This product's name, Planner Download, is what the dashboard must show among recent
            // purchases.
            Admin(36, "OrderId", orderId, "ProductId", "22222222-2222-2222-2222-222222222222", "Price", "15", "Qty", "1", "Note", "", "OrderDetailsId", "");
            var dashboard = View("admin_dashboard", "");
            Assert.Contains("Planner Download", dashboard);
            Assert.Contains("Days pending", dashboard);
            Assert.Contains("Today", dashboard);
            Assert.Contains("regular" + Run + "@example.com", dashboard);
        }

        [Fact]
        public void Customers_SearchViewWithRolesAndOrdersAndCreate()
        {
            // A partial search term matches user1 in the JSON reply.
            Assert.Contains("\"Username\":\"user1\"", Admin(20, "Search", "user"));
            // Gives customer 3 an order, so the customer view renders an invoice cell with the
            // apInvoice class.
            NewOrder();
            var view = View("admin_customers_view", "3");
            Assert.Contains("Registered Users", view);
            Assert.Contains("apInvoice", view);
            Admin(21, "UserID", "-1", "Username", "clerk" + Run, "DisplayName", "Clerk", "FirstName", "Cle", "LastName", "Rk", "Email", "clerk" + Run + "@example.com");
            Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Users WHERE Username = @p0", "clerk" + Run)));
        }

        [Fact]
        public void Taxes_AddListDeleteAndTheCartTaxFollowsThem()
        {
            Assert.Contains("\"TaxQualifier\":\"OR\"", Admin(61, "TaxItemId", "-1", "TaxRate", "5", "TaxIdentifier", "1", "TaxQualifier", "OR"));
            var list = Admin(60);
            // Assumes tax identifier 1 is listed with the name "State" and that the fields come in
            // this order.
            var id = Regex.Match(list, "\"TaxItemId\":(\\d+),\"TaxIdentifier\":1,\"TaxIdentifierName\":\"State\",\"TaxQualifier\":\"OR\"").Groups[1].Value;
            Assert.DoesNotContain("\"TaxQualifier\":\"OR\"", Admin(62, "TaxItemId", id));
            // Turns on tax and shipping for the whole store. The finally block turns them off even
            // when an assertion fails, so other tests' carts stay untaxed.
            Admin(51, "CollectTax", "True", "CollectShipping", "True");
            try
            {
                var shopper = Store.Open();
                shopper.Page("action=additem&prodadd=BOOK1");
                shopper.Page("apv=account");
                // Registers the anonymous shopper through the account view, giving the cart an
                // address to tax against.
                shopper.Post(shopper.Url, new Dictionary<string, string> { { "apreg", "Continue" }, { "apreg_Username", "taxed" + Run }, { "apreg_Password", "shop123!" },
                    { "apreg_Email", "taxed" + Run + "@example.com" }, { "apreg_FirstName", "Tax" }, { "apreg_LastName", "Payer" }, { "apreg_Name", "Tax Payer" },
                    { "apreg_Street", "1 Main" }, { "apreg_City", "Seattle" }, { "apreg_Region", "WA" }, { "apreg_PostalCode", "98101" }, { "apreg_Country", "US" } });
                var cart = shopper.Service("action", "cart");
                Assert.Contains("\"Tax\":\"$1.60\"", cart);
                Assert.Contains("\"Shipping\":\"$2.50\"", cart);
                // 20.00 for BOOK1 plus 1.60 tax plus 2.50 shipping gives 24.10.
                Assert.Contains("\"GrandTotal\":\"$24.10\"", cart);
            }
            finally
            {
                Admin(51, "CollectTax", "False", "CollectShipping", "False");
            }
        }

        [Fact]
        public void Settings_SaveRefuseAnUnsupportedCurrencyAndProductSource()
        {
            var settings = View("admin_settings", "");
            Assert.Contains("<option value=\"default\" selected=\"selected\">default</option>", settings);
            Assert.Contains("<option value=\"1\" selected=\"selected\">Receipt</option>", settings);
            Assert.Matches("value=\"Bank Transfer\"\\s+checked", settings);
            // After the refused save with JPY, the stored payment options read "BANK TRANSFER;".
            Assert.Contains("Unsupported Currency", Admin(51, "Currency", "JPY", "PaymentOptions", "Visa;BANK TRANSFER;"));
            Assert.Equal("BANK TRANSFER;", SiteDatabase.Scalar("SELECT SettingValue FROM Commerce_Settings WHERE SettingName = 'PaymentOptions'"));
            // Kept so the test can put the checkout tab back after saving 999.
            var checkout = SiteDatabase.Scalar("SELECT SettingValue FROM Commerce_Settings WHERE SettingName = 'CheckoutTabId'").ToString();
            Assert.Contains("success", Admin(51, "Currency", "USD", "PaymentOptions", "Visa;BANK TRANSFER;OTHER;PO;PayPal;", "CheckoutTabId", "999"));
            Assert.Equal("999", SiteDatabase.Scalar("SELECT SettingValue FROM Commerce_Settings WHERE SettingName = 'CheckoutTabId'"));
            // Posts only the checkout tab to restore the earlier value.
            Admin(51, "CheckoutTabId", checkout);
            Assert.Contains("\"ProductSKU\"", Admin(38, "source", "Commerce_Products"));
            // A source name carrying extra SQL is refused with a message.
            Assert.Contains("Invalid Source Name", Admin(38, "source", "Commerce_Products; DROP TABLE x"));
            // Sets the product source back to Commerce_Products with its SKU, name and price
            // columns; the store front source test points it at TestCatalog.
            Admin(39, "source", "Commerce_Products", "pid", "ProductSKU", "pn", "ProductName", "pp", "Price");
            Assert.Equal("Commerce_Products", SiteDatabase.Scalar("SELECT SettingValue FROM Commerce_Settings WHERE SettingName = 'PDSSource'"));
        }

        [Fact]
        public void SendEmail_SendsTheOrderMailToTheCustomer()
        {
            var orderId = NewOrder();
            Assert.Contains("success", Admin(80, "OrderId", orderId));
            // Exactly one successful email-sent entry is logged for the order.
            Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Commerce_OrderPostLog WHERE OrderId = @p0 AND ActionName = 'Email Sent' AND Status = 1", orderId)));
        }
    }
}
