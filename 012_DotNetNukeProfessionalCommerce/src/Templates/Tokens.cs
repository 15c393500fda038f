/*
 * Fills bracketed tokens such as [ORDER:BILLINGADDRESS] in a template string with order, user,
 * portal and product data. The main ParseTokens overload works in a fixed order. It first expands
 * link tokens, renames legacy tags and localizes [RESX:] text. It then resolves order conditions
 * and contact, order and order-line tokens, followed by user and membership tokens, then portal
 * tokens, and last the product list. TokenReplace fills most tokens by reflection, turning each
 * property name of a data object into a token. GetTemplateSection and ReplaceSubSection cut and
 * splice tag-delimited blocks for these steps.
 */
using System;
using System.Data;
using System.Web;
using System.Text;
using System.Collections.Generic;
using System.Globalization;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Professional.Commerce.Orders;
using DotNetNuke.Professional.Commerce.Data;

namespace DotNetNuke.Professional.Commerce.Templates {
    using UserController = DotNetNuke.Entities.Users.UserController;

    public class Tokens {

        #region " Public Methods "

        /// <summary>
        /// Parse tokens without order information.
        /// </summary>
        public static string ParseTokens(string Template, int UserId, int ModuleId, int PortalId, int TabId) {

            // Guid.Empty skips the whole order block of the main overload, so only link, user,
            // portal and product tokens are filled.
            return ParseTokens(Template, Guid.Empty, UserId, ModuleId, PortalId, TabId);

        }

        public static string ParseTokens(string Template, Guid OrderId, int ModuleId, int PortalId) {

            // UserId -1 skips user and membership tokens, and TabId 0 skips the MyOrders and
            // invoice link tokens.
            return ParseTokens(Template, OrderId, -1, ModuleId, PortalId, 0);

        }

        public static string ParseTokens(string Template, Guid OrderId, int UserId, int ModuleId, int PortalId, int TabId) {

            return ParseTokens(Template, OrderId, UserId, ModuleId, PortalId, TabId, null);

        }

