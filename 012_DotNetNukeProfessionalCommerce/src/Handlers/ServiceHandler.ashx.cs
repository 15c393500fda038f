/*
 * Serves the storefront's AJAX calls. Each request carries an "action" parameter, ProcessRequest
 * picks the matching private method, and that method's JSON-like string is written back as plain
 * text. The cart methods share the inherited CartKey, ShopperId, PortalId and ModuleId, and
 * AddToCart writes the returned cart key back to CartKey. ApplyDiscount and UpdateQty change
 * stored cart rows and then answer with GetCart's full cart JSON. Login, PasswordRecovery and
 * CheckUserName use the platform's user and membership APIs rather than the cart.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Web;

using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Professional.Commerce.Utilities.Html;
using DotNetNuke.Security.Membership;
using DotNetNuke.Services.Localization;
using DotNetNuke.Services.Log.EventLog;
using DotNetNuke.Services.Mail;
using Localization = DotNetNuke.Services.Localization.Localization;

namespace DotNetNuke.Professional.Commerce.Handlers
{
    using UserController = DotNetNuke.Entities.Users.UserController;

    /// <summary>
    /// Request handler whose actions all read properties inherited from HandlerBase (Params,
    /// Settings, CurrentUser, UserId, PS, the cart and portal ids), so they are only called after
    /// the base processing in ProcessRequest.
    /// </summary>
    public class ServiceHandler : HandlerBase
    {
        public override void ProcessRequest(HttpContext context)
        {
            // Base processing runs before any action is dispatched, because every action reads the
            // inherited properties.
            base.ProcessRequest(context);

            // Stays empty for an unknown action, or for "disc" when there is no shopper, so the
            // response body is then empty.
            string res = string.Empty;

            string action = "none";

            // A missing or empty action parameter leaves "none", which matches no case below.
            if (Params["action"] != null && !string.IsNullOrEmpty(Convert.ToString(this.Params["action"])))
            {
                // Action names are lower-cased before matching, so "Login" and "LOGIN" both reach
                // Login.
                action = Params["action"].ToString().ToLowerInvariant();
            }

            switch (action)
            {
                case "login":
                    res = this.Login();
                    break;
                case "pass":
                    res = this.PasswordRecovery();
                    break;
                case "qty":
                    res = UpdateQty();
                    break;
                case "del":
                    res = DeleteItem();
                    break;
                case "add":
                    res = AddToCart();
                    break;
                case "disc":
                    // A discount is only tried once a shopper id exists, because ApplyDiscount
                    // reads the subtotal and the cart rows by ShopperId.
                    if (this.ShopperId != Guid.Empty)
                    {
                        res = this.ApplyDiscount();
                    }
                    break;
                case "cart":
                    res = GetCart();
                    break;
                case "checkuname":
                    res = CheckUserName();
                    break;
            }

            // Every action answers as text/plain, even when the body is JSON text.
            context.Response.ContentType = "text/plain";
            context.Response.Write(res);
        }

        /// <summary>
        /// Adds qty units of the product found by sku to the cart. It first picks a discount code:
        /// the one posted as "disc" or, failing that, an active discount that needs no code and
        /// whose role and prior-purchase requirements the current user meets. It returns a JSON
        /// flag saying whether the product has properties. A missing sku gives an error object, and
        /// an empty sku or an unknown product gives an empty string.
        /// </summary>
        private string AddToCart()
        {
            StringBuilder sb = new StringBuilder();

            string sku = string.Empty;
            if (this.Params["sku"] != null)
            {
                sku = this.Params["sku"].ToString();
            }
            else
            {
                return "{\"result\":\"Invalid sku\"}";
            }

            // One unit is added when qty is absent. A non-numeric qty makes int.Parse throw.
            int qty = 1;
            if (this.Params["qty"] != null)
            {
                qty = int.Parse(this.Params["qty"].ToString());
            }

            // A posted disc code is used as given and turns off the auto-apply search below. This
            // method does not check it.
            string discountCode = string.Empty;
            if (this.Params["disc"] != null)
            {
                discountCode = this.Params["disc"].ToString();
            }

            // An empty sku skips all of this, and the method returns the empty builder text.
            if (!string.IsNullOrEmpty(sku))
            {
                // find productid from sku
                ProductController productController = new ProductController();
                // The local catalogue is searched with the URL-encoded SKU. The external-source
                // lookup below receives the raw SKU.
                string encSku = HttpUtility.UrlEncode(sku, Encoding.Default);
                ProductInfo product = productController.Product_Get(this.PortalId, this.ModuleId, encSku);
                // The external product source is tried only when the local lookup finds nothing
                // and a PDSSource is configured.
                if (product == null && !string.IsNullOrEmpty(this.Settings.PDSSource))
                {
                    product = productController.Product_GetFromSource(this.PortalId, this.ModuleId, sku);
                }

                if (product != null)
                {
                    // check for autoapply discounts
                    if (string.IsNullOrEmpty(discountCode))
                    {
                        DiscountController discountController = new DiscountController();
                        // Discounts are tried in order. One that is active and needs no code sets
                        // discountCode, and the requirement checks may clear it again, which lets
                        // the next discount be tried. Once one survives, the empty-code test skips
                        // all later discounts.
                        foreach (DiscountInfo d in discountController.DiscountsForProduct(this.PortalId, product.ProductId))
                        {
                            if (string.IsNullOrEmpty(discountCode) && !d.DiscountCodeRequired && d.Active)
                            {
                                discountCode = d.DiscountCode;

                                // hasRequired* records that the discount lists any requirement of
                                // that kind, and hasReq*Match records that this user meets at
                                // least one of them.
                                bool hasRequiredRoles = false;
                                bool hasReqRoleMatch = false;

                                using (IDataReader dr = DataProvider.Instance().Discount_ListReqRoles(d.DiscountId))
                                {
                                    // The current user is read once per discount, and its roles
                                    // are only tested when UserId is above zero.
                                    UserInfo reqUser = UserController.GetCurrentUserInfo();

                                    while (dr.Read())
                                    {
                                        hasRequiredRoles = true;

                                        // Users with UserId of zero or less never match a required
                                        // role, so a role-restricted discount is cleared for them.
                                        if (this.UserId > 0)
                                        {
                                            if (reqUser.IsInRole(((IDataRecord)dr)["RoleName"].ToString()))
                                            {
                                                hasReqRoleMatch = true;
                                            }
                                        }
                                    }

                                    dr.Close();
                                }

                                bool hasRequiredProducts = false;
                                bool hasReqProdMatch = false;

                                using (IDataReader dr = DataProvider.Instance().Discount_ListReqProducts(d.DiscountId))
                                {
                                    while (dr.Read())
                                    {
                                        // The existence of a requirement row is recorded even for
                                        // anonymous users, so their product-restricted discounts
                                        // end up cleared.
                                        hasRequiredProducts = true;

                                        if (this.UserId > 0)
                                        {
                                            // Each required-product row gives a qualifying window.
                                            // A paid order counts only if DatePaid lies strictly
                                            // between the two bounds, so an order paid exactly at
                                            // either bound does not count.
                                            DateTime startDate = DateTime.Parse(((IDataRecord)dr)["QualifyStartDate"].ToString());
                                            DateTime endDate = DateTime.Parse(((IDataRecord)dr)["QualifyEndDate"].ToString());

                                            // Reads this user's order lines for product.ProductId
                                            // and tests each DatePaid against the row's window.
                                            using (IDataReader dr2 = DataProvider.Instance().OrderDetails_ListByProductIdForUser(this.PortalId, product.ProductId, this.UserId))
                                            {
                                                while (dr2.Read())
                                                {
                                                    if (DateTime.Parse(((IDataRecord)dr2)["DatePaid"].ToString()) > startDate && DateTime.Parse(((IDataRecord)dr2)["DatePaid"].ToString()) < endDate)
                                                    {
                                                        hasReqProdMatch = true;
                                                    }
                                                }
                                            }
                                        }
                                    }

                                    dr.Close();
                                }

                                // Each requirement kind that is present must be met, and when both
                                // kinds are present both must be met. A discount with no
                                // requirements keeps its code. Example: roles required and
                                // matched, but products required and not matched, sets the code
                                // and then clears it, leaving it empty.
                                if (hasRequiredRoles)
                                {
                                    if (hasReqRoleMatch)
                                    {
                                        discountCode = d.DiscountCode;
                                    }
                                    else
                                    {
                                        discountCode = string.Empty;
                                    }
                                }
                                if (hasRequiredProducts)
                                {
                                    if (hasReqProdMatch)
                                    {
                                        discountCode = d.DiscountCode;
                                    }
                                    else
                                    {
                                        discountCode = string.Empty;
                                    }
                                }
                                if (hasRequiredRoles && hasRequiredProducts)
                                {
                                    if (hasReqProdMatch && hasReqRoleMatch)
                                    {
                                        discountCode = d.DiscountCode;
                                    }
                                    else
                                    {
                                        discountCode = string.Empty;
                                    }
                                }
                            }
                        }
                    }

                    // add to cart
                    if (product == null)
                    {
                        return "{\"result\":false,\"hasProperties\":false}";
                    }

                    // The cart key returned by AddToCart replaces CartKey, so the rest of this
                    // request uses the cart that received the item.
                    this.CartKey = CartController.AddToCart(this.CartKey,
                                                            this.ShopperId,
                                                            this.PortalId,
                                                            this.ModuleId,
                                                            this.CurrentUser.UserId,
                                                            qty,
                                                            product.ProductId,
                                                            discountCode,
                                                            sku);

                    var properties = new PropertiesController();

                    // hasProperties reports whether the product has at least one listed property.
                    var propertieslist= properties.ListProperties(this.PortalId, 0, product.ProductId.ToString(), false);
                    if (propertieslist.Count > 0)
                    { return "{\"result\":true,\"hasProperties\":true}";
                    }
                    else
                    { return "{\"result\":true,\"hasProperties\":false}";
                    }

                    
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Checks the posted code against the total and per-user usage limits, the active flag and
        /// each restriction. It then records the discount either on one cart line (when a product
        /// restriction matched) or on the whole cart. On success it returns one JSON object with
        /// success plus the cart fields from GetCart. A failed check returns the localized
        /// invalid-code text, and an unknown code returns {}.
        /// </summary>
        private string ApplyDiscount()
        {
            StringBuilder sb = new StringBuilder();

            DiscountInfo d = null;
            DiscountController dCtrl = new DiscountController();
            decimal actualDiscount = 0;
            // The subtotal is read up front and used for percent discounts that apply to the whole
            // cart.
            var subTotal = OrderUtils.GetSubTotal(this.ShopperId);

            string discCode = string.Empty;
            if (this.Params["code"] != null)
            {
                discCode = this.Params["code"].ToString();
            }

            // A missing or empty code is rejected before any lookup.
            if (string.IsNullOrEmpty(discCode))
            {
                return "{\"result\":\"Invalid code\"}";
            }
            // Every later failed check returns this localized text rather than a JSON object.
            var badResult = Utilities.Localization.GetSharedResource("[RESX:InvalidCode]", false);

            // The opening brace is written before the lookup, so an unknown code yields the empty
            // object {}.
            sb.Append("{");

            d = dCtrl.Discount_GetByCode(discCode, this.PortalId, this.ModuleId);

            if (d != null)
            {
                // check against total usage
                if (d.TotalUsageCount >= d.TotalMaxUsage)
                {
                    return badResult;
                }

                // check active flag
                if (!d.Active)
                {
                    return badResult;
                }

                // check against user usage
                int userUsage = DataProvider.Instance().Discount_UserUsageCount(this.UserId, d.DiscountId);
                // The same >= rule applies per user. With UserMaxUsage 1, a second use by the same
                // UserId is rejected.
                if (userUsage >= d.UserMaxUsage)
                {
                    return badResult;
                }

                // check requirements
                List<DiscountRestrictionTypeInfo> discountRestrictionTypeList = dCtrl.Discount_GetRestrictions(d.DiscountId);

                bool discountApplied = false;

                UserInfo currentUser = UserController.GetCurrentUserInfo();

                // With no restrictions the discount covers the whole cart. A DiscountAmount above
                // zero is used as given and takes precedence. Otherwise DiscountPercent is applied
                // to the subtotal.
                if (discountRestrictionTypeList.Count == 0)
                {
                    if (d.DiscountAmount > 0)
                    {
                        actualDiscount = d.DiscountAmount;
                    }
                    else if (d.DiscountPercent > 0)
                    {
                        actualDiscount = subTotal * (d.DiscountPercent / 100);
                    }

                    discountApplied = true;
                }
                else
                {
                    // discount on product
                    // check for product restrictions
                    // then apply discounts to the cart product

                    Guid itemId = Guid.Empty;
                    decimal DiscountedPrice = 0;
                    int qty = 0;
                    decimal price = 0;
                    // For restricted discounts discountApplied starts true. A product restriction
                    // found in the cart sets it to false, which here means the discount goes on
                    // that cart line instead of the whole cart.
                    discountApplied = true;

                    // All restrictions must pass. The first one that fails returns badResult at
                    // once, and later restrictions are not checked.
                    foreach (DiscountRestrictionTypeInfo drt in discountRestrictionTypeList)
                    {
                        switch (drt.restrictType)
                        {
                            case (int)RestrictionType.Product:
                                #region " product restriction"
                                bool productApplied = false;

                                // Scans the shopper's cart rows for the restricted product. When
                                // several rows match, the last one read supplies itemId, qty and
                                // price.
                                using (IDataReader dr = DataProvider.Instance().OrderTemp_List(this.ShopperId))
                                {
                                    while (dr.Read())
                                    {
                                        Guid productId = new Guid(((IDataRecord)dr)["ProductId"].ToString());
                                        // objectId holds the product GUID as text, and a value
                                        // that is not a GUID makes the Guid constructor throw.
                                        if (productId == new Guid(drt.objectId))
                                        {
                                            productApplied = true;
                                            itemId = new Guid(((IDataRecord)dr)["OrderItemId"].ToString());
                                            qty = int.Parse(((IDataRecord)dr)["Qty"].ToString());
                                            price = decimal.Parse(((IDataRecord)dr)["price"].ToString());
                                            discountApplied = false;
                                        }
                                    }
                                    dr.Close();
                                }

                                // A product restriction whose product is not in the cart rejects
                                // the code.
                                if (!productApplied)
                                {
                                    return badResult;
                                }
                                #endregion
                                break;
                            case (int)RestrictionType.QualifyingProduct:
                                #region " QualifyingProduct Restriction"
                                // The qualifying window comes from the restriction itself. A paid
                                // order by this user of the restriction's product must fall
                                // strictly inside it.
                                DateTime startDate = drt.startDate;
                                DateTime endDate = drt.endDate;
                                bool hasRequiredProducts = false;

                                using (IDataReader dr2 = DataProvider.Instance().OrderDetails_ListByProductIdForUser(this.PortalId, new Guid(drt.objectId), this.UserId))
                                {
                                    while (dr2.Read())
                                    {
                                        if (DateTime.Parse(((IDataRecord)dr2)["DatePaid"].ToString()) > startDate && DateTime.Parse(((IDataRecord)dr2)["DatePaid"].ToString()) < endDate)
                                        {
                                            hasRequiredProducts = true;
                                        }
                                    }

                                    dr2.Close();
                                }

                                // At least one paid order inside the window is required, otherwise
                                // the code is rejected.
                                if (!hasRequiredProducts)
                                {
                                    return badResult;
                                }
                                #endregion
                                break;
                            case (int)RestrictionType.QualifyingRole:
                                #region " qualifyingrole restriction"
                                // The current user must hold the role named in objectName.
                                if (!currentUser.IsInRole(drt.objectName))
                                {
                                    return badResult;
                                }
                                #endregion
                                break;
                        }
                    }

                    // The discount is taken off the matched line's price times qty. For example,
                    // price 20.00, qty 3 and a fixed amount of 5.00 give a discounted line total
                    // of 55.00 and an actualDiscount of 5.00.
                    if (!discountApplied)
                    {
                        if (d.DiscountAmount > 0)
                        {
                            actualDiscount = d.DiscountAmount;
                        }
                        else if (d.DiscountPercent > 0)
                        {
                            actualDiscount = (price * qty) * (d.DiscountPercent / 100);
                        }

                        DiscountedPrice = (price * qty) - actualDiscount;

                        // The line's discounted total, the discount amount and the discount id are
                        // saved on that cart item.
                        DataProvider.Instance().CartItemUpdateDiscount(itemId, DiscountedPrice, actualDiscount, d.DiscountId);
                    }
                    else
                    {
                        // No product restriction matched, so the other restrictions only gate a
                        // cart-wide discount, computed as in the unrestricted case.
                        if (d.DiscountAmount > 0)
                        {
                            actualDiscount = d.DiscountAmount;
                        }
                        else if (d.DiscountPercent > 0)
                        {
                            actualDiscount = subTotal * (d.DiscountPercent / 100);
                        }
                    }
                }

                // Only cart-wide discounts are stored on the cart here. A line discount was
                // already saved on its item above.
                if (discountApplied)
                {
                    CartController.UpdateDiscount(this.CartKey, this.PortalId, actualDiscount, d.DiscountId);
                }

                // the payment step counts the use of the discount held here
                HttpContext.Current.Session["DiscId"] = d.DiscountId;

                sb.Append(JSON.Pair("success", "true"));
                sb.Append(",");

                // GetCart returns one JSON object. Substring cuts off its outer braces so its
                // fields continue this object after "success"; for example, {"a":1} contributes
                // "a":1.
                string cartJSON = this.GetCart();

                sb.Append(cartJSON.Substring(1, cartJSON.Length - 2));
            }

            sb.Append("}");

            return sb.ToString();
        }

        /// <summary>
        /// Builds the cart JSON from the request's user, cart key, shopper id, module and portal.
        /// ApplyDiscount and UpdateQty return it as their response.
        /// </summary>
        private string GetCart()
        {
            CartController c = new CartController();
            return c.GetCartAsJson(this.CurrentUser, this.CartKey, this.ShopperId, this.ModuleId, this.PortalId);
        }

        /// <summary>
        /// Passes the item to UpdateCart with quantity 0 and discount 0. It reports false only when
        /// the request has no cart key.
        /// </summary>
        private string DeleteItem()
        {
            Guid cartItemId = Guid.Empty;
            if (this.Params["cartitem"] != null)
            {
                // Without cartitem, Guid.Empty is passed. A value that is not a GUID makes the
                // Guid constructor throw.
                cartItemId = new Guid(this.Params["cartitem"].ToString());
            }

            if (!string.IsNullOrEmpty(this.CartKey))
            {
                CartController.UpdateCart(this.CartKey, this.PortalId, this.ShopperId, 0, cartItemId, 0);
                return "{\"result\":true}";
            }
            else
            {
                return "{\"result\":false}";
            }
        }

        /// <summary>
        /// Sets a cart line's quantity to qty plus count, recomputes that line's discount and
        /// returns the full cart JSON. count defaults to -1, so posting qty 3 alone stores 2. With
        /// qty 2 and count -1 the value 1 is saved, while qty 1 and count -1 give 0 and skip the
        /// update entirely.
        /// </summary>
        private string UpdateQty()
        {
            StringBuilder sb = new StringBuilder();

            decimal discount = 0;

            string productSku = string.Empty;
            if (this.Params["prod"] != null)
            {
                productSku = this.Params["prod"].ToString();
            }

            int count = -1;
            int qty = 0;

            if (this.Params["count"] != null)
            {
                count = int.Parse(this.Params["count"].ToString());
            }
            if (this.Params["qty"] != null)
            {
                qty = int.Parse(this.Params["qty"].ToString());
            }
            Guid cartItemId = Guid.Empty;
            if (this.Params["cartitem"] != null)
            {
                cartItemId = new Guid(this.Params["cartitem"].ToString());
            }

            // get product from product.sku
            ProductInfo product = null;
            ProductController pCtrl = new ProductController();
            // Here the SKU is looked up unencoded, and the external source is tried whenever the
            // local lookup fails, whatever PDSSource holds.
            product = pCtrl.Product_Get(this.PortalId, this.ModuleId, productSku);
            if (product == null)
            {
                product = pCtrl.Product_GetFromSource(this.PortalId, this.ModuleId, productSku);
            }

            qty = qty + count;
            int discountId = 0;

            if (qty > 0)
            {
                // Takes the discount id already stored on the first cart row whose ProductSku
                // equals the product's SKU.
                using (IDataReader dr = DataProvider.Instance().OrderTemp_List(this.ShopperId))
                {
                    while (dr.Read())
                    {
                        if (product != null && ((IDataRecord)dr)["ProductSku"].ToString() == product.ProductSKU)
                        {
                            discountId = Convert.ToInt32(((IDataRecord)dr)["DiscountId"]);
                            break;
                        }
                    }

                    dr.Close();
                }

                // discountId stays 0 when product is null, so the left test stops evaluation
                // before product is used. A line without a stored discount is updated with
                // discount 0.
                if ((discountId > 0) && (product.ProductId != Guid.Empty))
                {
                    discount = OrderUtils.GetDiscount(discountId, this.UserId, product.ProductId, product.Price, qty, this.PortalId, this.ModuleId);
                }

                // UpdateCart receives the new total quantity and the recomputed discount for the
                // given cart item.
                CartController.UpdateCart(this.CartKey, this.PortalId, this.ShopperId, qty, cartItemId, discount);
            }

            using (IDataReader dr = DataProvider.Instance().OrderTemp_List(this.ShopperId))
            {
                while (dr.Read())
                {
                    if (new Guid(((IDataRecord)dr)["OrderItemID"].ToString()) == cartItemId)
                    {
                        sb.Append(JSON.Pair("OrderItemId", ((IDataRecord)dr)["OrderItemId"].ToString()));
                        sb.Append(",");
                        sb.Append(JSON.Pair("Qty", ((IDataRecord)dr)["Qty"].ToString()));
                        sb.Append(",");
                        sb.Append("\"Price\":\"" + Format.FormatMoney(Convert.ToDecimal(((IDataRecord)dr)["Price"].ToString()), this.Settings.Currency, true) + "\"");
                        sb.Append(",");
                        sb.Append("\"Discount\":\"" + Format.FormatMoney(Convert.ToDecimal(((IDataRecord)dr)["Discount"].ToString()), this.Settings.Currency, true) + "\"");
                        sb.Append(",");
                        sb.Append("\"SubTotal\":\"" + Format.FormatMoney(Convert.ToDecimal(((IDataRecord)dr)["SubTotal"].ToString()), this.Settings.Currency, true) + "\"");
                        break;
                    }
                }

                dr.Close();
            }

            // The response is the whole cart JSON from GetCart.
            return this.GetCart();
        }

        /// <summary>
        /// Answers result true when the name in "u" is free or missing, and false when
        /// GetUsersByUserName finds any user for it in this portal.
        /// </summary>
        private string CheckUserName()
        {
            string res = "{\"result\":true}";
            string username = string.Empty;
            if (this.Params["u"] != null)
            {
                username = this.Params["u"].ToString();
            }
            if (!string.IsNullOrEmpty(username))
            {
                int totalUsers = 0;
                // Only the first page of up to 20 matches is fetched, and any match at all means
                // the name is taken.
                ArrayList users = UserController.GetUsersByUserName(this.PortalId, username, 0, 20, ref totalUsers);
                if (users.Count > 0)
                {
                    res = "{\"result\":false}";
                }
            }
            return res;
        }

        /// <summary>
        /// Checks u and p against the portal's membership and signs the user in on success. Lockout
        /// and other failures return localized messages. The answer is a JSON object with result
        /// and message.
        /// </summary>
        private string Login()
        {
            // Failure messages are localized from the platform's login resource file.
            string resourceFile = "~/DesktopModules/Admin/Authentication/App_LocalResources/Login.ascx.resx";

            string username = string.Empty;
            if (this.Params["u"] != null)
            {
                username = this.Params["u"].ToString();
            }

            string password = string.Empty;
            if (this.Params["p"] != null)
            {
                password = this.Params["p"].ToString();
            }

            string res = "{";
            // The non-short-circuit | runs both checks. If either value is missing, "invalid
            // request" is returned without calling membership.
            if (string.IsNullOrEmpty(username) | string.IsNullOrEmpty(password))
            {
                res += JSON.Pair("result", "false");
                res += ",";
                res += JSON.Pair("message", "invalid request");
                res += "}";
                return res;
            }

            // loginStatus starts as LOGIN_FAILURE and is set by ValidateUser through its ref
            // parameter.
            UserLoginStatus loginStatus = UserLoginStatus.LOGIN_FAILURE;
            EventLogController l = new EventLogController();

            DotNetNuke.Entities.Users.UserInfo objUser = UserController.ValidateUser(this.PortalId, username, password, string.Empty, this.PS.PortalName, HttpContext.Current.Request.UserHostAddress, ref loginStatus);
            // Four statuses count as success, including the superuser and insecure-password
            // states. All other statuses go to the failure branches.
            if (loginStatus == UserLoginStatus.LOGIN_SUCCESS || loginStatus == UserLoginStatus.LOGIN_SUPERUSER || loginStatus == UserLoginStatus.LOGIN_INSECUREADMINPASSWORD || loginStatus == UserLoginStatus.LOGIN_INSECUREHOSTPASSWORD)
            {
                UserController.UserLogin(this.PortalId, objUser, this.PS.PortalName, HttpContext.Current.Request.UserHostAddress, true);
                res += JSON.Pair("result", "true");
                res += ",";
                res += JSON.Pair("message", "success");
            }
            else if (loginStatus == UserLoginStatus.LOGIN_USERLOCKEDOUT)
            {
                res += JSON.Pair("result", "false");
                res += ",";
                res += JSON.Pair("message", Localization.GetString("UserLockedOut", resourceFile));
            }
            else
            {
                res += JSON.Pair("result", "false");
                res += ",";
                res += JSON.Pair("message", Localization.GetString("LoginFailed", resourceFile));
            }
            res += "}";

            return res;
        }

        /// <summary>
        /// Finds a user by email address (input containing @) or by username, reads the stored
        /// password and mails a password reminder. Each step runs only if the previous one
        /// succeeded, and the first failure sets the message that is returned. Every request with a
        /// non-empty lookup is logged with that text as PASSWORD_SENT_SUCCESS or
        /// PASSWORD_SENT_FAILURE.
        /// </summary>
        private string PasswordRecovery()
        {
            string lookup = string.Empty;
            string resourceFile = "~/admin/security/App_LocalResources/SendPassword.ascx.resx";

            if (Params["s"] != null)
            {
                lookup = Params["s"].ToString().Trim();
            }
            // Empty or whitespace-only input returns result false with an empty message and is not
            // logged.
            if (string.IsNullOrEmpty(lookup))
            {
                return "{\"result\":false,\"message\":\"\"}";
            }

            int totalRecords = 0;
            System.Collections.ArrayList users = null;
            bool success = true;
            UserInfo user = null;
            string msg = string.Empty;
            string returnJSON = string.Empty;

            // lookup user by username or email
            if (lookup.Contains("@"))
            {
                // lookup by email address
                users = UserController.GetUsersByEmail(this.PortalId, lookup, 0, 5, ref totalRecords);
                // Exactly one email match is needed, and at most five are fetched. Otherwise user
                // stays null and the null check below sets the returned message.
                if (users.Count == 1)
                {
                    user = (UserInfo)users[0];
                }
                else
                {
                    returnJSON = "{\"result\":false," + JSON.Pair("message", Localization.GetString("MultipleUsers", resourceFile)) + "}";
                }
            }
            else
            {
                // lookup by username
                user = UserController.GetUserByName(this.PortalId, lookup);
            }

            // No user found by either route turns off the remaining steps.
            if (object.ReferenceEquals(user, (UserInfo)null))
            {
                msg = Localization.GetString("UsernameError", resourceFile);
                returnJSON = "{\"result\":false," + JSON.Pair("message", msg) + "}";
                success = false;
            }

            if (success)
            {
                try
                {
                    // Any exception while reading the password is reported as
                    // PasswordRetrievalError.
                    user.Membership.Password = UserController.GetPassword(ref user, string.Empty);
                }
                catch
                {
                    success = false;
                    msg = Localization.GetString("PasswordRetrievalError", resourceFile);
                    returnJSON = "{\"result\":false," + JSON.Pair("message", msg) + "}";
                }
            }

            if (success)
            {
                try
                {
                    // SendMail signals success with an empty string, and any other returned text
                    // is treated as a failure.
                    if (DotNetNuke.Services.Mail.Mail.SendMail(user, MessageType.PasswordReminder, this.PS) != string.Empty)
                    {
                        msg = Localization.GetString("SendMailError", resourceFile);
                        returnJSON = "{\"result\":false," + JSON.Pair("message", msg) + "}";
                        success = false;
                    }
                    else
                    {
                        msg = Localization.GetString("PasswordSent", resourceFile);
                        // Line breaks in the localized message become spaces for the plain JSON
                        // text.
                        returnJSON = "{\"result\":true," + JSON.Pair("message", msg.Replace("<br />", " ").Replace("<br>", " ")) + "}";
                    }
                }
                catch (Exception e)
                {
                    // A thrown mail error is reported the same way as a returned one.
                    msg = Localization.GetString("SendMailError", resourceFile);
                    returnJSON = "{\"result\":false," + JSON.Pair("message", msg) + "}";
                    success = false;
                }
            }

            if (success)
            {
                // The lookup text and the client address are logged, not the resolved user.
                Logging.AddLog(HttpContext.Current.Request.UserHostAddress, this.PortalId, this.PS.PortalName, this.UserId, lookup, "PASSWORD_SENT_SUCCESS");
            }
            else
            {
                // Failures are logged together with the message that was returned.
                Logging.AddLog(HttpContext.Current.Request.UserHostAddress, this.PortalId, this.PS.PortalName, this.UserId, lookup, "PASSWORD_SENT_FAILURE", msg);
            }

            return returnJSON;
        }
    }
}
