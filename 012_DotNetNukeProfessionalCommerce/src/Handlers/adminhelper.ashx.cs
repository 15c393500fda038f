/*
 * Serves admin-only AJAX calls for the commerce module. ProcessRequest reads a numeric "action"
 * value from the inherited Params hashtable, casts it to the Actions enum and passes control to
 * one handler method. Handlers cover settings, orders, order items, discounts, products, files,
 * custom properties, lists, users, addresses, order statuses, taxes, product groups and order
 * emails. Each handler reads its own keys from the same Params table, calls a controller scoped by
 * the inherited PortalId and ModuleId, and returns a JSON string that is built by hand or with the
 * JSON helpers. ProcessRequest writes that string as the response, and turns any exception a
 * handler lets escape into a logged failure object.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Collections;
using System.Text;
using System.Text.RegularExpressions;
using System.Data;
using System.Web.Compilation;

using DotNetNuke;
using DotNetNuke.Common;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Exceptions;

using DotNetNuke.Professional.Commerce.Orders;
using DotNetNuke.Professional.Commerce.Payments;
using DotNetNuke.Professional.Commerce.Files;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;

using DotNetNuke.Common.Lists;
namespace DotNetNuke.Professional.Commerce.Handlers {
    using Common = DotNetNuke.Professional.Commerce.Utilities.Common;
    using Entities = DotNetNuke.Entities.Users;
    using Convert = System.Convert;
    using Localization = DotNetNuke.Professional.Commerce.Utilities.Localization;

    /// <summary>
    /// Handler class. Every method reads its input from the inherited Params hashtable and the
    /// inherited PortalId, ModuleId and Settings members, and none of them keeps state of its own
    /// between calls.
    /// </summary>
    public class adminhelper : HandlerBase {

        /// <summary>
        /// The numeric values are what clients send as "action". The explicit values restart the
        /// count, so PropertySave is 7 and PropertyDelete is 8, ProductsGet is 13, OrderStatusGet
        /// is 29, DiscountList is 50 and SendEmail is 80. Inserting a member inside a run renumbers
        /// every later member up to the next explicit value, which changes what existing clients
        /// call, so new members belong at the end of a group.
        /// </summary>
        public enum Actions {
            //Shared
            None,
            //Properties
            PropertySave = 7,
            PropertyDelete,
            PropertyList,
            PropertySortSwitch,
            ListOfLists,
            //Order View
            LicensesListByInvoice,
            //Products
            ProductsGet,
            ProductsList,
            ProductsSave,
            ProductsDelete,
            //Order Details
            OrderDetailsList,
            OrderDetailsGet,
            OrderDetailsSave,
            //User Profiles
            UserSearch,
            UserCreate,
            UserGet,
            UserAddAddress,
            UserListAddresses,
            //Order Statuses 
            OrderStatusGet = 29,
            OrderStatusList,
            OrderStatusSave,
            OrderStatusDelete,
            //Product Files
            ProductFiles,
            DeleteFile,
            ProcessOrderActions,
            //Order Creation
            OrderAddItem,
            OrdersList,
            ProductSource,
            ProductSourceSave,
            OrderItemDelete,
            OrderGet,
            OrderDelete,
            OrderSave,
            OrderSearch,
            //Order Discounts
            DiscountList = 50,
            SettingsSave,
            //Tax Setup
            TaxList = 60,
            TaxSave,
            TaxDelete,
            TaxGet,
            //Product Groups
            ProductGroupList = 70,
            ProductGroupSave,
            ProductGroupDelete,
            ProductGroupGet,
            SendEmail = 80
        }


        /// <summary>
        /// Entry point for every request. It rejects invalid requests, works out the action, runs
        /// exactly one handler, and always writes a single JSON string.
        /// </summary>
        public override void ProcessRequest(HttpContext context) {

            // AdminRequired is set before the base ProcessRequest runs, so the flag is in place
            // whenever the base processing reads it.
            AdminRequired = true;
            AdminRequired = true;
            base.ProcessRequest(context);

            string ret = string.Empty;
            Actions action = Actions.None;
            // When IsValid is false no handler runs, and the reply is a failed object with the
            // message "Invalid Request".
            if (IsValid) {
                // The action key must be present and numeric. Otherwise action stays None, which
                // has no case, so the reply is the default success object and nothing is done.
                if (Params != null && Params["action"] != null && Common.IsNumeric(Params["action"])) {
                    // The enum cast does not check membership. Any integer is accepted, and one
                    // without a case, such as 0, 12 or 63, only produces the default success
                    // reply.
                    action = (Actions)System.Convert.ToInt32(Params["action"].ToString());
                }

                try {
                    // Success is assigned before the switch. Void handlers such as PropertySave,
                    // PropertyDelete, UpdateSort and OrderDelete set nothing themselves, and they
                    // rely on this value when they complete.
                    ret = "{\"result\":\"success\"}";
                    switch (action) {
                        // Properties
                        case Actions.PropertySave:
                            PropertySave();
                            break;
                        case Actions.PropertyDelete:
                            PropertyDelete();
                            break;
                        case Actions.PropertyList:
                            // The result of PropertyList goes through LocalizeControl, which
                            // resolves resource tokens in the text, and is then wrapped in square
                            // brackets to form the array.
                            ret = "[" + Localization.LocalizeControl(PropertyList()) + "]";
                            break;
                        case Actions.PropertySortSwitch:
                            UpdateSort();
                            break;
                        case Actions.ListOfLists:
                            ret = GetLists();
                            break;
                            
                        case Actions.ProductsGet:
                            ret = ProductsGet();
                            break;
                        case Actions.ProductsList:
                            ret = ProductsList();
                            break;
                        case Actions.ProductsDelete:
                            ret = ProductsDelete();
                            break;
                        
                        //User Profiles
                        case Actions.UserSearch:
                            ret = UserSearch();
                            break;
                        case Actions.UserGet:
                            ret = GetUser();
                            break;
                        case Actions.UserCreate:
                            ret = UserCreate();
                            break;
                        case Actions.UserListAddresses:
                            ret = GetAddresses();
                            break;
                        
                        case Actions.ProductFiles:
                            ret = ProductFilesList();
                            break;
                        case Actions.DeleteFile:
                            ret = DeleteFile();
                            break;
                        case Actions.ProcessOrderActions:
                            ret = ProcessOrderActions();
                            break;
                            
                        case Actions.OrderAddItem:
                            ret = OrderAddItem();
                            break;
                        case Actions.OrdersList:
                            ret = OrdersList();
                            break;
                        case Actions.ProductSource:
                            ret = GetProductSource();
                            break;
                        case Actions.ProductSourceSave:
                            ret = SaveProductSource();
                            break;
                        case Actions.OrderItemDelete:
                            ret = OrderItemDelete();
                            break;
                        case Actions.OrderGet:
                            ret = OrderGet();
                            break;
                        case Actions.OrderDetailsList:
                            ret = OrderDetailsList();
                            break;
                        case Actions.OrderDelete:
                            OrderDelete();
                            break;
                        case Actions.OrderSave:
                            ret = OrderSave();
                            break;
                            
                        case Actions.DiscountList:
                            ret = DiscountsList();
                            break;
                            
                        case Actions.OrderSearch:
                            ret = OrdersSearch();
                            break;
                            
                        case Actions.SettingsSave:
                            ret = SettingsSave();
                            break;
                            
                        case Actions.ProductsSave:
                            ret = ProductsSave();
                            break;
                            
                        case Actions.OrderStatusGet:
                            ret = OrderStatus_Get();
                            break;
                        case Actions.OrderStatusList:
                            ret = OrderStatus_List();
                            break;
                        case Actions.OrderStatusSave:
                            ret = OrderStatus_Save();
                            break;
                        case Actions.OrderStatusDelete:
                            ret = OrderStatus_Delete();
                            break;

                        case Actions.TaxList:
                            ret = Tax_List();
                            break;
                        case Actions.TaxSave:
                            ret = Tax_Save();
                            break;
                        case Actions.TaxDelete:
                            ret = Tax_Delete();
                            break;
                            
                        case Actions.ProductGroupSave:
                            ret = ProductGroup_Save();
                            break;
                        case Actions.ProductGroupList:
                            ret = ProductGroup_List();
                            break;
                        case Actions.SendEmail:
                            ret = SendOrderEmail();
                            break;
                    }
                } catch (Exception err) {
                    // Exceptions that a handler does not catch itself end up here. They are logged
                    // and reported with their message. Handlers that catch their own errors, such
                    // as OrderSave, ProductsDelete and DeleteFile, never reach this block.
                    Exceptions.LogException(err);
                    ret = "{";
                    ret += JSON.Pair("result", "failed");
                    ret += ",";
                    ret += JSON.Pair("message", err.Message);
                    ret += "}";
                }
            } else {
                ret = "{";
                ret += JSON.Pair("result", "failed");
                ret += ",";
                ret += JSON.Pair("message", "Invalid Request");
                ret += "}";
            }
            // The body is JSON but is sent as text/plain, so clients parse the text themselves.
            context.Response.ContentType = "text/plain";
            context.Response.Write(ret);
        }

        /// <summary>
        /// Merges the posted values into the stored settings, then checks that card payment options
        /// are compatible with the currency.
        /// </summary>
        public string SettingsSave() {
            // Only keys already present in the stored settings can be changed. Posted keys with no
            // matching setting are ignored, and no new setting is created.
            Hashtable response = CommerceSettingsController.GetSettings(PortalId, ModuleId);
            Hashtable newSettings = new Hashtable();
            foreach (string key in response.Keys) {
                if (Params.ContainsKey(key)) {
                    newSettings.Add(key, Params[key]);
                }
            }
            // The changes are collected first and applied in a second loop, because writing to a
            // Hashtable while its Keys collection is being enumerated makes the enumerator throw.
            foreach (string key in newSettings.Keys) {
                if (response.ContainsKey(key)) {
                    response[key] = newSettings[key];
                }
            }
            // The PaymentOptions, PaymentAssembly, PaymentClass and Currency settings must exist.
            // A missing one throws on ToString, and ProcessRequest then reports the failure.
            string paymentOptions = response["PaymentOptions"].ToString();
            // Card options are found by substring, so any option text containing "Visa" or a
            // similar name triggers the currency check.
            if (paymentOptions.Contains("Visa") ||
               paymentOptions.Contains("MasterCard") ||
               paymentOptions.Contains("Discover") ||
               paymentOptions.Contains("American Express")) {

                if (!string.IsNullOrEmpty(response["PaymentAssembly"].ToString()) &&
                    !string.IsNullOrEmpty(response["PaymentClass"].ToString())) {

                    // The provider is loaded only when both the assembly and the class name are
                    // set. When either is blank, the currency is not checked at all.
                    PaymentProvider provider = PaymentProvider.Instance(response["PaymentAssembly"].ToString(), response["PaymentClass"].ToString());
                    string c = response["Currency"].ToString();
                    if (!provider.SupportedCurrencies().Contains(c)) {
                        // Only entries in the "Name;" form are removed. For example, "Visa;Check;"
                        // becomes "Check;".
                        paymentOptions = paymentOptions.Replace("Visa;", string.Empty)
                                                           .Replace("MasterCard;", string.Empty)
                                                           .Replace("Discover;", string.Empty)
                                                           .Replace("American Express;", string.Empty);
                        response["PaymentOptions"] = paymentOptions;
                        // The stripped options are saved together with every other merged change
                        // before the failure is returned. The rest of the submitted settings
                        // therefore persist even though the reply says "Unsupported Currency".
                        CommerceSettingsController.Update(response, PortalId, ModuleId);
                        return "{\"result\":\"failed\",\"message\":\"Unsupported Currency\"}";
                    }
                }
            }

            CommerceSettingsController.Update(response, PortalId, ModuleId);
            return "{\"result\":\"success\"}";
        }

        /// <summary>
        /// Searches orders with optional search text, row limit, sort and paid filter, and returns
        /// a JSON array of orders.
        /// </summary>
        public string OrdersSearch() {
            StringBuilder sb = new StringBuilder();
            string search = string.Empty;
            if (Params["Search"] != null && !string.IsNullOrEmpty(Params["Search"].ToString())) {
                search = Params["Search"].ToString();
            }
            // MaxRows defaults to 20 and is used only when it is numeric.
            int n = 20;
            if (Params["MaxRows"] != null &&
                !string.IsNullOrEmpty(Params["MaxRows"].ToString()) &&
                Common.IsNumeric(Params["MaxRows"].ToString())) {

                n = int.Parse(Params["MaxRows"].ToString());
            }
            string sortCol = "DiscountId";
            if (Params["SortColumn"] != null &&
                !string.IsNullOrEmpty(Params["SortColumn"].ToString())) {

                sortCol = Params["SortColumn"].ToString();
            }
            string sortDir = "ASC";
            if (Params["SortDirection"] != null &&
                !string.IsNullOrEmpty(Params["SortDirection"].ToString())) {

                sortDir = Params["SortDirection"].ToString();
            }
            // PaidOnly defaults to -1 when it is absent or non-numeric, and it is passed through
            // to the controller unchanged.
            int paid = -1;
            if (Params["PaidOnly"] != null &&
                !string.IsNullOrEmpty(Params["PaidOnly"].ToString()) &&
                Common.IsNumeric(Params["PaidOnly"].ToString())) {

                paid = int.Parse(Params["PaidOnly"].ToString());
            }

            sb.Append("[");

            OrdersController c = new OrdersController();

            List<OrderInfo> orders = c.OrdersSearch(PortalId, 1, n, sortCol, sortDir, search, paid);
            foreach (OrderInfo o in orders) {
                // Each order is serialized with the configured currency and followed by a comma,
                // and the last comma is trimmed below.
                sb.Append(JSON.ConvertFromObjectToJSON(o, this.Settings.Currency));
                sb.Append(",");
            }

            // The builder holds only "[" when no orders matched, so nothing is trimmed and the
            // result is "[]". With one or more orders the length is always over 3, and the
            // trailing comma is removed.
            if (sb.Length > 3) {
                sb.Remove((sb.Length) - 1, 1);
            }

            sb.Append("]");

            return sb.ToString();
        }

        /// <summary>
        /// Same pattern as OrdersSearch, applied to discounts, with an extra active-only filter.
        /// </summary>
        public string DiscountsList() {
            StringBuilder sb = new StringBuilder();
            string search = string.Empty;
            if (Params["Search"] != null && !string.IsNullOrEmpty(Params["Search"].ToString())) {
                // A trailing % is added to non-empty search text, so "SUM" is passed on as "SUM%".
                search = Params["Search"].ToString() + "%";
            }
            int n = 20;
            if (Params["MaxRows"] != null &&
                !string.IsNullOrEmpty(Params["MaxRows"].ToString()) &&
                Common.IsNumeric(Params["MaxRows"].ToString())) {

                n = int.Parse(Params["MaxRows"].ToString());
            }
            string sortCol = "DiscountId";
            if (Params["SortColumn"] != null &&
                !string.IsNullOrEmpty(Params["SortColumn"].ToString())) {

                sortCol = Params["SortColumn"].ToString();
            }
            string sortDir = "ASC";
            if (Params["SortDirection"] != null &&
                !string.IsNullOrEmpty(Params["SortDirection"].ToString())) {

                sortDir = Params["SortDirection"].ToString();
            }
            bool act = true;
            if (Params["ActiveOnly"] != null &&
                !string.IsNullOrEmpty(Params["ActiveOnly"].ToString())) {

                // bool.Parse accepts only "true" or "false", in any letter case. Any other text
                // throws a FormatException, which ProcessRequest turns into a failed reply. When
                // the key is absent the value stays true.
                act = bool.Parse(Params["ActiveOnly"].ToString());
            }

            sb.Append("[");

            DiscountController c = new DiscountController();

            List<DiscountInfo> discounts = c.DiscountsSearch(PortalId, 1, n, sortCol, sortDir, search, act);
            foreach (DiscountInfo d in discounts) {
                sb.Append(JSON.ConvertFromObjectToJSON(d, this.Settings.Currency));
                sb.Append(",");
            }

            // Trims the trailing comma in the same way as OrdersSearch, and an empty result stays
            // "[]".
            if (sb.Length > 3) {
                sb.Remove((sb.Length) - 1, 1);
            }

            sb.Append("]");

            return sb.ToString();
        }

        /// <summary>
        /// Marks an order as deleted. Before that, it asks each product's custom action to reverse
        /// what that action did for this order.
        /// </summary>
        public void OrderDelete() {
            Guid oId = Guid.Empty;
            // The orderid value must parse as a Guid. Otherwise a FormatException goes up to
            // ProcessRequest.
            oId = new Guid(Params["orderid"].ToString());

            OrderInfo o = null;
            OrdersController c = new OrdersController();
            o = c.Order_Get(ModuleId, PortalId, oId);

            foreach (OrderDetailsInfo od in o.OrderDetails) {
                ProductInfo p = null;
                ProductController pc = new ProductController();
                // Products are looked up with module id -1, which is different from the ModuleId
                // used by the other product lookups in this handler.
                p = pc.Product_Get(PortalId, -1, od.ProductId);
                if (!string.IsNullOrEmpty(p.CustomAction)) {
                    try {
                        Type t = null;
                        // The type name comes from the product's CustomAction setting.
                        // BuildManager.GetType is called to throw on failure and to ignore case,
                        // and the type is then created with its parameterless constructor and used
                        // as an IOrderAction.
                        t = BuildManager.GetType(p.CustomAction.ToString(), true, true);
                        object o1 = null;
                        o1 = Activator.CreateInstance(t);
                        ((IOrderAction)o1).ReverseOrderAction(ModuleId, PortalId, oId);
                    } catch {
                    }
                }
            }
            // The order row is kept and flagged rather than removed. The flag is saved only after
            // every reversal has been attempted, and a failed reversal is swallowed, so it does
            // not stop the delete.
            o.IsDeleted = true;
            c.Order_Save(o);
        }

        /// <summary>
        /// Creates or updates an order from the request and returns the stored order as JSON. Any
        /// failure is returned as a failed object with the exception message and is not logged.
        /// </summary>
        public string OrderSave() {
            Guid oId;
            OrderInfo o;
            OrdersController c;
            string nSeed;
            Entities.UserController uc;
            Entities.UserInfo ui;
            DateTime pdate;
            AddressController ac;
            AddressInfo addr,addr2;
  
            try {
                oId = Guid.Empty;
                // OrderId must be a Guid string. The empty Guid means "create a new order", and
                // any other value loads the existing order.
                oId = new Guid(Params["OrderId"].ToString());

                o = null;
                c = new OrdersController();
                if (oId != Guid.Empty) {
                    o = c.Order_Get(ModuleId, PortalId, oId);
                } else {
                    oId = Guid.NewGuid();
                    // The new id is written back into Params before the mapping, so the mapping
                    // sees the real id rather than the empty Guid.
                    Params["OrderId"] = oId.ToString();

                    o = new OrderInfo();
                    o.OrderId = oId;
                    o.PurchaseDate = DateTime.Now;
                    o.DateUpdated = DateTime.Now;
                    o.DatePaid = DateTime.Now;

                    // The request values are applied over the prefilled order. The assignments
                    // that follow then override whatever the mapping set for id, portal, module,
                    // invoice, payment fields, discount and addresses.
                    o = (OrderInfo)JSON.ConvertFromHashTableToObject(Params, o);

                    o.OrderId = oId;
                    o.PortalId = PortalId;
                    o.ModuleId = -1;

                    // The invoice number is the stored OrderSeed plus one, and it becomes the new
                    // seed. For example, seed "1041" gives invoice "1042". The seed is saved
                    // before the order, so a failure later in this method still leaves it
                    // advanced.
                    nSeed = System.Convert.ToString(System.Convert.ToInt32(this.Settings.OrderSeed) + 1);
                    CommerceSettingsController.Update("OrderSeed", nSeed, PortalId, ModuleId);
                    o.InvoiceNumber = nSeed;
                    o.PaymentMethod = string.Empty;
                    o.PaymentCustom1 = string.Empty;
                    o.PaymentCustom2 = string.Empty;
                    o.PaymentRef = string.Empty;

                    // The customer name is taken from the platform user only when the mapped
                    // UserId is positive and the user exists.
                    if (o.UserId > 0) {
                        uc = new Entities.UserController();
                        ui = uc.GetUser(PortalId, o.UserId);
                        if (ui != null) {
                            o.CustomerName = ui.FirstName + " " + ui.LastName;
                        }
                    }
                    o.DiscountId = -1;
                    o.IsPaid = false;

                    // The paid state follows GrandTotal. A total of 0 is marked paid at the
                    // current time, and a positive or negative total is left unpaid with the null
                    // date.
                    if (o.GrandTotal > 0) {
                        o.DatePaid = DotNetNuke.Common.Utilities.Null.NullDate;
                    } else if (o.GrandTotal == 0) {
                        o.DatePaid = DateTime.Now;
                        o.IsPaid = true;
                    } else {
                        o.DatePaid = DotNetNuke.Common.Utilities.Null.NullDate;
                        o.IsPaid = false;
                    }

                    o.ShippingAddress = string.Empty;
                    o.BillingAddress = string.Empty;

                }
                // From here on both new and existing orders are updated. Misc, UserId, Source,
                // SalesRepId, OrderStatus and PurchaseDate are all required, and a missing key
                // throws into the catch below.
                o.IsDeleted = false;
                o.Misc = System.Convert.ToDecimal(Params["Misc"].ToString());
                o.UserId = System.Convert.ToInt32(Params["UserId"].ToString());
                // CustomerId is kept equal to UserId. SendOrderEmail reads CustomerId and
                // ProcessOrderActions reads UserId, and both reach the same person because of this
                // assignment.
                o.CustomerId = o.UserId;
                o.Source = Params["Source"].ToString();
                o.SalesRepId = System.Convert.ToInt32(Params["SalesRepId"].ToString());
                o.OrderStatus = System.Convert.ToInt32(Params["OrderStatus"].ToString());

                // The date is parsed with the server thread's culture, so the client must send it
                // in that culture's format. A day-first string can fail, or swap day and month,
                // under a month-first culture.
                pdate = DateTime.Parse(Params["PurchaseDate"].ToString(),System.Threading.Thread.CurrentThread.CurrentCulture);

                o.PurchaseDate = pdate;

                ac = new AddressController();

                // ShipTo must be a nested Hashtable, because the cast fails otherwise. It is
                // mapped to an AddressInfo and stored as XML. When ShipTo is absent, an existing
                // order keeps its old shipping address and a new order keeps the empty one.
                if(Params["ShipTo"] != null){
                    WriteLog("ShipTo:"+ (Params["ShipTo"]).ToString());
                    addr = new AddressInfo();
                    addr = (AddressInfo)JSON.ConvertFromHashTableToObject((Hashtable)Params["ShipTo"], addr);
                    o.ShippingAddress = ac.AddressToXML(addr);
                }

                // BillTo is handled like ShipTo, producing the billing address XML.
                if(Params["BillTo"] != null ){
                    WriteLog("BillTo:" + (Params["BillTo"]).ToString());
                    addr2 = new AddressInfo();
                    addr2 = (AddressInfo)JSON.ConvertFromHashTableToObject((Hashtable)Params["BillTo"], addr2);
                    o.BillingAddress = ac.AddressToXML(addr2);
                }

                //Temporary solution for the unset date being incorrect in SQL
                if (o.DatePaid.Year < 1900) {
                    // Any paid date before 1900 is raised to the start of 1900. For example, a
                    // default DateTime, which has year 1, becomes the first day of 1900.
                    o.DatePaid = new DateTime(1900, 1, 1);
                }

                //Update if we're good
                if (o != null) {
                    // The order is read back after saving, so the reply reflects what was stored,
                    // using the id that Order_Save returned.
                    oId = c.Order_Save(o);
                    o = c.Order_Get(ModuleId,PortalId, oId);
                }
                return JSON.ConvertFromObjectToJSON(o, this.Settings.Currency);

            } catch (Exception ex) {
                return "{\"result\":\"failed\"," + JSON.Pair("message", ex.Message) + "}";
            }
            
        }

        /// <summary>
        /// Returns one order as JSON. It reads the key "oid", not "OrderId" as OrderSave does.
        /// </summary>
        public string OrderGet() {
            Guid oId = Guid.Empty;
            oId = new Guid(Params["oid"].ToString());

            OrderInfo o = null;
            OrdersController c = new OrdersController();
            o = c.Order_Get(ModuleId, PortalId, oId);
            return JSON.ConvertFromObjectToJSON(o, this.Settings.Currency);
        }

        /// <summary>
        /// Deletes one order line through the data provider, then returns the order's remaining
        /// lines so the client can redraw them.
        /// </summary>
        public string OrderItemDelete() {
            Guid oId = Guid.Empty;
            Guid oItemId = Guid.Empty;
            oId = new Guid(Params["oid"].ToString());
            oItemId = new Guid(Params["oitemid"].ToString());
            Data.DataProvider.Instance().OrderDetails_Delete(oId, oItemId);
            
            OrdersController c = new OrdersController();
            string ret = "{\"result\":\"success\",";
                   ret+= "\"orderdetails\":" + c.OrderDetails_ListAsJson(PortalId, oId) + "}";
            return ret;
        }

        /// <summary>
        /// Stores the four PDS settings that name a product data source and its id, name and price
        /// columns.
        /// </summary>
        public string SaveProductSource() {
            // Convert.ToString of a missing value gives an empty string. Any missing key therefore
            // fails the emptiness check below, and then none of the four settings is saved.
            string src = System.Convert.ToString(Params["source"]);
            string pId = System.Convert.ToString(Params["pid"]);
            string pn = System.Convert.ToString(Params["pn"]);
            string pp = System.Convert.ToString(Params["pp"]);

            string ret = string.Empty;

            // The non-short-circuit | evaluates all four checks. The outcome is the same as with
            // ||.
            if (string.IsNullOrEmpty(src) |
                string.IsNullOrEmpty(pId) |
                string.IsNullOrEmpty(pn) |
                string.IsNullOrEmpty(pp)) {
                    ret = "{";
                        ret += JSON.Pair("result", "failed");
                        ret += ",";
                        ret += JSON.Pair("message", "Unable to save settings.");
                    ret += "}";
            } else {
                CommerceSettingsController.Update("PDSSource", src, PortalId, ModuleId);
                CommerceSettingsController.Update("PDSProductId", pId, PortalId, ModuleId);
                CommerceSettingsController.Update("PDSProductName", pn, PortalId, ModuleId);
                CommerceSettingsController.Update("PDSProductPrice", pp, PortalId, ModuleId);
                ret = "{\"result\":\"success\"}";
            }

            return ret;

        }

        /// <summary>
        /// Returns the column names of a named table or view as a JSON array of strings, or a
        /// failed object.
        /// </summary>
        public string GetProductSource() {
            string src = System.Convert.ToString(Params["source"]);
            string cols = string.Empty;
            // The name may contain only letters, digits, underscore, dot, brackets and braces. For
            // example, "dbo.Products" passes, while "Products x" fails because of the space.
            if (string.IsNullOrEmpty(src) || !Regex.IsMatch(src, @"^[A-Za-z0-9_\.\[\]\{\}]+$")) {
                cols = "{";
                    cols += JSON.Pair("result", "failed");
                    cols += ",";
                    cols += JSON.Pair("message", "Invalid Source Name");
                cols += "}";
            } else {

                string sql = "SELECT * FROM " + src + " LIMIT 1";
                Dictionary<string, Int32> dict = null;
                try {
                    using (IDataReader dr = Data.DataProvider.Instance().ExecuteSQL(sql)) {
                        // GetColumns runs once for each row read. A source with no rows leaves
                        // dict null, which produces the "Unable to verify source data" reply.
                        while (dr.Read()) {
                            //column_Name, Source
                            dict = Utilities.Data.GetColumns(dr, src);
                        }
                        dr.Close();
                    }
                } catch (Exception ex) {
                    // When the query throws, dict also stays null, so the check below replaces
                    // this message with the verify message.
                    cols = "{";
                        cols += JSON.Pair("result", "failed");
                        cols += ",";
                        cols += JSON.Pair("message", ex.Message);
                    cols += "}";
                }
                if (dict == null) {
                    cols = "{";
                        cols += JSON.Pair("result", "failed");
                        cols += ",";
                        cols += JSON.Pair("message", "Unable to verify source data");
                    cols += "}";

                } else {
                    cols = "[";
                    foreach (string key in dict.Keys) {
                        // Character 34 is the double quote, so keys Id and Name produce
                        // ["Id","Name"] once the trailing comma is cut.
                        cols += Convert.ToChar(34) + key + Convert.ToChar(34);
                        cols += ",";
                    }
                    cols = cols.Substring(0, cols.Length - 1);
                    cols += "]";
                }
            }
            return cols;
        }

        /// <summary>
        /// Lists orders for the portal with a fixed sort and paging, filtered by an optional query.
        /// The query key must be present, because ToString is called on it directly.
        /// </summary>
        public string OrdersList() {
            OrdersController c = new OrdersController();
            string q = "*";
            if (!string.IsNullOrEmpty(Params["query"].ToString()))
            {
                q = Params["query"].ToString();
            }
            return c.Orders_ListAsJSON(-1, PortalId, 0, 20, "DESC", "PurchaseDate", q, -1, this.Settings.Currency);
        }

        /// <summary>
        /// Lists products, with optional query text and deleted filter. ContainsKey makes both keys
        /// optional, with defaults of "*" and false.
        /// </summary>
        public string ProductsList() {
            ProductController c = new ProductController();
            string q = "*";
            if (Params.ContainsKey("query") && !string.IsNullOrEmpty(Params["query"].ToString())) {
                q = Params["query"].ToString();
            }
            bool showDeleted = false;
            if (Params.ContainsKey("showDeleted") && !string.IsNullOrEmpty(Params["showDeleted"].ToString())) {
                // Convert.ToBoolean of a string accepts only "true" or "false", ignoring case, and
                // any other text throws.
                showDeleted = System.Convert.ToBoolean(Params["showDeleted"].ToString());
            }
            return c.Products_ListAsJSON(-1, PortalId, 0, 20, "DESC", "PurchaseDate", q, true, showDeleted);
        }

        /// <summary>
        /// Saves a product. It loads the product by ProductId or prefills a new one, applies the
        /// request values over it, saves it, and returns the product re-read by the requested
        /// ProductId.
        /// </summary>
        public string ProductsSave() {
            ProductController c = new ProductController();
            Guid pId = new Guid(Params["ProductId"].ToString());
            ProductInfo p = c.Product_Get(PortalId, ModuleId, pId);
            if (p == null) {
                p = new ProductInfo();
                p.PortalId = PortalId;
                p.ModuleId = ModuleId;
                p.ProductId = Guid.NewGuid();
            }
            p = (ProductInfo)JSON.ConvertFromHashTableToObject(Params, p);

            //Save it
            c.Product_Save(p);


            //Get it
            p = c.Product_Get(PortalId, ModuleId, pId);
            return JSON.ConvertFromObjectToJSON(p, this.Settings.Currency);
        }

        /// <summary>
        /// Returns the bare text "true" or "false" instead of a result object. Any exception,
        /// including a malformed ProductId, gives "false".
        /// </summary>
        public string ProductsDelete() {
            ProductController c = new ProductController();
            try {
                Guid pId = new Guid(Params["ProductId"].ToString());
                c.Product_Delete(PortalId, ModuleId, pId, 0);
                return "true";
            } catch {
                return "false";
            }
        }

        /// <summary>
        /// Adds or updates one order line, then returns every line of the order.
        /// </summary>
        public string OrderAddItem() {
            Guid oId = Guid.Empty;
            Guid pId = Guid.Empty;
            decimal pprice = 0;
            int qty = 1;
            string notes = string.Empty;
            // ProductId is optional and stays Guid.Empty when absent. Price, Qty, Note, OrderId
            // and OrderDetailsId must all be present, or the parse or ToString throws up to
            // ProcessRequest.
            if (Params["ProductId"] != null) {
                pId = new Guid(Params["ProductId"].ToString());
            }
            pprice = decimal.Parse(Params["Price"].ToString());
            qty = int.Parse(Params["Qty"].ToString());
            notes = Params["Note"].ToString();

            oId = new Guid(Params["OrderId"].ToString());

            Guid odId = Guid.NewGuid();
            OrdersController c = new OrdersController();
            OrderDetailsInfo o = null;

            // A non-empty OrderDetailsId updates that line. If no such line exists, a new line is
            // created with that same id. An empty value creates a line with the fresh Guid made
            // above.
            if (!string.IsNullOrEmpty(Params["OrderDetailsId"].ToString())) {
                odId = new Guid(Params["OrderDetailsId"].ToString());
                o = c.OrderDetails_Get(PortalId, oId, odId);
                if (o == null) {
                    o = new OrderDetailsInfo();
                }
            } else {
                o = new OrderDetailsInfo();
            }

            decimal discount = 0;

            try {
                ProductController pc = new ProductController();
                ProductInfo p = pc.Product_Get(PortalId, ModuleId, pId);

                // d and o are the same object, so the assignments below change the line that is
                // saved.
                OrderDetailsInfo d = o;
                d.OrderDetailsId = odId;
                d.ProductId = pId;
                d.OrderId = oId;
                d.Note = notes;
                d.Qty = qty;
                d.Price = pprice;
                d.ProductName = p.ProductName;
                d.Disc = discount;
                // The discount is always 0 here, so the subtotal is price times quantity. For
                // example, 9.99 with quantity 3 gives 29.97.
                d.SubTotal = (pprice * qty) - discount;

                OrdersController oc = new OrdersController();

               
                // A save failure is logged and swallowed. The reply still says success and lists
                // whatever lines are stored.
                try {
                    oc.OrderDetails_Save(o);
                } catch(Exception ex) {
                    Exceptions.LogException(ex);
                }
                
                string r = "{\"result\":\"success\",";
                r+= "\"orderdetails\":" + oc.OrderDetails_ListAsJson(PortalId, oId) + "}";
                return r;
            }catch {
                return "{\"result\":\"failed\"}";
            }
            
        }

        /// <summary>
        /// Runs the post-order actions for an order and emails the receipt. A missing oid does
        /// nothing, and the reply is still success.
        /// </summary>
        public string ProcessOrderActions() {
            Guid oId = Guid.Empty;

            if (Params != null && Params["oid"] != null) {
                oId = new Guid(Params["oid"].ToString());
            }

            string r = "{\"result\":\"success\"}";

            try {

                if (oId != Guid.Empty) {
                    // The actions run before the order is reloaded, so the notification is built
                    // from the order as it stands after the actions.
                    OrderActions.PostOrder(PortalId, ModuleId, oId, Guid.Empty);
                    OrdersController c = new OrdersController();
                    OrderInfo o = c.Order_Get(ModuleId, PortalId, oId);
                    Utilities.Email.SendOrderNotification(PortalId,
                                         Guid.Empty,
                                         ModuleId,
                                         this.Settings.FromEmail,
                                         oId,
                                         o.UserId, this.Settings.ReceiptEmailTemplate);
                }
            } catch (Exception ex) {
                r = "{";
                    r += JSON.Pair("result", "failed");
                    r += ",";
                    r += JSON.Pair("message", ex.Message);
                r += "}";
            }


            return r;
        }

        /// <summary>
        /// Deletes a product file. It always replies success, even when fid is missing or
        /// malformed, or the delete throws.
        /// </summary>
        public string DeleteFile() {
            Guid fileId = Guid.Empty;
            if (Params["fid"] != null) {
                try {
                    fileId = new Guid(Params["fid"].ToString());
                    FileController c = new FileController();
                    c.FilesDelete(fileId);
                } catch {
                }
            }
            return "{\"result\":\"success\"}";
        }

        /// <summary>
        /// Returns the product's files as JSON, or a failed object when prod is missing or any step
        /// throws.
        /// </summary>
        public string ProductFilesList() {
            Guid prodId = Guid.Empty;
            if (Params["prod"] != null) {
                try {
                    prodId = new Guid(Params["prod"].ToString());
                    FileController c = new FileController();
                    return c.FilesListByProductAsJSON(prodId);
                }catch{
                    //Do nothing
                }
            }
            return "{\"result\":\"failed\"}";
        }

        #region Properites
        /// <summary>
        /// Saves a custom property definition, and creates its display label resource if it has
        /// none.
        /// </summary>
        private void PropertySave() {
            PropertiesController c = new PropertiesController();

            PropertiesInfo prop = new PropertiesInfo();
            // PropertyDefId is prefilled with -1, so that value is used unless the mapping sets
            // one from the request.
            prop.PropertyDefId = -1;
            prop.PortalId = PortalId;
            // The name is URL-decoded in Params before the mapping, so the decoded name is what
            // gets copied onto the property.
            Params["PropertyName"] = HttpUtility.UrlDecode(Params["PropertyName"].ToString());
            prop = (PropertiesInfo)JSON.ConvertFromHashTableToObject(Params, prop);
            if (!string.IsNullOrEmpty(prop.ValidationExpression)) {
                // A validation expression is first HTML-decoded and then URL-decoded, which
                // reverses the encoding the client applied for transport.
                prop.ValidationExpression = HttpUtility.UrlDecode(HttpUtility.HtmlDecode(prop.ValidationExpression));
            }

            // A label resource is created only when none exists yet, so an existing label is never
            // overwritten here.
            string l = Localization.GetSharedResource("[RESX:" + prop.PropertyName + "]");
            if (string.IsNullOrEmpty(l)) {
                string n = HttpUtility.UrlDecode(HttpUtility.HtmlDecode(Params["Label"].ToString()));
                // If the submitted label is itself a resource token, the property name is used as
                // the text. For example, name "Color" with label "[RESX:Color]" stores "Color".
                if (n.StartsWith("[RESX:")) {
                    n = prop.PropertyName;
                }
                Localization s = new Localization();
                s.SaveResource("[RESX:" + prop.PropertyName + "].Text", n, PortalId);
            }
                        
            c.SaveProperty(prop);
        }

        private string PropertyList() {
            StringBuilder ret = new StringBuilder();

            PropertiesController c = new PropertiesController();
            // ObjectType is converted to an integer, and ObjectOwnerKey must be present because
            // ToString is called on it.
            return c.ListPropertiesJSON(PortalId, Convert.ToInt32(Params["ObjectType"]), Params["ObjectOwnerKey"].ToString());
        }

        /// <summary>
        /// Rewrites sort priorities from a "props" string of id|priority pairs separated by ^.
        /// </summary>
        private void UpdateSort() {
            int PropertyDefId = -1;
            int SortPriority = -1;
            PropertiesController c = new PropertiesController();

            string props = Params["props"].ToString();
            // Everything from the last ^ onward is dropped. For example, "12|1^15|2^" becomes
            // "12|1^15|2". A value with no ^ makes Remove throw, and ProcessRequest reports the
            // failure.
            props = props.Remove(props.LastIndexOf("^"));

            foreach (string s in props.Split('^')) {
                if (!string.IsNullOrEmpty(s)) {
                    PropertyDefId = Convert.ToInt32(s.Split('|')[0]);
                    SortPriority = Convert.ToInt32(s.Split('|')[1]);
                    PropertiesInfo p = c.GetProperty(PropertyDefId, PortalId);
                    // Pairs whose id matches no property for this portal are skipped.
                    if (p != null) {
                        p.SortPriority = SortPriority;
                        c.SaveProperty(p);
                    }
                }
            }
        }

        internal void PropertyDelete() {
            PropertiesController c = new PropertiesController();
            // Convert.ToInt32 of a missing value yields 0, which is then passed to DeleteProperty.
            c.DeleteProperty(PortalId, Convert.ToInt32(Params["PropertyDefId"]));
        }

        #endregion

        #region Products

        public string ProductsGet() {
            ProductController c = new ProductController();
            // ProductId must parse as a Guid. The controller builds the JSON itself.
            return c.Products_GetAsJson(PortalId, new Guid(Params["ProductId"].ToString()));
        }

        #endregion

        #region Listings

        /// <summary>
        /// Returns the portal's lists as an array of objects with itemName and itemId.
        /// </summary>
        private string GetLists() {

            StringBuilder o = new StringBuilder();
            ListController ls = new ListController();
            ListInfoCollection listCollection = ls.GetListInfoCollection(string.Empty, string.Empty, PortalId);
            foreach(ListInfo i in listCollection){
                // Only lists whose PortalID equals the current portal are included, so lists under
                // any other portal id are left out.
                if (i.PortalID == PortalId) {
                    o.Append("{");
                    o.Append(JSON.Pair("itemName", i.Name));
                    o.Append(",");
                    o.Append(JSON.Pair("itemId", i.Key));
                    o.Append("},");
                }
            }
            string ret = o.ToString();
                // The trailing comma is removed only when at least one list was written, so no
                // match yields "[]".
                if (ret.EndsWith(",")) {
                    ret = ret.Substring(0, ret.Length - 1);
                }
                ret = "[" + ret + "]";
            return ret;
        }

        #endregion

        #region Order Details
        private void OrderDetailsSave() {
        }

        private string OrderDetailsList() {
            OrdersController c = new OrdersController();
            // OrderId must parse as a Guid, and the controller returns the lines as JSON.
            return c.OrderDetails_ListAsJson(PortalId, new Guid(Params["OrderId"].ToString()));
        }
        #endregion

        #region Users
        private string UserSearch() {
            UserController c = new UserController();
            // This UserController is distinct from the platform type used through the Entities
            // alias. The search text must be present and gets a trailing %, so "smi" is passed as
            // "smi%".
            return c.Users_Search(PortalId, Params["Search"].ToString() + "%");
        }

        private string UserCreate() {
            UserController c = new UserController();
            // The six values are copied under lowercase keys. All six must be present, or ToString
            // throws up to ProcessRequest.
            Dictionary<string, string> key = new Dictionary<string, string>();
            key.Add("userid", Params["UserID"].ToString());
            key.Add("username", Params["Username"].ToString());
            key.Add("displayname", Params["DisplayName"].ToString());
            key.Add("firstname", Params["FirstName"].ToString());
            key.Add("lastname", Params["LastName"].ToString());
            key.Add("email", Params["Email"].ToString());
            Entities.UserInfo ui = c.CreateUser(PortalId, ModuleId, key, false);
            return c.UserInfoToJSON(ui);
        }

        private string GetUser() {
            Entities.UserController uc = new Entities.UserController();
            // The user is loaded through the platform controller and serialized by the module's
            // UserController.
            Entities.UserInfo ui = uc.GetUser(PortalId, System.Convert.ToInt32(Params["UserID"].ToString()));
            UserController c = new UserController();
            return c.UserInfoToJSON(ui);
        }

        /// <summary>
        /// Returns a user's distinct addresses as JSON. A missing or non-numeric uid gives "[]".
        /// </summary>
        private string GetAddresses() {
            int userId = -1;
            if (Params["uid"] != null && Common.IsNumeric(Params["uid"])) {
                userId = System.Convert.ToInt32(Params["uid"]);
            }

            StringBuilder sb = new StringBuilder();
            sb.Append("[");
            if (userId > -1) {
                AddressController ac = new AddressController();
                List<AddressInfo> plist = new List<AddressInfo>();
                List<string> list = new List<string>();
                plist = ac.GetAddressesForUser(PortalId, userId);
                int i = 0;

                foreach (AddressInfo p in plist) {
                    
                    // The duplicate key joins type, name, street, region, city, country and postal
                    // code. The same place saved as both a billing and a shipping address
                    // therefore appears twice, because the type differs.
                    string addr = p.AddressType + p.Name + p.Address1 + p.Region + p.City + p.Country + p.PostalCode;
                    // The key is lowercased and cleaned, so two entries that differ only in letter
                    // case count as one.
                    addr = Format.CleanName(addr.ToLowerInvariant());
                    if(!list.Contains(addr)){
                        sb.Append("{");
                        // AddressId is a position label such as "addr-0" or "addr-1", counted only
                        // over the emitted addresses, not a stored id.
                        sb.Append(JSON.Pair("AddressId", "addr-" + i.ToString()));
                        sb.Append(",");
                        sb.Append(JSON.Pair("AddressType", p.AddressType));
                        sb.Append(",");
                        sb.Append(JSON.Pair("Name", p.Name));
                        sb.Append(",");
                        sb.Append(JSON.Pair("Address1", p.Address1));
                        sb.Append(",");
                        sb.Append(JSON.Pair("City", p.City));
                        sb.Append(",");
                        sb.Append(JSON.Pair("Region", p.Region));
                        sb.Append(",");
                        sb.Append(JSON.Pair("Country", p.Country));
                        sb.Append(",");
                        sb.Append(JSON.Pair("PostalCode", p.PostalCode));
                        sb.Append("},");
                        i++;
                        list.Add(addr);
                    }
                }
            }

            // The length is over 1 only when an address was appended, so the trailing comma is
            // removed only then and an empty result stays "[]".
            if (sb.Length > 1) {
                sb.Remove(sb.Length - 1, 1);
            }
            sb.Append("]");
            return sb.ToString();
        }
        #endregion

        #region Order Status

        private string OrderStatus_Get() {
            OrderStatusController s = new OrderStatusController();
            // OrderStatusId must be present and numeric.
            return s.OrderStatus_GetJSON(PortalId,Convert.ToInt32(Params["OrderStatusId"].ToString()));
        }

        private string OrderStatus_List() {
            OrderStatusController s = new OrderStatusController();
            return s.OrderStatus_ListJSON(PortalId,ModuleId);
        }

        /// <summary>
        /// Saves a status label and always returns the full status list, whether or not anything
        /// was saved.
        /// </summary>
        private string OrderStatus_Save() {
            OrderStatusController s = new OrderStatusController();
            OrderStatusInfo stat = new OrderStatusInfo();
            stat.PortalId = PortalId;
            stat.ModuleId = ModuleId;
            stat.OrderStatusId = Convert.ToInt32(Params["OrderStatusId"].ToString());
            string text = Params["DisplayText"].ToString();
            bool goodToUpdate = true;
            // The text is trimmed, so "  Shipped " is stored as "Shipped". Text that is blank
            // after trimming blocks the save.
            if (!string.IsNullOrEmpty(text)) {
                text = text.Trim();
            }
            if (string.IsNullOrEmpty(text)) {
                goodToUpdate = false;
            }
            if (goodToUpdate) {
                List<OrderStatusInfo> statuses = s.OrderStatus_List(PortalId, ModuleId);
                foreach (OrderStatusInfo c in statuses) {
                    // The duplicate check ignores case, so "pending" is not saved when "Pending"
                    // already exists. A rejected save still replies with the list and no error.
                    if (c.DisplayText.ToUpperInvariant() == text.ToUpperInvariant()) {
                        goodToUpdate = false;
                    }
                }
            }
            if (goodToUpdate) {
                stat.DisplayText = text;
                s.OrderStatus_Save(stat);
            }
            return s.OrderStatus_ListJSON(PortalId, ModuleId);
        }


        private string OrderStatus_Delete() {
            OrderStatusController s = new OrderStatusController();
            // Deletes by id within the portal, then returns the refreshed list.
            s.OrderStatus_Delete(PortalId,Convert.ToInt32(Params["OrderStatusId"].ToString()));
            return s.OrderStatus_ListJSON(PortalId, ModuleId);
        }
        #endregion

        #region Taxation
        private string Tax_List() {
            TaxController t = new TaxController();
            return t.Tax_ListJSON(PortalId, ModuleId, this.Settings.Currency);
        }

        /// <summary>
        /// Saves one tax rule from the request and returns the refreshed tax list formatted with
        /// the configured currency.
        /// </summary>
        private string Tax_Save() {
            TaxController t = new TaxController();
            TaxInfo tax = new TaxInfo();

            tax.PortalId = PortalId;
            tax.ModuleId = ModuleId;

            tax.TaxItemId = Convert.ToInt32(Params["TaxItemId"].ToString());
            tax.TaxRate = Convert.ToDecimal(Params["TaxRate"].ToString());
            // The identifier is read as a 16-bit integer and cast to TaxIdentifiers without a
            // membership check. TaxItemId, TaxRate, TaxIdentifier and TaxQualifier are all
            // required.
            tax.TaxIdentifier = (TaxIdentifiers)
                Convert.ToInt16(Params["TaxIdentifier"].ToString());
            tax.TaxQualifier = Params["TaxQualifier"].ToString();
            
            t.Tax_Save(tax);


            return t.Tax_ListJSON(PortalId, ModuleId, this.Settings.Currency);
        }


        private string Tax_Delete() {

            TaxController t = new TaxController();
            // TaxItemId must be present and numeric. The refreshed list is returned after the
            // delete.
            t.Tax_Delete(PortalId, Convert.ToInt32(Params["TaxItemId"].ToString()));

            return t.Tax_ListJSON(PortalId, ModuleId, this.Settings.Currency);
        }
        #endregion

        #region Product Groups

        private string ProductGroup_List() {
            ProductGroupController t = new ProductGroupController();
            return t.ProductGroups_ListJSON(PortalId, ModuleId);
        }

        /// <summary>
        /// Saves a product group and returns the group list. Every call passes ProductGroupId -1
        /// and takes only the group name from the request.
        /// </summary>
        private string ProductGroup_Save() {
            ProductGroupController t = new ProductGroupController();
            ProductGroupInfo pgrp = new ProductGroupInfo();

            pgrp.PortalId = PortalId;
            pgrp.ModuleId = ModuleId;

            pgrp.ProductGroupId = -1;
            pgrp.GroupName = Params["GroupName"].ToString();

            t.ProductGroups_Save(pgrp);

            return t.ProductGroups_ListJSON(PortalId, ModuleId);
        }
        #endregion

        /// <summary>
        /// Emails an order notification to the order's customer and picks the template from the
        /// paid state.
        /// </summary>
        private string SendOrderEmail() {
            Guid oId = Guid.Empty;
            oId = new Guid(Params["OrderId"].ToString());
            OrderInfo o = null;
            OrdersController c = new OrdersController();
            o = c.Order_Get(ModuleId, PortalId, oId);
            string ret = "{\"result\":\"success\"}";

            if (o != null) {
                // A paid order gets the receipt template, and an unpaid one gets the pending
                // template. Both go to CustomerId.
                if (o.IsPaid) {
                    Utilities.Email.SendOrderNotification(PortalId,
                                         Guid.Empty,
                                         ModuleId,
                                         this.Settings.FromEmail,
                                         oId,
                                         o.CustomerId,
                                         this.Settings.ReceiptEmailTemplate);
                } else {
                    Utilities.Email.SendOrderNotification(PortalId,
                                         Guid.Empty,
                                         ModuleId,
                                         this.Settings.FromEmail,
                                         oId,
                                         o.CustomerId,
                                         this.Settings.OrderPendingEmailTemplate);
                }
            } else {

                ret = "{";
                    ret += JSON.Pair("result", "failed");
                    ret += ",";
                    // The failure text comes from the shared resource file, so it appears in the
                    // site's language.
                    ret += JSON.Pair("message", Localization.GetSharedResource(
                        "[RESX:Error:FailedToLoadOrder]", true));
                ret += "}";
            }

            return ret;
        }

        /// <summary>
        /// Passes the message to the module's logging utility. OrderSave uses it to record the raw
        /// ShipTo and BillTo values.
        /// </summary>
        private void WriteLog(string msg) {
            Logging.WriteLog(msg);
        }
    }
}