        /// <summary>
        /// Parse tokens in template string.
        /// </summary>
        /// <param name="Template">Template string.</param>
        /// <param name="OrderId">Used to fill order, order details, and contact information for tokens.</param>
        /// <param name="UserId">Used to fill user and user membership information for tokens.</param>
        /// <param name="ModuleId">Used for product list tokens and configuration settings.</param>
        /// <param name="PortalId">Used for product list tokens and configuration settings.</param>
        /// <param name="TabId">Used for completing links - MyOrders,etc</param>
        public static string ParseTokens(string Template, Guid OrderId, int UserId, int ModuleId, int PortalId, int TabId, CommerceModuleBase ctl) {

            string[] strkey;

            // Both link tokens need a page to point at; with TabId 0 or less they are left
            // unreplaced in the output.
            if (TabId > 0) {

                if (Template.Contains("[COMMON:MYORDERS]")) {

                    string[] k = { "apv=myorders" };
                    // The link text is [RESX:MyOrders], inserted before the localization step
                    // below, so it is translated in the same pass.
                    Template = Template.Replace("[COMMON:MYORDERS]", "<a href=\"" + Common.Globals.NavigateURL(TabId, "", k) + "\">[RESX:MyOrders]</a>");

                }

                if (Template.Contains("[INVOICELINK]")) {

                    // Only the opening tag becomes an anchor with an href; [/INVOICELINK] becomes
                    // </a>, so any text between the two tags becomes the link text.
                    string[] k = { "apv=myorders", "onum=[ORDER:INVOICENUMBER]" };
                    strkey = k;

                    Template = Template.Replace("[INVOICELINK]", "<a href=\"" + Common.Globals.NavigateURL(TabId, "", strkey) + "\">");
                    Template = Template.Replace("[/INVOICELINK]", "</a>");

                }

            }

            // Old [ORDER:ORDERDETAILS] blocks are renamed to the ORDERDETAILSLIST tags that the
            // order-line loop below searches for.
            Template = Template.Replace("[ORDER:ORDERDETAILS]", "[ORDER:ORDERDETAILSLIST]");
            Template = Template.Replace("[/ORDER:ORDERDETAILS]", "[/ORDER:ORDERDETAILSLIST]");

            // [tRESX: is treated as a synonym of [RESX:, so both spellings are localized in one
            // call.
            if (Template.Contains("[tRESX:"))
                Template = Template.Replace("[tRESX:", "[RESX:");

            // Localization runs once at this point; [RESX:] tokens inserted after it, such as the
            // ReadMore and BuyNow text from the product list, are not localized by this method.
            if (Template.Contains("[RESX:"))
                Template = Localization.LocalizeControl(Template);

            if (OrderId != Guid.Empty) {

                OrderInfo oi = null;
                OrdersController oc = new OrdersController();
                // When Order_Get returns null, no condition, contact or order-line tokens are
                // filled and they stay in the text.
                oi = oc.Order_Get(-1, PortalId, OrderId);

                // Payment-method conditions are resolved first, so the block that is kept still
                // has its own tokens filled by the passes below.
                if (oi != null)
                    Template = Convert.ToString(ProcessConditions(Template, oi));

                // CONTACT: tokens come from the account that placed the order, looked up by
                // oi.UserId, not from the UserId argument.
                if (Template.Contains("[CONTACT:") && oi != null) {

                    UserController uc = new UserController();
                    UserInfo uinfo = uc.GetUser(PortalId, oi.UserId);
                    if (uinfo != null)
                        Template = TokenReplace(Template, uinfo, PortalId, ModuleId);

                }

                // Each address is built as HTML-encoded lines joined by <br />: Name, Address1,
                // then "City, Region  PostalCode", then Country. Any exception while reading an
                // address, such as a null address object, is swallowed and leaves that address
                // token empty.
                if (Template.Contains("[ORDER:") && oi != null) {

                    string BillAddress = string.Empty;
                    try {

                        BillAddress = HttpUtility.HtmlEncode(oi.BillAddress.Name) + "<br />" + HttpUtility.HtmlEncode(oi.BillAddress.Address1) + "<br />" + HttpUtility.HtmlEncode(oi.BillAddress.City) + ", "
                            + HttpUtility.HtmlEncode(oi.BillAddress.Region) + "  " + HttpUtility.HtmlEncode(oi.BillAddress.PostalCode) + "<br />"
                            + HttpUtility.HtmlEncode(oi.BillAddress.Country) + "";


                    } catch {
                    }

                    string ShipAddress = string.Empty;
                    try {

                        ShipAddress = HttpUtility.HtmlEncode(oi.ShipAddress.Name) + "<br />" + HttpUtility.HtmlEncode(oi.ShipAddress.Address1) + "<br />" + HttpUtility.HtmlEncode(oi.ShipAddress.City) + ", "
                            + HttpUtility.HtmlEncode(oi.ShipAddress.Region) + "  " + HttpUtility.HtmlEncode(oi.ShipAddress.PostalCode) + "<br />"
                            + HttpUtility.HtmlEncode(oi.ShipAddress.Country) + "";

                    } catch {
                    }

                    Template = Template.Replace("[ORDER:BILLINGADDRESS]", BillAddress);
                    Template = Template.Replace("[ORDER:SHIPPINGADDRESS]", ShipAddress);

                    // Remaining [ORDER:...] tokens are filled by reflection from the OrderInfo's
                    // properties; the two composed address tokens were already replaced above.
                    Template = TokenReplace(Template, oi, PortalId, ModuleId);

                    if (Template.Contains("[ORDER:ORDERDETAILSLIST")) {


                        OrdersController odc = new OrdersController();
                        List<OrderDetailsInfo> details = null;
                        details = odc.OrderDetails_List(PortalId, OrderId);

                        string OrderDetails = string.Empty;
                        string startTag = "[ORDER:ORDERDETAILSLIST]";
                        string endTag = "[/ORDER:ORDERDETAILSLIST]";
                        // Requires the closing [/ORDER:ORDERDETAILSLIST] after the opening tag. If
                        // it is missing, IndexOf gives -1, the length goes negative and Substring
                        // throws. Only the first block is expanded.
                        int posStartTag = Template.IndexOf(startTag);
                        int posEndTag = Template.IndexOf(endTag);
                        int startPos = posStartTag + startTag.Length;
                        int endPos = posEndTag;
                        int length = endPos - startPos;

                        // The text between the tags is a row template. It is filled once per order
                        // line and the copies are joined, so three lines yield three rows that
                        // replace the whole block, tags included.
                        string tokens = Template.Substring(startPos, length);
                        string temp = string.Empty;

                        foreach (OrderDetailsInfo item in details)
                            temp += TokenReplace(tokens, item, PortalId, ModuleId);

                        Template = Template.Substring(0, posStartTag) + temp + Template.Substring(posEndTag + endTag.Length);

                    }

                }

            }

            // User tokens are filled only for a positive UserId that resolves to an account. USER:
            // is passed explicitly because a UserInfo would otherwise get the CONTACT: prefix.
            if ((Template.Contains("[USER:") | Template.Contains("[MEMBERSHIP:")) && UserId > 0) {

                UserController c = new UserController();
                UserInfo u = c.GetUser(PortalId, UserId);

                if (u != null) {

                    Template = TokenReplace(Template, u, PortalId, ModuleId, "USER:");

                    //see if we can get the user Password from the session
                    if ((HttpContext.Current.Session != null)) {

                        // The password is read from the session key UserPass and the key is then
                        // cleared. Only the first template parsed after it is set can show it;
                        // later calls leave the token to the reflection pass below.
                        if ((HttpContext.Current.Session["UserPass"] != null)) {

                            Template = Template.Replace("[MEMBERSHIP:PASSWORD]", HttpContext.Current.Session["UserPass"].ToString());
                            HttpContext.Current.Session["UserPass"] = null;

                        }

                    }

                    // MEMBERSHIP: is passed explicitly, so the prefix does not depend on the
                    // Membership object's type name.
                    Template = TokenReplace(Template, u.Membership, PortalId, ModuleId, "MEMBERSHIP:");

                }

            }

            // Portal tokens need a non-negative PortalId. [PORTAL:URL] comes from the request's
            // PortalSettings in HttpContext.Items; the rest come from PortalInfo properties by
            // reflection.
            if (Template.Contains("[PORTAL:") && PortalId >= 0) {

                PortalController pc = new PortalController();
                PortalSettings ps = ((PortalSettings)(HttpContext.Current.Items["PortalSettings"]));

                PortalInfo pi = pc.GetPortal(PortalId);

                if (pi != null) {

                    Template = TokenReplace(Template, pi, PortalId, ModuleId);
                    // This reads the current request's portal alias, not one looked up by
                    // PortalId.
                    Template = Template.Replace("[PORTAL:URL]", ps.PortalAlias.HTTPAlias);

                }

            }

            // The product list runs last, so its generated HTML is not scanned by the earlier
            // token passes.
            if (Template.Contains("[PRODUCTGROUP")) {

                Template = ParseProductList(PortalId, ModuleId, Template, UserId);

            }

            return Template;

        }

