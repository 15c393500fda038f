/*
 * Supplies a base class for commerce module controls that keeps a shopper's cart state in the
 * ASP.NET session and in cookies, and drives the checkout steps. The constructor hooks Page_Init,
 * which signs in a remembered shopper, builds the navigation URLs and the progress tracker markup,
 * and then handles whichever form was posted: registration, a billing and shipping address, or a
 * login. Cart, shopper, order, discount and customer values are read and written through
 * properties backed by Session keys, and some are mirrored to cookies, so derived controls and
 * later requests share them. The address properties ask a cart controller for fresh data on every
 * read, using the current user, cart key and portal.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Web.UI;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Host;
using DotNetNuke.Services.Log.EventLog;
using DotNetNuke.Security.Membership;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Services.Authentication;
using DotNetNuke.Professional.Commerce.Components;
using System.Collections;  

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Derived controls inherit the session-backed properties and the URL fields. Those fields stay
    /// empty until Page_Init has run.
    /// </summary>
    public class CartBase : CommerceModuleBase
    {
        #region " Variables "

        /// <summary>
        /// Set in Page_Init to the account step URL. It is empty before Init.
        /// </summary>
        public string CheckOutUrl = string.Empty;
        /// <summary>
        /// Set in Page_Init to the current tab's URL with no parameters.
        /// </summary>
        public string ProductsUrl = string.Empty;
        public string OrderFormUrl = string.Empty;
        /// <summary>
        /// The raw URL of the current request, including its query string, set in Page_Init.
        /// </summary>
        public string CurrentUrl = string.Empty;
        public string PaymentSelectUrl = string.Empty;
        /// <summary>
        /// Holds the HTML from GetProgressTracker, set in Page_Init. It is a single space when the
        /// request has no apv parameter.
        /// </summary>
        public string ProgressTracker = string.Empty;

        /// <summary>
        /// Ranges from 0 to 3, as chosen by GetCheckOutStep. It stays at its previous value, 0 by
        /// default (the cart stage), when apv holds a value the switch does not list.
        /// </summary>
        private int checkoutStep;

        #endregion

        #region " Constructor "

        /// <summary>
        /// Wires the page lifecycle handlers here, so every derived control gets the Init
        /// processing without calling it.
        /// </summary>
        public CartBase()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        #endregion

        #region " Properties "

        /// <summary>
        /// Reading returns an empty string when the session holds no key. Setting writes the value
        /// to the session and to a site-wide cookie named apck under the key apck-key. The getter
        /// reads only the session and never reads the cookie back.
        /// </summary>
        public string CartKey {
            get {
                if (Session["CartKey"] == null) {
                    return string.Empty;
                }
                return Convert.ToString(Session["CartKey"]);
            }
            set {
                HttpCookie apck = new HttpCookie("apck");
                apck.Path = "/";
                apck["apck-key"] = value;
                Response.Cookies.Add(apck);
                Session["CartKey"] = value;
            }
        }

        /// <summary>
        /// Creates a new Guid on the first read in a session and returns that same Guid on every
        /// later read, until it is set or the session ends.
        /// </summary>
        public Guid ShopperId {
            get {
                if (Session["ShopperId"] == null) {
                    Session["ShopperId"] = Guid.NewGuid();
                    return (Guid)Session["ShopperId"];
                } else {
                    return (Guid)Session["ShopperId"];
                }
            }
            set {
                Session["ShopperId"] = value;
            }
        }

        /// <summary>
        /// A value of -1 means no shopper user is stored. Page_Init treats any value above 0 as a
        /// user to sign in.
        /// </summary>
        public int ShopperUserId {
            get {
                if (Session["ShopperUserId"] == null) {
                    return -1;
                } else {
                    return Convert.ToInt32(Session["ShopperUserId"]);
                }
            }
            set {
                Session["ShopperUserId"] = value;
            }
        }

        /// <summary>
        /// The OrderId cookie takes priority over the session. When the cookie exists, its value is
        /// parsed, and an unparsable value gives Guid.Empty without falling back to the session.
        /// The session is used only when there is no cookie, and Guid.Empty is returned when the
        /// session entry is also missing.
        /// </summary>
        public Guid OrderId {
            get {
                if (Request.Cookies["OrderId"] == null) {
                    if ((Session["OrderId"] == null)) {
                        return Guid.Empty;
                    } else {
                        return new Guid(Session["OrderId"].ToString());
                    }
                }
                try {
                    return new Guid(Request.Cookies["OrderId"].Value.ToString());
                } catch {
                    return Guid.Empty;
                }
            }
            // Assigning Guid.Empty clears the session entry and expires the cookie by back-dating
            // it one day; any other value is stored in both. No expiry is set in the other case,
            // so the cookie lasts only for the browser session.
            set {
                if (value == Guid.Empty) {
                    Session["OrderId"] = null;
                    Response.Cookies["OrderId"].Expires = DateTime.Now.AddDays(-1);
                } else {
                    Session["OrderId"] = value;
                    Response.Cookies["OrderId"].Value = value.ToString();
                }
            }
        }

        /// <summary>
        /// Returns 0 when no discount amount is stored.
        /// </summary>
        public double DiscAmount {
            get {
                if (Session["DiscAmount"] != null) {
                    return Convert.ToDouble(Session["DiscAmount"]);
                } else {
                    return 0;
                }
            }
            set {
                Session["DiscAmount"] = value;
            }
        }

        /// <summary>
        /// Returns 0 when no discount id is stored. The stored value is converted to a 16-bit
        /// integer before being widened to int.
        /// </summary>
        public int DiscId {
            get {
                if (Session["DiscId"] != null) {
                    return Convert.ToInt16(Session["DiscId"]);
                } else {
                    return 0;
                }
            }
            set {
                Session["DiscId"] = value;
            }
        }

        /// <summary>
        /// Looks in the session first, then the APCustId cookie, and returns -1 if neither has a
        /// value. Setting stores the id in the session and in a cookie that expires 120 days from
        /// now, so a returning visitor's id is still found from the cookie after the session has
        /// ended.
        /// </summary>
        public int CustomerId {
            get {
                if (Session["APCustId"] == null) {
                    if (Request.Cookies["APCustId"] != null) {
                        return Convert.ToInt32(Request.Cookies["APCustId"].Value);
                    }
                    return -1;
                } else {
                    return Convert.ToInt32(Session["APCustId"]);
                }
            }
            set {
                Session["APCustId"] = value;
                Response.Cookies["APCustId"].Value = Convert.ToString(value);
                Response.Cookies["APCustId"].Expires = DateTime.Now.AddDays(120);
            }
        }

        /// <summary>
        /// Built fresh on every read by asking CartController for the BillTo address of the current
        /// user and cart, so repeated reads repeat the lookup.
        /// </summary>
        public AddressInfo BillingAddress {
            get {
                CartController ctrl = new CartController();
                return ctrl.FillAddresses(this.CurrentUser, "BillTo", this.CartKey, this.PortalId);
            }
        }

        /// <summary>
        /// Uses the same lookup as BillingAddress, but with the ShipTo address type.
        /// </summary>
        public AddressInfo ShippingAddress {
            get {
                CartController ctrl = new CartController();
                return ctrl.FillAddresses(this.CurrentUser, "ShipTo", this.CartKey, this.PortalId);
            }
        }

        /// <summary>
        /// These order totals have no session storage. They hold values only for the lifetime of
        /// this control instance.
        /// </summary>
        public decimal GrandTotal { get; set; }

        public decimal SubTotal { get; set; }

        public decimal Tax { get; set; }

        public decimal Discount { get; set; }

        public decimal Shipping { get; set; }

        public decimal Misc { get; set; }

        public string OrderNotes { get; set; }

        /// <summary>
        /// Reads the oid query string parameter. A missing value and a malformed value both give
        /// Guid.Empty, so callers cannot tell the two apart.
        /// </summary>
        public Guid OrderGuid {
            get {
                Guid oid;
                if (Request.QueryString["oid"] != null) {
                    try {
                        oid = new Guid(Request.QueryString["oid"]);
                    } catch {
                        oid = Guid.Empty;
                    }
                } else {
                    return Guid.Empty;
                }
                return oid;
            }
        }

        #endregion

        #region " Methods "

        /// <summary>
        /// Clears the discount and both stored address strings, then empties CartKey through its
        /// setter, which also writes an apck cookie with an empty key. ShopperId, OrderId and
        /// CustomerId are left unchanged.
        /// </summary>
        public void KillSession() {
            Session["DiscAmount"] = null;
            Session["DiscId"] = null;
            Session["billAddress"] = null;
            Session["shipAddress"] = null;
            this.CartKey = string.Empty;
        }

        /// <summary>
        /// Returns a single space when no apv parameter is present. Otherwise it sets checkoutStep
        /// and writes one span for each stage (Cart, Account, Payment, Finished) with separators
        /// between them. A stage before the current step gets track-item-complete, the current
        /// stage gets track-item-current, and later stages stay plain. The labels are written as
        /// [RESX:...] tokens, not as resolved text.
        /// </summary>
        public string GetProgressTracker() {
            if (Request.Params["apv"] == null) { return " "; }

            this.GetCheckOutStep();

            string vType = Request.Params["apv"].ToString();

            StringBuilder progressTracker = new StringBuilder();

            // Example: apv=payment_select gives step 2. Cart and Account render as complete, and
            // the separator after Account is complete-current. Payment is current and is followed
            // by a current separator, and Finished is plain.
            if (checkoutStep == 0) {
                progressTracker.Append("<span class=\"track-item track-item-start track-item-current\"><i></i><span>[RESX:Tracker:Cart]</span></span>");
                progressTracker.Append("<span class=\"track-item track-sep-current\"></span>");
            } else {
                progressTracker.Append("<span class=\"track-item track-item-start track-item-complete\"><i></i><span>[RESX:Tracker:Cart]</span></span>");
            }
            // The separator after Cart is written here only when the step is past Cart. At step 0
            // it was already written above as track-sep-current.
            if (checkoutStep == 1) {
                progressTracker.Append("<span class=\"track-item track-sep-complete-current\"></span>");
            } else if (checkoutStep > 1) {
                progressTracker.Append("<span class=\"track-item track-sep-complete\"></span>");
            }

            // Each later stage writes its own trailing separator. It uses the complete-current
            // variant when the next stage is the current one.
            if (checkoutStep == 1) {
                progressTracker.Append("<span class=\"track-item track-item-current\"><i></i><span>[RESX:Tracker:Account]</span></span>");
                progressTracker.Append("<span class=\"track-item track-sep-current\"></span>");
            } else if (checkoutStep < 1) {
                progressTracker.Append("<span class=\"track-item track-item\"><i></i><span>[RESX:Tracker:Account]</span></span>");
                progressTracker.Append("<span class=\"track-item track-sep\"></span>");
            } else if (checkoutStep > 1) {
                progressTracker.Append("<span class=\"track-item track-item-complete\"><i></i><span>[RESX:Tracker:Account]</span></span>");

                if (checkoutStep == 2) {
                    progressTracker.Append("<span class=\"track-item track-sep-complete-current\"></span>");
                } else {
                    progressTracker.Append("<span class=\"track-item track-sep-complete\"></span>");
                }
            }

            if (checkoutStep == 2) {
                progressTracker.Append("<span class=\"track-item track-item-current\"><i></i><span>[RESX:Tracker:Payment]</span></span>");
                progressTracker.Append("<span class=\"track-item track-sep-current\"></span>");
            } else if (checkoutStep < 2) {
                progressTracker.Append("<span class=\"track-item\"><i></i><span>[RESX:Tracker:Payment]</span></span>");
                progressTracker.Append("<span class=\"track-item track-sep\"></span>");
            } else if (checkoutStep > 2) {
                progressTracker.Append("<span class=\"track-item track-item-complete\"><i></i><span>[RESX:Tracker:Payment]</span></span>");

                if (checkoutStep == 3) {
                    progressTracker.Append("<span class=\"track-item track-sep-complete-current\"></span>");
                } else {
                    progressTracker.Append("<span class=\"track-item track-sep-complete\"></span>");
                }
            }

            // Finished has no trailing separator because it is the last stage.
            if (checkoutStep == 3) {
                progressTracker.Append("<span class=\"track-item track-item-finish track-item-current\"><i></i><span>[RESX:Tracker:Finished]</span></span>");
            } else if (checkoutStep < 3) {
                progressTracker.Append("<span class=\"track-item track-item-finish track-item\"><i></i><span>[RESX:Tracker:Finished]</span></span>");
            } else if (checkoutStep > 3) {
                progressTracker.Append("<span class=\"track-item track-item-finish track-item-current\"><i></i><span>[RESX:Tracker:Finished]</span></span>");
            }

            return progressTracker.ToString();
        }

        /// <summary>
        /// Callers must make sure apv is present, as GetProgressTracker does; otherwise ToString is
        /// called on null and throws. Matching is case-sensitive, and both cart and orderitems map
        /// to the first stage.
        /// </summary>
        private void GetCheckOutStep() {

            string vType = Request.Params["apv"].ToString();

            switch (vType) {
                case "cart":
                case "orderitems":
                    checkoutStep = 0;
                    break;
                case "account":
                    checkoutStep = 1;
                    break;
                case "payment_select":
                    checkoutStep = 2;
                    break;
                case "finished":
                    checkoutStep = 3;
                    break;
            }
        }

        #endregion

        #region " Events "

        /// <summary>
        /// Runs all checkout request handling during Init, before Load. The order of steps matters.
        /// First the remembered shopper is signed in, then the URLs and tracker are built. Next the
        /// posted form is handled, depending on whether the request is authenticated, and last the
        /// hidden shopper key field is registered.
        /// </summary>
        private void Page_Init(object sender, EventArgs e)
        {
            // Sets the module's resource file to one shared file for every control that derives
            // from this class.
            this.LocalResourceFile = "~/DesktopModules/DrameTra/Commerce/App_LocalResources/SharedResources.resx";
            //Check for existing user shopper
            DotNetNuke.Entities.Users.UserController userController;
            UserInfo currentUser;

            // When a ShopperUserId is stored and the request is not authenticated, that user is
            // logged in through UserLogin and given a persistent forms-authentication cookie.
            if (ShopperUserId > 0 && !Request.IsAuthenticated)
            {
                userController = new DotNetNuke.Entities.Users.UserController();
                currentUser = userController.GetUser(base.PortalId, ShopperUserId);
                DotNetNuke.Entities.Users.UserController.UserLogin(base.PortalId, currentUser, PortalSettings.PortalName, Request.UserHostAddress, true);
                System.Web.Security.FormsAuthentication.SetAuthCookie(currentUser.Username, true);
            }

            // These URLs differ only in their apv value. They all use the same TabId, so every
            // checkout step renders on one page.
            CheckOutUrl = NavigateUrl(TabId, "apv=account");
            PaymentSelectUrl = NavigateUrl(TabId, "apv=payment_select");

            ProductsUrl = NavigateUrl(this.TabId);
            CurrentUrl = Request.RawUrl;
            ProgressTracker = this.GetProgressTracker();

            if (Request.IsAuthenticated)
            {
                // The Context.Items entry marks the registration as handled for this request. If
                // several controls derived from this class are on the page, only the first one
                // processes the apreg post.
                if (Request.Form["apreg"] != null & this.Context.Items["apreg"] == null)
                {
                    this.Context.Items.Add("apreg", "true");
                    // For a signed-in user, the apreg_ fields are saved against the current user
                    // using the field rules in apreg-auth.json. The apship_ fields are then saved
                    // using the apbill.json rules, before the redirect to payment selection.
                    Hashtable authConfig = DotNetNuke.Professional.Commerce.Utilities.JSON.JSONToHashTable(DotNetNuke.Professional.Commerce.Utilities.Common.GetFile(Server.MapPath("~/DesktopModules/DrameTra/Commerce/config/apreg-auth.json")));
                    AccountController.HandleAddress("apreg_", ShopperId, this.CartKey, this.CurrentUser, base.PortalId, base.ModuleId, Request.Form, authConfig);

                    Hashtable billConfig = DotNetNuke.Professional.Commerce.Utilities.JSON.JSONToHashTable(DotNetNuke.Professional.Commerce.Utilities.Common.GetFile(Server.MapPath("~/DesktopModules/DrameTra/Commerce/config/apbill.json")));
                    AccountController.HandleAddress("apship_", ShopperId, this.CartKey, this.CurrentUser, base.PortalId, base.ModuleId, Request.Form, billConfig);
                    // Passing false lets the request continue after the redirect header is set, so
                    // the later blocks in this method still run.
                    Response.Redirect(NavigateUrl(TabId, "apv=payment_select"), false);
                }

                //The user is already logged in and posted a billing address
                if (Request.Form["apbill"] != null)
                {
                    // Each apbill_ field has its prefix removed and is lower-cased before it is
                    // looked up in the config. A field fails only when the config marks it
                    // required and its value is empty. Fields not listed in the config are kept
                    // but never checked, and only fields that were actually posted are checked.
                    Hashtable billConfig = DotNetNuke.Professional.Commerce.Utilities.JSON.JSONToHashTable(DotNetNuke.Professional.Commerce.Utilities.Common.GetFile(Server.MapPath("~/DesktopModules/DrameTra/Commerce/config/apbill.json")));
                    Dictionary<string, string> bill = new Dictionary<string, string>();
                    bool valid = true;
                    foreach (string k in Request.Form.AllKeys)
                    {
                        if (k.StartsWith("apbill_"))
                        {
                            string key = k.Replace("apbill_", string.Empty).ToLowerInvariant();
                            string val = Request.Form[k];

                            if (billConfig.ContainsKey(key))
                            {
                                Hashtable kv = (Hashtable)billConfig[key];
                                if (Boolean.Parse(kv["required"].ToString()) & string.IsNullOrEmpty(val))
                                {
                                    valid = false;
                                }
                            }

                            bill.Add(key, val);
                        }
                    }

                    // The stored address uses the original mixed-case form names (apbill_Name,
                    // apbill_Street and so on) instead of the validated dictionary, and Region
                    // goes into the state element. The same string goes into both session slots,
                    // so the ship address defaults to the billing address.
                    if (bill.Count > 0 & valid)
                    {
                        StringBuilder sb = new StringBuilder();
                        sb.Append("<address>");
                        sb.Append("<name>");
                        sb.Append(Request.Form["apbill_Name"]);
                        sb.Append("</name>");
                        sb.Append("<street>");
                        sb.Append(Request.Form["apbill_Street"]);
                        sb.Append("</street>");
                        sb.Append("<city>");
                        sb.Append(Request.Form["apbill_City"]);
                        sb.Append("</city>");
                        sb.Append("<state>");
                        sb.Append(Request.Form["apbill_Region"]);
                        sb.Append("</state>");
                        sb.Append("<postalcode>");
                        sb.Append(Request.Form["apbill_PostalCode"]);
                        sb.Append("</postalcode>");
                        sb.Append("<country>");
                        sb.Append(Request.Form["apbill_Country"]);
                        sb.Append("</country>");
                        sb.Append("</address>");
                        Session["billAddress"] = sb.ToString();
                        Session["shipAddress"] = sb.ToString();

                        //Collect a separate ship address when one was posted
                        if (Request.Form["apship"] != null)
                        {
                            //store the ship address in the session object
                            Dictionary<string, string> ship = new Dictionary<string, string>();
                            // Ship fields are checked against the billing config and share the
                            // valid flag. A missing required ship field therefore fails the whole
                            // submission, even though the billing address is already in the
                            // session.
                            foreach (string k in Request.Form.AllKeys)
                            {
                                if (k.StartsWith("apship_"))
                                {
                                    string key = k.Replace("apship_", string.Empty).ToLowerInvariant();
                                    string val = Request.Form[k];

                                    if (billConfig.ContainsKey(key))
                                    {
                                        Hashtable kv = (Hashtable)billConfig[key];
                                        if (Boolean.Parse(kv["required"].ToString()) & string.IsNullOrEmpty(val))
                                        {
                                            valid = false;
                                        }
                                    }

                                    ship.Add(key, val);
                                }
                            }

                            // Only in this case is shipAddress replaced; otherwise it keeps its
                            // copy of the billing address.
                            if (ship.Count > 0 & valid)
                            {
                                sb = new StringBuilder();
                                sb.Append("<address>");
                                sb.Append("<name>");
                                sb.Append(Request.Form["apship_Name"]);
                                sb.Append("</name>");
                                sb.Append("<street>");
                                sb.Append(Request.Form["apship_Street"]);
                                sb.Append("</street>");
                                sb.Append("<city>");
                                sb.Append(Request.Form["apship_City"]);
                                sb.Append("</city>");
                                sb.Append("<state>");
                                sb.Append(Request.Form["apship_Region"]);
                                sb.Append("</state>");
                                sb.Append("<postalcode>");
                                sb.Append(Request.Form["apship_PostalCode"]);
                                sb.Append("</postalcode>");
                                sb.Append("<country>");
                                sb.Append(Request.Form["apship_Country"]);
                                sb.Append("</country>");
                                sb.Append("</address>");
                                Session["shipAddress"] = sb.ToString();
                            }
                        }

                        // valid can be false here only if the ship fields failed, because the
                        // billing check has already passed. Both outcomes redirect with false, so
                        // the rest of Init still runs.
                        if (valid)
                        {
                            Response.Redirect(NavigateUrl(TabId, "apv=payment_select"), false);
                        }
                        else
                        {
                            Response.Redirect(NavigateUrl(TabId, "msg=1"), false);
                        }
                    }
                    else
                    {
                        // Reached when no apbill_ fields were posted or a required billing field
                        // was empty. It redirects back to the tab with msg=1.
                        Response.Redirect(NavigateUrl(TabId, "msg=1"), false);
                    }
                }
            }
            else
            {
                // Uses the same once-per-request guard as the authenticated branch.
                if (Request.Form["apreg"] != null & this.Context.Items["apreg"] == null)
                {
                    this.Context.Items.Add("apreg", "true");
                    Hashtable apreg = DotNetNuke.Professional.Commerce.Utilities.JSON.JSONToHashTable(DotNetNuke.Professional.Commerce.Utilities.Common.GetFile(Server.MapPath("~/DesktopModules/DrameTra/Commerce/config/apreg.json")));

                    //Register Account
                    int i = Professional.Commerce.Components.AccountController.HandleNewUser(base.PortalId, base.ModuleId, Request.Form, apreg);
                    // HandleNewUser receives the apreg.json rules and returns an id. Addresses are
                    // saved only for a positive id; for any other result no redirect is issued and
                    // the page renders normally.
                    if (i > 0)
                    {
                        //Save Records
                        AccountController.HandleAddress("apreg_", ShopperId, this.CartKey, UserController.GetShopper(PortalId, i), PortalId, base.ModuleId, Request.Form, apreg);

                        //Save shipping address
                        Hashtable billConfig = DotNetNuke.Professional.Commerce.Utilities.JSON.JSONToHashTable(DotNetNuke.Professional.Commerce.Utilities.Common.GetFile(Server.MapPath("~/DesktopModules/DrameTra/Commerce/config/apbill.json")));
                        // The addresses are attached to the shopper record fetched for the new id,
                        // not to CurrentUser, because the request is still anonymous. GetShopper
                        // is called once for each of the two saves.
                        AccountController.HandleAddress("apship_", ShopperId, this.CartKey, UserController.GetShopper(PortalId, i), PortalId, base.ModuleId, Request.Form, billConfig);

                        Response.Redirect(NavigateUrl(TabId, "apv=payment_select"), false);
                    }
                }

                //Authenticate the user from the posted login form
                if (Request.Form["aplogin"] != null)
                {
                    string username = string.Empty;
                    string password = string.Empty;

                    // The username and password are trimmed before validation.
                    username = Request.Form["aplogin_Username"].Trim();
                    password = Request.Form["aplogin_Password"].Trim();
                    var status = new UserLoginStatus();
                    EventLogController eventLog = new EventLogController();
                    // ValidateUser reports its outcome through status. objUserInfo is used only
                    // when status is one of the accepted values below.
                    UserInfo objUserInfo = DotNetNuke.Entities.Users.UserController.ValidateUser(
                        base.PortalId, username, password, string.Empty, PortalSettings.PortalName, Request.UserHostAddress, ref status);

                    // Any of these four statuses counts as a successful login, including the
                    // insecure admin and host password statuses. The redirect that follows uses
                    // the one-argument overload, which ends the response, so nothing after it in
                    // Init runs.
                    if (status == UserLoginStatus.LOGIN_SUCCESS | status == UserLoginStatus.LOGIN_SUPERUSER | status == UserLoginStatus.LOGIN_INSECUREADMINPASSWORD | status == UserLoginStatus.LOGIN_INSECUREHOSTPASSWORD)
                    {
                        //Log the user in
                        DotNetNuke.Entities.Users.UserController.UserLogin(base.PortalId, objUserInfo, PortalSettings.PortalName, HttpContext.Current.Request.UserHostAddress, true);
                        //Reload the page
                        Response.Redirect(Request.RawUrl);
                    }
                    else if (status == UserLoginStatus.LOGIN_FAILURE)
                    {
                        // Only LOGIN_FAILURE produces the msg=1 redirect. Other statuses fall
                        // through with no redirect.
                        Response.Redirect(NavigateUrl(TabId, "msg=1"), false);
                    }
                }
            }
            // Runs for every request that has a cart key and reaches this point, including those
            // that issued a redirect with false. The shopper id and cart key are joined with a |
            // and passed to GetShopperKey. The result is registered as the hidden field amapck, so
            // it posts back with the page's form.
            if (!string.IsNullOrEmpty(CartKey)) {
                string key = CartController.GetShopperKey(ShopperId.ToString() + "|" + CartKey);
                Page.ClientScript.RegisterHiddenField("amapck", key);
            }
        }

        #endregion

        #region " Page Events "

        /// <summary>
        /// This handler is empty; all the work happens in Page_Init, which the constructor wires
        /// alongside it.
        /// </summary>
        private void Page_Load(object sender, EventArgs e)
        {
        }

        #endregion
    }
}
