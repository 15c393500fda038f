/*
 * Runs the checkout payment step. It shows the order totals and payment choices and, when the form
 * posts an appay value, charges the card or records the order. Page_Load loads any saved order for
 * OrderGuid into _order. BindOrder then fills the item list and totals, BindYears and
 * BindPayMethods build the option markup, and ProcessPayments runs last. ProcessPayments takes the
 * invoice number and amounts from _order or from the temporary cart and hands them to the credit
 * card, PayPal or generic path by the appay value. A path that succeeds fills _order, saves it,
 * moves the temporary cart rows onto it, sends the notifications that are configured and leads to
 * a redirect.
 */
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace DotNetNuke.Professional.Commerce
{
    public class view_payment_select : CartBase
    {
        public string errDisc = string.Empty;
        /// <summary>
        /// HTML option elements for the payment select, built by BindPayMethods from the
        /// semicolon-separated PaymentOptions setting.
        /// </summary>
        public string PayMethods = string.Empty;
        public string NameOnCard = string.Empty;
        /// <summary>
        /// Option markup for 16 expiry years, from the current year through the current year plus
        /// 15, built by BindYears.
        /// </summary>
        public string ExpYears = string.Empty;
        /// <summary>
        /// The four ...Only flags start true and BindPayMethods clears them per configured entry;
        /// within this class only CreditCardOnly is read back, where it makes CC the default.
        /// </summary>
        public bool CreditCardOnly = true;
        public bool PayPalOnly = true;
        public bool OtherOnly = true;
        public bool POOnly = true;
        public string PayPalImage = string.Empty;
        /// <summary>
        /// Option the form should preselect: CC when every entry is a card-style name, empty when
        /// the split list has three or more entries, otherwise the last entry seen.
        /// </summary>
        public string DefaultPaymentOption = string.Empty;
        /// <summary>
        /// Saved order matching OrderGuid, or null when paying straight from the temporary cart;
        /// each payment path creates one on demand and fills it.
        /// </summary>
        private Orders.OrderInfo _order;
        /// <summary>
        /// Display strings produced by FormatMoney in BindOrder for use in the markup.
        /// </summary>
        public string sSubTotal;
        public string sTax;
        public string sMisc;
        public string sDiscount;
        public string sShipping;
        public string sGrandTotal;
        /// <summary>
        /// Unformatted copy of GrandTotal, set by BindOrder in both of its branches.
        /// </summary>
        public decimal dblGrandTotal;

        protected Repeater rptOrder;
        protected Literal litCCImages;
        protected Literal reqExpLiteral;
        protected Literal litResponse;
        protected Label lblPORequired;

        protected void Page_Load(object sender, EventArgs e)
        {
            // Exposes the appay.json config to client script as formdefs.appay, with line breaks
            // removed so the file's text sits inside one script statement; the final true makes
            // ASP.NET add the script tags.
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "apregform", "var formdefs ={}; formdefs.appay = " + Utilities.Common.GetFile(Server.MapPath("~/DesktopModules/DrameTra/Commerce/config/appay.json")).Replace(Environment.NewLine, string.Empty) + ";", true);

            var tmpOrderGuid = OrderGuid;

            // Loaded before binding because BindOrder and ProcessPayments both branch on whether
            // _order is null.
            _order = (new Orders.OrdersController().Order_Get(ModuleId, PortalId, OrderGuid));
            AddressInfo BillAddress1 = BillingAddress;

            AddressInfo ShipAddress1 = ShippingAddress;

            // Binding runs on every load, so after a failed payment the page still shows the items
            // and totals; BindOrder redirects away when the cart is empty, so no payment is tried
            // then.
            BindOrder();
            BindYears();
            BindPayMethods();
            // Payment is attempted only when the post carries an appay field.
            if (Request.Form["appay"] != null)
            {
                ProcessPayments();
            }

        }

        /// <summary>
        /// Works out the invoice number and amounts, dispatches on the posted appay value, and
        /// redirects to the finished view when the chosen path returns true.
        /// </summary>
        public void ProcessPayments()
        {
            string InvoiceNumber = string.Empty;
            decimal dblTax = 0;
            decimal dblShipping = 0;
            decimal dblMisc = 0;

            CartController objC = new CartController();

            // No saved order, so a new invoice number is taken from the seed and the totals are
            // recomputed from the cart. With OrderSeed 1000 the invoice is "1001", and the seed
            // setting is written as 1001 before any payment is tried, so a failed attempt still
            // uses up that number.
            if (_order == null)
            {
                InvoiceNumber = Convert.ToString(Settings.OrderSeed + 1);
                OrderNumber = string.Empty;
                OrderNumber = InvoiceNumber;

                CommerceSettingsController.Update("OrderSeed", InvoiceNumber, PortalId, ModuleId);

                SubTotal = Utilities.OrderUtils.GetSubTotal(ShopperId);


                if (Settings.CollectTax)
                {
                    dblTax = objC.GetTaxAmount(BillingAddress, ShopperId, ModuleId, PortalId);
                }

                if (Settings.CollectShipping)
                {
                    dblShipping = Utilities.OrderUtils.GetShipAmount(ShopperId, PortalId);
                }

                Discount = objC.GetDiscount(CartKey, PortalId);
                // Example: subtotal 100, discount 10, tax 8 and shipping 5 give 90 + 13 = 103.
                // Misc stays 0 for a new order.
                GrandTotal = (SubTotal - Discount) + (dblTax + dblShipping);
            }
            else
            {
                // Saved order: its stored invoice number and amounts are reused as they are, with
                // no recomputation.
                InvoiceNumber = _order.InvoiceNumber;
                OrderNumber = InvoiceNumber;
                dblTax = _order.Tax;
                dblShipping = _order.Shipping;
                dblMisc = _order.Misc;
                GrandTotal = _order.GrandTotal;
                SubTotal = _order.SubTotal;
                Discount = _order.Disc;
            }

            bool boolSuccess = false;

            // CC and PP select the built-in paths; any other value, such as PO, BANK TRANSFER or
            // OTHER, goes uppercased to ProcessGeneric as the payment method name.
            switch (Request.Form["appay"].ToUpperInvariant())
            {
                case "CC":
                    boolSuccess = ProcessCreditCard(InvoiceNumber, BillingAddress, GrandTotal, Discount, dblMisc, dblShipping, SubTotal, dblTax);
                    break;
                case "PP":
                    // This path returns nothing and leaves boolSuccess false; it redirects by
                    // itself.
                    ProcessPayPal(InvoiceNumber, BillingAddress, GrandTotal, Discount, dblMisc, dblShipping, SubTotal, dblTax);
                    break;
                default:
                    boolSuccess = ProcessGeneric(Request.Form["appay"].ToUpperInvariant(), BillingAddress, InvoiceNumber, GrandTotal, Discount, dblMisc, dblShipping, SubTotal, dblTax);
                    break;
            }

            // OrderNumber is cleared before the redirect; the invoice number travels in the apon
            // query value instead.
            if (boolSuccess)
            {
                OrderNumber = null;
                Response.Redirect(NavigateUrl(Settings.CheckoutPage, "apv=finished", "apon=" + InvoiceNumber));
            }


        }

        /// <summary>
        /// Records the order as unpaid with method PAYPAL, then sends the browser back to the
        /// checkout page with apv=paypal and the new order id. Only the admin notification is sent
        /// here, and KillSession is not called. OrderNumber still holds the invoice number, which
        /// view_paypal reads to look the order up.
        /// </summary>
        private void ProcessPayPal(string InvoiceNumber, AddressInfo ai, decimal dblGrandTotal, decimal dblDisc, decimal dblMisc, decimal dblShipping, decimal dblSubTotal, decimal dblTax)
        {
            if (_order == null)
            {
                _order = new Orders.OrderInfo();
                _order.OrderId = Guid.NewGuid();

            }

            Orders.OrdersController objOrder = new Orders.OrdersController();
            AddressController objAdd = new AddressController();
            _order.CustomerId = CurrentUser.UserId;
            _order.Disc = dblDisc;
            _order.GrandTotal = dblGrandTotal;
            _order.InvoiceNumber = InvoiceNumber;
            _order.Misc = dblMisc;
            _order.ModuleId = this.ModuleId;
            _order.OrderNote = XSS.FilterInput(Request.Form["txtNotes"].ToString());
            // Status 0 with IsPaid false stores the order as not yet paid.
            _order.OrderStatus = 0;
            _order.PaymentMethod = "PAYPAL";
            _order.PaymentCustom1 = string.Empty;
            _order.PaymentCustom2 = string.Empty;
            _order.PaymentRef = string.Empty;
            _order.PortalId = this.PortalId;
            _order.PurchaseDate = System.DateTime.Now;
            _order.Shipping = dblShipping;
            _order.SubTotal = dblSubTotal;
            _order.Tax = dblTax;
            _order.UserId = this.UserId;
            _order.CustomerName = CurrentUser.FirstName + " " + CurrentUser.LastName;
            _order.IsPaid = false;
            _order.DiscountId = DiscId;
            _order.Source = "Web";
            _order.ShippingAddress = objAdd.AddressToXML(ShippingAddress);
            _order.BillingAddress = objAdd.AddressToXML(BillingAddress);

            // Order_Save returns the id the order was stored under; that value, not
            // _order.OrderId, is used from here on.
            Guid orderid = objOrder.Order_Save(_order);
            OrderId = orderid;

            // A positive DiscId means a discount was applied, so its usage is updated once for
            // this order.
            if (DiscId > 0)
            {
                DataProvider.Instance().Discount_UpdateUsage(DiscId);
            }
            // Moves the shopper's temporary cart rows onto the saved order.
            objOrder.Order_TransferFromTemp(ShopperId, CurrentUser.UserId, orderid);

            if (!string.IsNullOrEmpty(Settings.AdminNotifyRoles))
            {
                Email.SendAdminNotification(PortalId, Settings.FromEmail, Settings.AdminNotifyRoles, orderid, Settings.AdminNotifyTemplate, ModuleId);
            }

            // OrderId is cleared before Response.Redirect ends the response.
            OrderId = Guid.Empty;
            Response.Redirect(NavigateUrl(Settings.CheckoutPage, "apv=paypal", "orderid=" + orderid));
        }

        /// <summary>
        /// Handles every method other than CC and PP. A PO without a purchase order number returns
        /// false and saves nothing. Otherwise the order is saved and marked paid only when the
        /// grand total is exactly 0. The cart rows then move to it, emails go out and the session
        /// is cleared before it returns true.
        /// </summary>
        private bool ProcessGeneric(string PayMethod, AddressInfo ai, string InvoiceNumber, decimal dblGrandTotal, decimal dblDisc, decimal dblMisc, decimal dblShipping, decimal dblSubTotal, decimal dblTax)
        {
            string strPONumber = string.Empty;

            // Only the PO method needs txtPurchaseOrder; on false nothing is written to
            // litResponse, so the page just re-renders.
            if (string.IsNullOrEmpty(Request.Form["txtPurchaseOrder"]) & PayMethod == "PO")
            {
                return false;
            }

            // The posted purchase order value is stored in PaymentCustom2 for any method, not only
            // for PO.
            strPONumber = Request.Form["txtPurchaseOrder"];

            if (_order == null)
            {
                _order = new Orders.OrderInfo();
                _order.OrderId = Guid.NewGuid();
            }
            Orders.OrdersController objOrder = new Orders.OrdersController();
            AddressController objAdd = new AddressController();
            Orders.OrderInfo o = _order;
            o.CustomerId = CurrentUser.UserId;
            o.Disc = dblDisc;
            o.GrandTotal = dblGrandTotal;
            o.InvoiceNumber = InvoiceNumber;
            o.Misc = dblMisc;
            o.ModuleId = this.ModuleId;
            o.OrderNote = XSS.FilterInput(Request.Form["txtNotes"].ToString());
            o.OrderStatus = 0;
            o.PaymentMethod = PayMethod;
            o.PaymentCustom1 = string.Empty;
            o.PaymentCustom2 = strPONumber;
            o.PaymentRef = string.Empty;
            o.PortalId = this.PortalId;
            o.PurchaseDate = System.DateTime.Now;
            o.Shipping = dblShipping;
            o.SubTotal = dblSubTotal;
            o.Tax = dblTax;
            o.UserId = this.UserId;
            o.CustomerName = CurrentUser.FirstName + " " + CurrentUser.LastName;
            o.DiscountId = DiscId;
            o.Source = "WEB";
            o.ShippingAddress = objAdd.AddressToXML(ShippingAddress);
            o.BillingAddress = objAdd.AddressToXML(BillingAddress);

            // Example: a total of 0, say after a full discount, is stamped paid now; a positive or
            // negative total stays unpaid.
            if (dblGrandTotal > 0)
            {
                o.IsPaid = false;
            }
            else if (dblGrandTotal == 0)
            {
                //No payment required
                o.DatePaid = System.DateTime.Now;
                o.IsPaid = true;
            }
            else
            {
                o.IsPaid = false;
            }

            o.DiscountId = DiscId;
            o.Disc = dblDisc;
            if (DiscId > 0)
            {
                DataProvider.Instance().Discount_UpdateUsage(DiscId);
            }

            OrderId = objOrder.Order_Save(o);

            objOrder.Order_TransferFromTemp(ShopperId, UserId, OrderId);

            // A zero-total order needs no payment, so PostOrder runs at once, as the credit card
            // path does after approval.
            if (dblGrandTotal == 0)
            {
                Orders.OrderActions.PostOrder(PortalId, ModuleId, OrderId, ShopperId);
            }

            // Emails go out only when FromEmail is configured. A zero total uses the receipt
            // template and any other total uses the pending template. The admin message is sent
            // only when notify roles are set as well.
            if (!string.IsNullOrEmpty(Settings.FromEmail))
            {
                if (dblGrandTotal == 0)
                {
                    Email.SendOrderNotification(PortalId, ShopperId, ModuleId, Settings.FromEmail, OrderId, UserId, Settings.ReceiptEmailTemplate);
                }
                else
                {
                    Email.SendOrderNotification(PortalId, ShopperId, ModuleId, Settings.FromEmail, OrderId, UserId, Settings.OrderPendingEmailTemplate);
                }
                
                //Now Send Admins
                if (!string.IsNullOrEmpty(Settings.AdminNotifyRoles))
                {

                   Email.SendAdminNotification(PortalId, Settings.FromEmail, Settings.AdminNotifyRoles, OrderId, Settings.AdminNotifyTemplate, ModuleId);
                }
                
            }

            Session["PayComplete"] = true;

            OrderId = Guid.Empty;
            KillSession();
            // Returning true lets ProcessPayments clear OrderNumber and redirect to the finished
            // view.
            return true;

        }

        /// <summary>
        /// Checks the expiry date, runs page validation and charges the card through the configured
        /// payment provider. On approval it saves the order as paid. On decline it logs the
        /// provider result, shows it in litResponse and returns false.
        /// </summary>
        private bool ProcessCreditCard(string InvoiceNumber, AddressInfo ai, decimal dblGrandTotal, decimal dblDisc, decimal dblMisc, decimal dblShipping, decimal dblSubTotal, decimal dblTax)
        {
            // Convert.ToInt32 turns a missing field into 0, so a missing year is caught as expired
            // below; a non-numeric value throws.
            int intExpMonth = Convert.ToInt32(Request.Form["appay_ExpMonth"]);
            int intExpYear = Convert.ToInt32(Request.Form["appay_ExpYear"]);
            // A card stays valid through its expiry month: in the current year, a month equal to
            // the current month passes and only an earlier month fails.
            if (intExpYear < System.DateTime.Now.Year)
            {
                litResponse.Text = "[RESX:Validate:CCExp]";
                return false;
            }
            else if (intExpYear == System.DateTime.Now.Year)
            {
                if (intExpMonth < System.DateTime.Now.Month)
                {
                    litResponse.Text = "[RESX:Validate:CCExp]";
                    return false;
                }
            }

            // Runs the page's validators; if any fails, the method returns false without calling
            // the provider.
            Page.Validate();

            if (Page.IsValid)
            {
                // The provider type comes from the PaymentAssembly and PaymentClass settings, so
                // configuration chooses the gateway.
                Payments.PaymentProvider objCC = Payments.PaymentProvider.Instance(this.Settings.PaymentAssembly, this.Settings.PaymentClass);
                //set api setup
                objCC.ServiceURL = Settings.PaymentURL;
                objCC.MerchantLogin = Settings.CCLoginId;
                objCC.MerchantPassKey = Settings.CCPass;
                objCC.Currency = Settings.Currency;
                objCC.TestMode = Settings.TestMode;
                //load transaction

                objCC.InvoiceNumber = InvoiceNumber;
                objCC.OrderDescription = "Order Description";


                objCC.FirstName = CurrentUser.FirstName;
                objCC.LastName = CurrentUser.LastName;
                objCC.Address = ai.Address1;
                objCC.City = ai.City;
                objCC.State = ai.Region;
                objCC.PostalCode = ai.PostalCode;
                objCC.Country = ai.Country;
                string strCC = string.Empty;
                // Spaces and dashes are stripped, so "4111 1111-1111 1111" becomes
                // "4111111111111111"; this cleaned number also supplies the last four digits
                // stored later.
                strCC = Request.Form["appay_CardNumber"].ToString().Replace(" ", string.Empty);
                strCC = strCC.Replace("-", string.Empty);
                objCC.CreditCardNumber = strCC;
                // The month is not zero padded: month 7 gives "7/" followed by the four-digit
                // year.
                objCC.CreditCardExp = intExpMonth + "/" + intExpYear;
                objCC.CreditCardCCV = Request.Form["appay_CCV"];
                objCC.Approved = false;

                List<ProductInfo> lT = new List<ProductInfo>();
                List<ProductInfo> lRecurring = new List<ProductInfo>();
                ProductController objProd = new ProductController();

                // Each temporary cart row is resolved to its product; donation products go to lT
                // for separate recurring authorizations and all other products go to lRecurring.
                using (IDataReader dr = DataProvider.Instance().OrderTemp_List(ShopperId))
                {
                    while (dr.Read())
                    {
                        ProductInfo p = objProd.Product_Get(PortalId, ModuleId, new Guid(dr["ProductId"].ToString()));
                        if (p.ProductType == (int)Enums.ProductType.Donation)
                        {
                            lT.Add(p);
                        }
                        else
                        {
                            lRecurring.Add(p);
                        }
                    }
                    dr.Close();
                }

                if (lT.Count > 0)
                {
                    int i = 1;
                    foreach (ProductInfo pDonation in lT)
                    {
                        // Approved is reset before each recurring call; the approval check further
                        // down reads it only after the final Authorize call.
                        objCC.Approved = false;

                        decimal dblItemTax = 0;
                        if (Convert.ToBoolean(pDonation.Taxable))
                        {
                           
                            // Tax for a taxable donation is computed from its price and the
                            // billing city, region, country and postal code already set on the
                            // provider.
                            dblItemTax = OrderUtils.GetTaxAmount(PortalId, ModuleId, pDonation.Price, objCC.City, objCC.State, objCC.Country, objCC.PostalCode);
                        }

                        // Start date: interval M starts one month from now, D starts RecLength
                        // days from now, and any other interval starts now. RecLength 7 with D
                        // gives a start seven days ahead.
                        DateTime dt = DateTime.Now;

                        if (pDonation.RecInterval == "M")
                        {
                            dt = dt.AddMonths(1);
                        }

                        if (pDonation.RecInterval == "D")
                        {
                            dt = dt.AddDays((double)pDonation.RecLength);
                        }

                        // Each recurring charge is the price plus its own tax, for example 20 +
                        // 1.60 = 21.60, turned to text with the current culture by
                        // Convert.ToString.
                        objCC.Amount = Convert.ToString(pDonation.Price + dblItemTax);
                        objCC.AuthorizeARB(dt, pDonation.RecInterval, pDonation.RecLength, pDonation.RecOccurances, pDonation.ProductName, Settings.TestMode);
                        i += 1;

                    }
                }

                // The one-time charge is the full grand total passed in from ProcessPayments.
                objCC.Amount = Convert.ToString(dblGrandTotal);
                objCC.Authorize();

                if (objCC.Approved)
                {
                    //Payment approved. Insert order and clear session.
                    Session["PayComplete"] = true;

                    // Logged with an empty order id because the order is saved only afterwards;
                    // status 1 marks approval here and status 2 marks a decline below.
                    DataProvider.Instance().OrderLog_Save(Guid.Empty, ShopperId, ("Process Credit Card").ToString(), 1, "Approved");

                    string strAuthCode = null;
                    strAuthCode = objCC.AuthCode;

                    string strTransID = null;
                    strTransID = objCC.TransactionId;

                    if (_order == null)
                    {
                        _order = new Orders.OrderInfo();
                        _order.OrderId = System.Guid.NewGuid();

                    }
                    Orders.OrdersController objOrder = new Orders.OrdersController();
                    AddressController objAdd = new AddressController();
                    Orders.OrderInfo o = this._order;
                    o.CustomerId = CurrentUser.UserId;
                    o.Disc = dblDisc;
                    o.GrandTotal = dblGrandTotal;
                    o.InvoiceNumber = InvoiceNumber;
                    o.Misc = dblMisc;
                    o.ModuleId = ModuleId;
                    o.OrderNote = XSS.FilterInput(Request.Form["txtNotes"].ToString());
                    o.OrderStatus = 0;
                    o.PaymentMethod = "CC";
                    o.PaymentCustom1 = strAuthCode;
                    // Only the last four digits of the cleaned card number are stored, for example
                    // "1111"; the auth code goes to PaymentCustom1 and the transaction id to
                    // PaymentRef.
                    o.PaymentCustom2 = strCC.Substring(strCC.Length - 4);
                    o.PaymentRef = strTransID;
                    o.PortalId = this.PortalId;
                    o.PurchaseDate = System.DateTime.Now;
                    o.Shipping = dblShipping;
                    o.SubTotal = dblSubTotal;
                    o.Tax = dblTax;
                    o.UserId = this.UserId;
                    o.CustomerName = CurrentUser.FirstName + " " + CurrentUser.LastName;
                    o.DatePaid = System.DateTime.Now;
                    // Approval counts as payment, so the order is stamped paid with the current
                    // time.
                    o.IsPaid = true;
                    o.DiscountId = DiscId;
                    o.Source = "Web";
                    o.ShippingAddress = objAdd.AddressToXML(ShippingAddress);
                    o.BillingAddress = objAdd.AddressToXML(BillingAddress);


                    System.Guid orderid = objOrder.Order_Save(o);
                    OrderId = orderid;

                    if (DiscId > 0)
                    {
                        DataProvider.Instance().Discount_UpdateUsage(DiscId);
                    }

                    objOrder.Order_TransferFromTemp(ShopperId, CurrentUser.UserId, orderid);

                    // PostOrder runs right after the cart rows move, the same step ProcessGeneric
                    // takes for zero totals.
                    Orders.OrderActions.PostOrder(PortalId, ModuleId, orderid, ShopperId);

                    //Send Receipt
                    if (!string.IsNullOrEmpty(Settings.FromEmail))
                    {
                        // The receipt template is used because the charge is already approved.
                        Email.SendOrderNotification(PortalId, ShopperId, ModuleId, Settings.FromEmail, orderid, UserId, Settings.ReceiptEmailTemplate);

                        //Now Send Admins
                        if (!string.IsNullOrEmpty(Settings.AdminNotifyRoles))
                        {

                            Email.SendAdminNotification(PortalId, Settings.FromEmail, Settings.AdminNotifyRoles, orderid, Settings.AdminNotifyTemplate, ModuleId);
                        }
                        
                    }
                    OrderId = Guid.Empty;
                    KillSession();
                    return true;
                }
                else
                {
                    // The provider's Result text is both logged and shown to the shopper.
                    DataProvider.Instance().OrderLog_Save(Guid.Empty, ShopperId, ("Process Credit Card").ToString(), 2, objCC.Result);

                    litResponse.Text = objCC.Result;
                    return false;
                }


            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Builds the payment options and the card logo markup from the PaymentOptions setting, and
        /// sets the ...Only flags and DefaultPaymentOption. Example: "VISA;MASTERCARD" yields two
        /// options, two logos, CreditCardOnly true and default CC. "PAYPAL;PO" has upper bound 1,
        /// so the default stays PO, the last entry seen.
        /// </summary>
        public void BindPayMethods()
        {
            var pOptions = Settings.PaymentOptions;
            string[] split = pOptions.Split(Convert.ToChar(";"));

            PayPalImage = "<img src=\"" + this.ResolveUrl("~/DesktopModules/DrameTra/Commerce/images/icon_paypal.gif") + "\" alt=\"PayPal\" />";

            StringBuilder sb = new StringBuilder();
            string sbHidden = "";

            for (int i = 0; i <= split.GetUpperBound(0); i++)
            {
                // Empty entries, such as one left by a trailing semicolon, are skipped but still
                // count toward the upper bound tested after the loop.
                if (!string.IsNullOrEmpty(split[i].ToString()))
                {
                    if (split[i].ToUpper() == "BANK TRANSFER")
                    {
                        sb.Append("<option value=\"BANK TRANSFER\">[RESX:BankTransfer]</option>");
                        this.CreditCardOnly = false;
                        this.PayPalOnly = false;
                        this.POOnly = false;
                        this.OtherOnly = false;
                        this.DefaultPaymentOption = "BANK TRANSFER";
                    }
                    else if (split[i].ToUpper() == "OTHER")
                    {
                        sb.Append("<option value=\"OTHER\">[RESX:Other]</option>");
                        this.CreditCardOnly = false;
                        this.PayPalOnly = false;
                        this.POOnly = false;
                        this.DefaultPaymentOption = "OTHER";
                    }
                    else
                    {
                        // Any name other than BANK TRANSFER and OTHER, PAYPAL, PO and card names
                        // included, becomes an option whose value is the uppercased name and whose
                        // text is the name as configured.
                        sb.Append("<option value=\"" + split[i].ToUpper() + "\">" + split[i] + "</option>");
                        this.PayPalOnly = false;
                        this.POOnly = false;
                        this.OtherOnly = false;
                        this.DefaultPaymentOption = split[i].ToUpper();
                    }

                    // PAYPAL and PO also clear CreditCardOnly, so it stays true only when no entry
                    // is BANK TRANSFER, OTHER, PAYPAL or PO.
                    if (split[i].ToUpper() == "PAYPAL")
                    {
                        this.CreditCardOnly = false;
                        this.POOnly = false;
                        this.OtherOnly = false;
                        this.DefaultPaymentOption = split[i].ToUpper();
                    }

                    if (split[i].ToUpper() == "PO")
                    {
                        this.CreditCardOnly = false;
                        this.PayPalOnly = false;
                        this.OtherOnly = false;
                        this.DefaultPaymentOption = split[i].ToUpper();
                    }
                    // Recognized card names add their logo to the card image markup; other names
                    // add none.
                    switch (split[i].ToUpper())
                    {
                        case "VISA":
                            sbHidden += "<img src=\"" + this.ResolveUrl("~/DesktopModules/DrameTra/Commerce/images/icon_visa.gif") + "\" alt=\"Visa\" align=\"absmiddle\" />";
                            break;
                        case "MASTERCARD":
                            sbHidden += "<img src=\"" + this.ResolveUrl("~/DesktopModules/DrameTra/Commerce/images/icon_mc.gif") + "\" alt=\"Master Card\" align=\"absmiddle\" />";
                            break;
                        case "AMERICAN EXPRESS":
                            sbHidden += "<img src=\"" + this.ResolveUrl("~/DesktopModules/DrameTra/Commerce/images/icon_amex.gif") + "\" alt=\"American Express\" align=\"absmiddle\" />";
                            break;
                        case "DISCOVER":
                            sbHidden += "<img src=\"" + this.ResolveUrl("~/DesktopModules/DrameTra/Commerce/images/icon_disc.gif") + "\" alt=\"Discover\" align=\"absmiddle\" />";
                            break;
                    }

                }
            }


            // An empty setting also reaches here with CreditCardOnly true and gets CC. Three or
            // more split entries, empty ones included, clear the default.
            if (this.CreditCardOnly)
            {
                this.DefaultPaymentOption = "CC";
            }
            else if (split.GetUpperBound(0) > 1)
            {
                this.DefaultPaymentOption = string.Empty;
            }

            this.PayMethods = sb.ToString();
            this.litCCImages.Text = sbHidden;

        }

        /// <summary>
        /// Fills the item repeater and the totals from the temporary cart or from the saved order,
        /// then formats each total into its display string.
        /// </summary>
        private void BindOrder()
        {

            CartController objC = new CartController();
            if (_order == null)
            {
                // Cart rows for this shopper are bound straight from the data reader.
                this.rptOrder.DataSource = DotNetNuke.Professional.Commerce.Data.DataProvider.Instance().OrderTemp_List(this.ShopperId);
                this.rptOrder.DataBind();
                SubTotal = DotNetNuke.Professional.Commerce.Utilities.OrderUtils.GetSubTotal(ShopperId);

                Discount = objC.GetDiscount(CartKey, PortalId);

                if (Settings.CollectTax)
                {
                    Tax = objC.GetTaxAmount(this.BillingAddress, this.ShopperId, this.ModuleId, this.PortalId);
                }

                if (Settings.CollectShipping)
                {
                    Shipping = DotNetNuke.Professional.Commerce.Utilities.OrderUtils.GetShipAmount(this.ShopperId, this.PortalId);
                }

                // Same formula ProcessPayments uses for a new order; Misc is not part of it here.
                GrandTotal = (this.SubTotal - this.Discount) + (this.Tax + this.Shipping);
                dblGrandTotal = this.GrandTotal;

                // An empty cart sends the shopper back to this page's tab, and the redirect ends
                // the response before any payment handling.
                if (rptOrder.Items.Count <= 0)
                {
                    Response.Redirect(NavigateUrl(TabId));
                }
            }
            else
            {
                // Saved order: the items come from its details and all totals, Misc included, come
                // from its stored values.
                rptOrder.DataSource = _order.OrderDetails;
                rptOrder.DataBind();
                Tax = _order.Tax;
                Shipping = _order.Shipping;
                Misc = _order.Misc;
                Discount = _order.Disc;
                GrandTotal = _order.GrandTotal;
                dblGrandTotal = this.GrandTotal;
                SubTotal = _order.SubTotal;

            }

            sSubTotal = this.FormatMoney(this.SubTotal, this.ModuleId);
            sTax = this.FormatMoney(this.Tax, this.ModuleId);
            sShipping = this.FormatMoney(this.Shipping, this.ModuleId);
            sMisc = this.FormatMoney(this.Misc, this.ModuleId);
            sDiscount = this.FormatMoney(this.Discount, this.ModuleId);
            sGrandTotal = this.FormatMoney(this.GrandTotal, this.ModuleId);


        }

        private void BindYears()
        {
            // Each year is used as both the option value and the option text.
            for (int i = 0; i <= 15; i++)
            {
                this.ExpYears += "<option value=\"" + System.Convert.ToString(System.DateTime.Now.AddYears(i).Year) + "\">" + System.Convert.ToString(System.DateTime.Now.AddYears(i).Year) + "</option>";
            }
        }
    }
}