        /// <summary>
        /// Passes an empty prefix, which makes the five-argument overload derive the prefix from
        /// the object.
        /// </summary>
        private static string TokenReplace(string Template, object InfoObject, int PortalId, int ModuleId) {

            return TokenReplace(Template, InfoObject, PortalId, ModuleId, string.Empty);

        }

        /// <summary>
        /// Each property of InfoObject yields one token: the prefix followed by the property name
        /// in upper case, so with prefix ORDER: a property InvoiceNumber fills
        /// [ORDER:INVOICENUMBER]. Null values, unset dates, Guid.Empty and "-1" give an empty
        /// string. Doubles are formatted as money for the portal and module. Tokens without a
        /// matching property stay in the text.
        /// </summary>
        private static string TokenReplace(string Template, object InfoObject, int PortalId, int ModuleId, string prefix) {

            string strParameterName = string.Empty;
            Type type = InfoObject.GetType();
            System.Reflection.PropertyInfo[] props = type.GetProperties(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic);
            string strDatasourceColumn = string.Empty;

            if (string.IsNullOrEmpty(prefix)) {

                // The switch reads InfoObject.ToString(), which for a type without its own
                // override is the full type name. An unmatched name leaves the prefix empty, so
                // tokens take the form [NAME].
                switch (InfoObject.ToString()) {
                    case "DotNetNuke.Professional.Commerce.Orders.OrderInfo":
                        prefix = "ORDER:";
                        break;
                    case "DotNetNuke.Professional.Commerce.OrderDetailsInfo":
                        prefix = "ORDERDETAILS:";
                        break;
                    case "DotNetNuke.Entities.Users.UserInfo":
                        prefix = "CONTACT:";
                        break;
                    case "DotNetNuke.Entities.Portals.PortalInfo":
                        prefix = "PORTAL:";
                        break;
                    case "DotNetNuke.Entities.Users.UserMembership":
                        prefix = "MEMBERSHIP:";
                        break;

                }

            }

            string DataSourceValue = string.Empty;
            foreach (System.Reflection.PropertyInfo prop in props) {

                DataSourceValue = string.Empty;
                //Get Name and Value of Property
                strDatasourceColumn = prop.Name.ToUpper();

                try {

                    object objValue = null;
                    try {

                        // CreatedByUser and LastModifiedByUser are skipped, so their tokens become
                        // empty. GetProperty(name) searches only public properties. A non-public
                        // one from the list above therefore returns null here, and the resulting
                        // exception is caught, also giving an empty value.
                        if (prop.Name.ToUpper() != "CREATEDBYUSER" && prop.Name.ToUpper() != "LASTMODIFIEDBYUSER") {

                            objValue = InfoObject.GetType().GetProperty(prop.Name).GetValue(InfoObject, null);

                        }

                    } catch {
                    }

                    //Get the Datasource value and replace [Token] with this value
                    if (objValue != null) {

                        DataSourceValue = objValue.ToString();

                        // Null.NullDate and DateTime.MinValue both print as an empty string.
                        if (objValue is DateTime && Convert.ToDateTime(objValue) == Null.NullDate | Convert.ToDateTime(objValue) == DateTime.MinValue)
                            DataSourceValue = string.Empty;


                        if (objValue is double) {

                            try {

                                // Only double values are money-formatted; if FormatMoney fails,
                                // the plain ToString text is kept.
                                DataSourceValue = Format.FormatMoney(Convert.ToDecimal(objValue), PortalId, ModuleId, true);

                            } catch {
                            }

                        }

                        if (objValue is Guid && DataSourceValue != string.Empty)
                            DataSourceValue = ((Guid)objValue).ToString();

                        // Comparing text catches Guid.Empty, so an empty Guid and any value whose
                        // text is -1 both print as empty.
                        if (objValue.ToString() == Guid.Empty.ToString())
                            DataSourceValue = string.Empty;

                        if (objValue.ToString() == "-1")
                            DataSourceValue = string.Empty;


                    } else {

                        DataSourceValue = string.Empty;

                    }

                } catch {
                }

                // Replace runs for every property even when its token is absent, and an empty
                // value still removes the token.
                Template = Template.Replace("[" + prefix + strDatasourceColumn + "]", DataSourceValue.ToString());

            }

            return Template;

        }

        private static string ParseProductList(int PortalId, int ModuleId, string Template) {

            return ParseProductList(PortalId, ModuleId, Template, -1);

        }

        /// <summary>
        /// Builds the HTML for the [PRODUCTGROUP] block from the module's product rows. The query
        /// string picks one of three modes: approd shows one product matched by name or SKU,
        /// apgroup shows one group, and with neither every group is shown. A product is rendered
        /// only if Visible is true and its AllowedRoles are empty or pass PortalSecurity.IsInRoles.
        /// </summary>
        private static string ParseProductList(int PortalId, int ModuleId, string Template, int UserId) {

            IDataReader dr = DataProvider.Instance().Product_List(PortalId, ModuleId, false, false);
            int row = 0;
            string ShopperId = string.Empty;

            if (HttpContext.Current.Session["ShopperId"] != null)
                ShopperId = HttpContext.Current.Session["ShopperId"].ToString();

            string groupName = string.Empty;
            // For
            // "[PRODUCTGROUP]<h2>[PRODUCTINFO:GROUPNAME]</h2>[PRODUCT]<p>row</p>[/PRODUCT][/PRODUCTGROUP]"
            // the header template becomes "<h2>[PRODUCTINFO:GROUPNAME]</h2>" and the row template
            // "<p>row</p>". When tags are missing, GetTemplateSection returns its whole input.
            string template = GetTemplateSection(Template, "[PRODUCTGROUP]", "[/PRODUCTGROUP]");
            string pTemplate = GetTemplateSection(template, "[PRODUCT]", "[/PRODUCT]");

            template = ReplaceSubSection(template, string.Empty, "[PRODUCT]", "[/PRODUCT]");

            string strOut = string.Empty;
            string tmpStr = string.Empty;

            string apgroup = string.Empty;
            // apgroup is URL-decoded and approd is used as given; both are compared with the row's
            // values case-insensitively.
            if (HttpContext.Current.Request["apgroup"] != null)
                apgroup = HttpContext.Current.Server.UrlDecode(HttpContext.Current.Request["apgroup"]);

            string approd = string.Empty;
            if ((HttpContext.Current.Request["approd"] != null))
                approd = HttpContext.Current.Request["approd"];

            while (dr.Read()) {

                // approd takes precedence: when it is set, apgroup is ignored and no group header
                // is written.
                if (approd == string.Empty) {

                    if (apgroup == string.Empty) {

                        string tAR = dr["AllowedRoles"].ToString();

                        bool inRole = false;
                        if (tAR == string.Empty) {

                            inRole = true;

                        } else {

                            if ((tAR != string.Empty) & (PortalSecurity.IsInRoles(OrderUtils.GetRoleNames(tAR)))) {
                                inRole = true;
                            }

                        }

                        //We need to make sure we respect the visible property of the prod.
                        if (Convert.ToBoolean(dr["Visible"]) & inRole) {
                            inRole = true;
                        } else {
                            inRole = false;
                        }

                        if (inRole) {

                            // A header is written each time GroupName differs from the last
                            // header's group, so rows of one group must come from the reader
                            // together to share a single header.
                            if (groupName != dr["GroupName"].ToString()) {

                                row = 0;
                                strOut += template.Replace("[PRODUCTINFO:GROUPNAME]", dr["GroupName"].ToString());
                                groupName = dr["GroupName"].ToString();

                            }

                            tmpStr = pTemplate;
                            // The SKU is URL-decoded and stripped of spaces for the quantity field
                            // name and SKU text, so "AB%2012" becomes "qtyAB12". The BuyNow script
                            // below uses the raw SKU with only the spaces removed.
                            tmpStr = tmpStr.Replace("[PRODVAR:qtySKU]", "qty" + HttpUtility.UrlDecode(dr["ProductSKU"].ToString(), Encoding.Default).Replace(" ", ""));
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:PRODUCTSKU]", HttpUtility.UrlDecode(dr["ProductSKU"].ToString(), Encoding.Default).Replace(" ", ""));
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:DESCRIPTION]", HttpUtility.UrlDecode(dr["ProductDescription"].ToString(), Encoding.Default));

                            string ProductName = HttpUtility.UrlDecode(dr["ProductName"].ToString(), Encoding.Default);
                            string ProductUrl = dr["ProductDetailPage"].ToString();
                            String ProductNameLink = ProductName;
                            String ProductReadMore = string.Empty;

                            // With a detail page URL, the name becomes a link and ReadMore becomes
                            // a link with [RESX:ReadMore] text. Without one, the name stays plain
                            // and ReadMore is empty.
                            if (!string.IsNullOrEmpty(ProductUrl)) {

                                ProductNameLink = "<a href=\"" + ProductUrl + "\">" + ProductName + "</a>";
                                ProductReadMore = "<a href=\"" + ProductUrl + "\">[RESX:ReadMore]</a>";

                            }

                            tmpStr = tmpStr.Replace("[PRODUCTINFO:PRODUCTNAME]", ProductName);
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:PRODUCTNAMELINK]", ProductNameLink);
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:PRODUCTURL]", ProductUrl);
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:READMORE]", ProductReadMore);

                            decimal Price = Convert.ToDecimal(dr["Price"], CultureInfo.InvariantCulture);
                            string priceText = string.Empty;
                            // A percentage discount takes precedence over a fixed amount. Price 80
                            // with DiscountPercent 25 gives 80 * 25 / 100 = 20, shown via
                            // FormatMoney as a struck-through 80 followed by 60. With no discount
                            // record, only the plain price is shown.
                            DiscountInfo discount = OrderUtils.GetDiscount(PortalId, UserId, new Guid(dr["ProductId"].ToString()));
                            decimal discountAmount = 0;
                            if (discount != null) {
                                if (discount.DiscountPercent > 0) {
                                    discountAmount = Price * (discount.DiscountPercent / 100);
                                }
                                else {
                                    discountAmount = discount.DiscountAmount;
                                }
                            }
                            if (discountAmount == 0) {
                                priceText = Format.FormatMoney(Price, PortalId, ModuleId);
                            }
                            else {
                                priceText = "<strike>" + Format.FormatMoney(Price, PortalId, ModuleId) + "</strike> " + Format.FormatMoney(Price - discountAmount, PortalId, ModuleId);
                            }
                            
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:PRICE]", priceText);

                            tmpStr = tmpStr.Replace("[PRODUCTINFO:BUYNOW]", "<a href=\"#\" onclick=\"addItem('" + dr["ProductSKU"].ToString().Replace(" ", "") + "'); return false;\" class=\"dorvatorCart-buynow\"><i></i>[RESX:BuyNow]</a>");

                            row = row + 1;

                            strOut += tmpStr;

                        }

                    //only show the detail of this product group
                    } else if (apgroup.ToUpper() == dr["GroupName"].ToString().ToUpper()) {

                        // In group mode the header is written before the role and visibility test,
                        // so a group whose products are all hidden still gets its header.
                        if (groupName != dr["GroupName"].ToString()) {

                            row = 0;
                            strOut += template.Replace("[PRODUCTINFO:GROUPNAME]", HttpUtility.UrlDecode(dr["GroupName"].ToString(), Encoding.Default));
                            groupName = dr["GroupName"].ToString();

                        }

                        tmpStr = pTemplate;
                        string tAR = dr["AllowedRoles"].ToString();
                       
                        bool inRole = false;
                        if (tAR == string.Empty) {

                            inRole = true;
                        
                        } else {

                            if ((tAR != string.Empty) & (PortalSecurity.IsInRoles(OrderUtils.GetRoleNames(tAR)))) {
                                inRole = true;
                            }
                        
                        }

                        //We need to make sure we respect the visible property of the prod.
                        if (Convert.ToBoolean(dr["Visible"]) & inRole) {
                            inRole = true;
                        } else {
                            inRole = false;
                        }

                        if (inRole) {

                            tmpStr = tmpStr.Replace("[PRODVAR:qtySKU]", "qty" + HttpUtility.UrlDecode(dr["ProductSKU"].ToString(), Encoding.Default).Replace(" ", ""));
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:PRODUCTNAME]", HttpUtility.UrlDecode(dr["ProductName"].ToString(), Encoding.Default));
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:PRODUCTSKU]", HttpUtility.UrlDecode(dr["ProductSKU"].ToString(), Encoding.Default).Replace(" ", ""));
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:DESCRIPTION]", HttpUtility.UrlDecode(dr["ProductDescription"].ToString(), Encoding.Default));

                            decimal Price = Convert.ToDecimal(dr["Price"], CultureInfo.InvariantCulture);
                            string priceText = string.Empty;
                            // This branch uses the GetDiscount overload taking the user, the
                            // session ShopperId and the price, which returns the discount amount
                            // directly. Only name, SKU, description, price and BuyNow tokens are
                            // filled here.
                            decimal discountAmount = OrderUtils.GetDiscount(UserId, ShopperId, new Guid(dr["ProductId"].ToString()), Price);
                            if(discountAmount== 0) {
                                priceText = Format.FormatMoney(Price, PortalId, ModuleId);
                            }
                            else {
                                priceText = "<strike>" + Format.FormatMoney(Price, PortalId, ModuleId) + "</strike> " + Format.FormatMoney(Price - discountAmount,PortalId,ModuleId);
                            }
                          
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:PRICE]", priceText);
                            tmpStr = tmpStr.Replace("[PRODUCTINFO:BUYNOW]", "<a href=\"#\" onclick=\"addItem('" + dr["ProductSKU"].ToString().Replace(" ", "") + "'); return false;\" class=\"dorvatorCart-buynow\"><i></i>[RESX:BuyNow]</a>");

                            row = row + 1;

                            strOut += tmpStr;

                        }

                    }

                //only show the detail of this product
                } else if ((approd.ToUpper() == dr["ProductName"].ToString().ToUpper() | approd.ToUpper() == dr["ProductSku"].ToString().ToUpper()) && Convert.ToBoolean(dr["Visible"]) && (dr["AllowedRoles"].ToString() == string.Empty || PortalSecurity.IsInRoles(OrderUtils.GetRoleNames(dr["AllowedRoles"].ToString())))) {

                    // Single-product mode applies the same visibility and role rules inline. Every
                    // matching row is rendered, without a group header.
                    tmpStr = pTemplate;
                    tmpStr = tmpStr.Replace("[PRODVAR:qtySKU]", "qty" + HttpUtility.UrlDecode(dr["ProductSKU"].ToString(), Encoding.Default).Replace(" ", ""));
                    tmpStr = tmpStr.Replace("[PRODUCTINFO:PRODUCTNAME]", HttpUtility.UrlDecode(dr["ProductName"].ToString(), Encoding.Default));
                    tmpStr = tmpStr.Replace("[PRODUCTINFO:PRODUCTSKU]", HttpUtility.UrlDecode(dr["ProductSKU"].ToString(), Encoding.Default).Replace(" ", ""));
                    tmpStr = tmpStr.Replace("[PRODUCTINFO:DESCRIPTION]", HttpUtility.UrlDecode(dr["ProductDescription"].ToString(), Encoding.Default));
                    
                    decimal Price = Convert.ToDecimal(dr["Price"], CultureInfo.InvariantCulture);
                    string priceText = string.Empty;
                    DiscountInfo discount = OrderUtils.GetDiscount(PortalId, UserId, new Guid(dr["ProductId"].ToString()));
                    decimal discountAmount = 0;
                    if (discount != null) {
                        if (discount.DiscountPercent > 0) {
                            discountAmount = Price * (discount.DiscountPercent / 100);
                        }
                        else {
                            discountAmount = discount.DiscountAmount;
                        }
                    }
                    if (discountAmount == 0) {
                        priceText = Format.FormatMoney(Price, PortalId, ModuleId);
                    }
                    else {
                        priceText = "<strike>" + Format.FormatMoney(Price, PortalId, ModuleId) + "</strike> " + Format.FormatMoney(Price - discountAmount, PortalId, ModuleId);
                    }
                   
                    tmpStr = tmpStr.Replace("[PRODUCTINFO:PRICE]", priceText);
                    tmpStr = tmpStr.Replace("[PRODUCTINFO:BUYNOW]", "<a href=\"#\" onclick=\"addItem('" + dr["ProductSKU"].ToString().Replace(" ", "") + "'); return false;\" class=\"dorvatorCart-buynow\"><i></i>[RESX:BuyNow]</a>");

                    row = row + 1;

                    strOut += tmpStr;

                }

            }

            dr.Close();

            // The whole group block, tags included, is replaced by the generated HTML; with no
            // rendered products the block is removed.
            Template = ReplaceSubSection(Template, strOut, "[PRODUCTGROUP]", "[/PRODUCTGROUP]");

            return Template;

        }

        /// <summary>
        /// Returns the text between the first StartTag and the first EndTag. For "a[X]body[/X]c"
        /// the start tag is at 1, so the body begins at 1 + 3 = 4; the end tag is at 8, so the
        /// result is "body". If either tag is missing or the end tag comes first, the whole
        /// Template is returned.
        /// </summary>
        public static string GetTemplateSection(string Template, string StartTag, string EndTag) {

            int posStartTag = Template.IndexOf(StartTag);
            int posEndTag = Template.IndexOf(EndTag);

            if (posStartTag >= 0 & posEndTag > posStartTag) {

                int startPos = posStartTag + StartTag.Length;
                int endPos = posEndTag;
                int length = endPos - startPos;

                string tokens = Template.Substring(startPos, length);

                return tokens;

            }

            return Template;

        }

        /// <summary>
        /// Replaces everything from the first StartTag through the end of the first EndTag, both
        /// tags included, with SubTemplate: "a[X]body[/X]c" with "new" gives "anewc". Missing or
        /// misordered tags leave Template unchanged.
        /// </summary>
        public static string ReplaceSubSection(string Template, string SubTemplate, string StartTag, string EndTag) {

            int posStartTag = Template.IndexOf(StartTag);
            int posEndTag = Template.IndexOf(EndTag);

            if (posStartTag >= 0 & posEndTag > posStartTag) {

                int startPos = posStartTag + StartTag.Length;
                int endPos = posEndTag - 1;

                Template = Template.Substring(0, posStartTag) + SubTemplate + Template.Substring(posEndTag + EndTag.Length);

            }

            return Template;

        }

        #endregion

        #region " Private Methods "

        /// <summary>
        /// Keeps only the part of the [CONDITION:PAYMETHOD] block that matches the order's payment
        /// method, upper-cased with spaces removed. For example, "American Express" becomes
        /// AMERICANEXPRESS and selects the [PAYMETHOD:CREDITCARD] block. An unlisted method leaves
        /// the template as it was.
        /// </summary>
        private static string ProcessConditions(string Template, OrderInfo oi) {
            string retVal = Template;
            string conditionText = string.Empty;

            string template = GetTemplateSection(Template, "[CONDITION:PAYMETHOD]", "[/CONDITION:PAYMETHOD]");
            if (template != string.Empty) {

                switch (oi.PaymentMethod.ToUpper().Replace(" ", string.Empty)) {

                    case "VISA":
                    case "MASTERCARD":
                    case "AMERICANEXPRESS":
                    case "DISCOVER":
                        conditionText = GetTemplateSection(template, "[PAYMETHOD:CREDITCARD]", "[/PAYMETHOD:CREDITCARD]");
                        break;

                    case "BANKTRANSFER":
                        conditionText = GetTemplateSection(template, "[PAYMETHOD:BANKTRANSFER]", "[/PAYMETHOD:BANKTRANSFER]");
                        break;

                    case "PAYPAL":
                        conditionText = GetTemplateSection(template, "[PAYMETHOD:PAYPAL]", "[/PAYMETHOD:PAYPAL]");
                        break;
                    case "OTHER":
                        conditionText = GetTemplateSection(template, "[PAYMETHOD:OTHER]", "[/PAYMETHOD:OTHER]");
                        break;
                }

                // If the matching [PAYMETHOD:...] block is absent, GetTemplateSection returns the
                // whole condition body, and that body replaces the block. A template with no
                // condition block is left unchanged, since ReplaceSubSection finds no tags.
                if (conditionText != string.Empty)
                    retVal = ReplaceSubSection(Template, conditionText, "[CONDITION:PAYMETHOD]", "[/CONDITION:PAYMETHOD]");
            }

            return retVal;

        }

        #endregion

    }

}
