using System;
using System.Collections.Generic;
using System.Net.Mail;
using System.Web;
using System.Web.Profile;
using System.Data;
using DotNetNuke.Entities.Users;
using System.Text;
using System.Text.RegularExpressions;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Professional.Commerce.Controls;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Security;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins.Controls;
using System.Web.Security;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// This module is for demonstration purposes only!  You can display custom
    /// properties for the current product in the users cart.
    /// 
    /// Your date should be stored as XmlData in the OrderItems table so that you
    /// can display that data later (where your OrderId == OrderItems.OrderId) on
    /// custom modules.
    /// </summary>
    public partial class view_properties : CartBase
    {
        /// <summary>
        /// Holds the HTML built by BindProperties for the page markup to write out; it stays empty
        /// when the product is not in the cart or has no properties.
        /// </summary>
        public string sOutput = string.Empty;
        /// <summary>
        /// Holds the client validation object, always at least "formdefs.approp = {};" so the page
        /// script can read it even when no form is shown.
        /// </summary>
        public string sScripts = string.Empty;

        /// <summary>
        /// Stays Guid.Empty when the "p" query value is absent, and then no cart row matches and
        /// nothing is shown or saved.
        /// </summary>
        private Guid productId = Guid.Empty;

        //*********************************************************************
        //
        // CONTROL LOAD
        //
        // Executes when the control is loaded and sets some default content, 
        // also sets up the cross-page posts!:)
        //
        //*********************************************************************
        protected void Page_Load(object sender, EventArgs e)
        {

            // setup the productId...
            if (Request.QueryString["p"] != null)
            {
                // The Guid constructor throws on a value that is not a well-formed GUID, so a
                // malformed "p" fails the whole load.
                productId = new Guid(Request.QueryString["p"].ToString());
            }

            // output the various property forms for the current item.  
            BindProperties();

            // save the properties, if required...
            if (Request.Form["approp"] != null && Request.Form["approp"] == "true")
            {
                // Redirect to the cart only when every enabled property passed; otherwise the form
                // just rendered above is shown again.
                if (SaveProperties())
                {
                    // Response.Redirect ends the response, so nothing after this line runs on a
                    // successful save.
                    Response.Redirect(NavigateUrl(TabId, string.Empty, new[] { "apv=cart" }));
                }
            }
        }

        /// <summary>
        /// This method uses the form posted from the splash form and saves the data
        /// into the OrderItems table, as an XML document.
        /// </summary>
        /// <returns></returns>
        private bool SaveProperties()
        {
            // Starts true and only ever turns false; once false, later products are skipped and
            // nothing more is saved.
            bool retVal = true;

            // get the current shopper, order and items...
            using (IDataReader dr = DataProvider.Instance().OrderTemp_List(ShopperId))
            {
                // for each item in the cart...
                while (dr.Read())
                {
                    // if the current product is in the cart...
                    Guid cartProdId = new Guid(dr["ProductId"].ToString());

                    // if the product in the cart maps to the product which was referenced...
                    if (cartProdId == productId)
                    {
                        // lookup the product, so that we can retrieve the properties for it.
                        PropertiesController pc = new PropertiesController();
                        // The product id goes in as a string and the same call is used in
                        // BindProperties, so both see the same property list in the same order.
                        List<PropertiesInfo> colProperties = pc.ListProperties(this.PortalId, 0, cartProdId.ToString(), false);

                        if (colProperties.Count > 0)
                        {
                            // Skips any later matching cart rows once a failure has been found.
                            if (retVal)
                            {
                                // set up the XML structure...
                                StringBuilder sbXml = new StringBuilder();
                                sbXml.Append("<properties>");

                                // revalidate!
                                foreach (PropertiesInfo pi in colProperties)
                                {
                                    if (pi.IsEnabled)
                                    {
                                        // Must match the name built in BindProperties exactly, or
                                        // the posted value is never found and reads as empty.
                                        string sControlId = "approp_Prop-" + pi.PropertyDefId + "-" + dr["OrderItemId"].ToString();

                                        sbXml.Append("<property id=\"" + pi.PropertyDefId + "\">");
                                        sbXml.Append("<name>" + pi.PropertyName + "</name>");

                                        // An absent or empty field becomes an empty string, so the
                                        // checks and the Replace below never see null.
                                        string sPostValue = string.Empty; ;
                                        // check the control and validate...
                                        if (Request.Form[sControlId] != null && !string.IsNullOrEmpty(Request.Form[sControlId]))
                                        {
                                            // The value is filtered before it is validated, so the
                                            // regex checks the filtered text, not what was typed.
                                            sPostValue = DotNetNuke.Professional.Commerce.Utilities.XSS.FilterScripts(Request.Form[sControlId]);
                                        }

                                        // check the required validator...
                                        if (pi.IsRequired && string.IsNullOrEmpty(sPostValue))
                                        {
                                            // Only a missing required value sets this; the XML is
                                            // still built but not saved.
                                            retVal = false;
                                        }

                                        // check the regex validator...
                                        if (retVal && !string.IsNullOrEmpty(pi.ValidationExpression) && !string.IsNullOrEmpty(sPostValue))
                                        {
                                            // A value that does not match the expression fails.
                                            retVal = Regex.IsMatch(sPostValue, pi.ValidationExpression);
                                        }

                                        // Splits any "]]>" across two CDATA sections so the value
                                        // cannot close its section early; "a]]>b" is stored as
                                        // "a]]]]><![CDATA[>b".
                                        sbXml.Append("<value><![CDATA[" + sPostValue.Replace("]]>", "]]]]><![CDATA[>") + "]]></value>");

                                        sbXml.Append("</property>");
                                    }
                                }

                                sbXml.Append("</properties>");
                                // Save happens per cart row, so with two matching rows the first
                                // may already be stored when the second fails.
                                if (retVal)
                                {
                                    // save the file to the order item table.
                                    CartController.UpdateOrderItemData(new Guid(dr["OrderItemId"].ToString()), sbXml.ToString());
                                }
                            }
                        }
                    }
                }

                // cleanup...
                dr.Close();
            }

            // Also true when the product is not in the cart or has no properties, which leads
            // straight to the redirect.
            return retVal;
        }

        /// <summary>
        /// this method creates the client side form and client side validation.
        /// </summary>
        private void BindProperties()
        {
            // sb holds the visible form; sbClientValidation holds the script object keyed by field
            // name.
            StringBuilder sb = new StringBuilder();
            StringBuilder sbClientValidation = new StringBuilder();
            // The object is opened here and closed after the loop, so it stays valid JavaScript
            // even when empty.
            sbClientValidation.Append("formdefs.approp = {");

            // get the current shopper, order and items...
            using (IDataReader dr = DataProvider.Instance().OrderTemp_List(ShopperId))
            {
                // for each item in the cart...
                while (dr.Read())
                {
                    // if the current product is in the cart...
                    Guid cartProdId = new Guid(dr["ProductId"].ToString());

                    // if the product in the cart maps to the product which was referenced...
                    if (cartProdId == productId)
                    {
                        // lookup the product, so that we can retrieve the properties for it.
                        ProductController pc = new ProductController();
                        // Without product info for this row, nothing is written for it to either
                        // builder.
                        ProductInfo prodInfo = pc.Product_Get(PortalId, ModuleId, cartProdId);

                        if (prodInfo != null)
                        {
                            PropertiesController propc = new PropertiesController();
                            List<PropertiesInfo> colProperties = propc.ListProperties(this.PortalId, 0, prodInfo.ProductId.ToString(), false);

                            if (colProperties.Count > 0)
                            {

                                // start the property capture div - this section is entirely custom...
                                sb.Append("<div class=\"ap-propcapture\">");

                                // Product names are stored URL-encoded and decoded here with the
                                // system default encoding.
                                sb.Append("<h3>" + HttpUtility.UrlDecode(prodInfo.ProductName, Encoding.Default) + "</h3>");

                                // check if we have a help page to show...
                                string sHelpResKey = "[RESX:PropHelp:" + prodInfo.ProductSKU + "]";
                                string sHelpRes = GetSharedResource(sHelpResKey);
                                // The lookup returns the key itself when no resource exists, so
                                // this shows the heading only when a real text is found.
                                if (!string.IsNullOrEmpty(sHelpRes) && sHelpRes != sHelpResKey)
                                {
                                    sb.Append("<h4>" + sHelpRes + "</h4>");
                                }

                                // start the table...
                                sb.Append("<table>");

                                // Counts only enabled properties, for the comma logic below.
                                int itemCount = 0;

                                // output each of the properties...
                                foreach (PropertiesInfo pi in colProperties)
                                {
                                    // only output the required or visible properties...
                                    if (pi.IsEnabled)
                                    {
                                        sb.Append("<tr>");
                                        sb.Append("<td class=\"ap-proplabel\">");

                                        // add the field name
                                        sb.Append(HttpUtility.UrlDecode(GetSharedResource("[RESX:" + pi.PropertyName + "]"), Encoding.Default));

                                        // add the tooltip...
                                        string sResKey = "[RESX:" + pi.PropertyName + ":TIP]";
                                        string sResVal = HttpUtility.UrlDecode(GetSharedResource(sResKey));
                                        if (!string.IsNullOrEmpty(sResVal) && sResVal != sResKey)
                                        {
                                            sb.Append("<h5>" + sResVal + "</h5>");
                                        }
                                        // Label and input sit in separate rows, so each field
                                        // takes two table rows.
                                        sb.Append("</td></tr><tr>");

                                        sb.Append("<td class=\"ap-propinput\">");
                                        // The client key below is this name without the "approp_"
                                        // prefix.
                                        string sControlId = "approp_Prop-" + pi.PropertyDefId + "-" + dr["OrderItemId"].ToString();
                                        // A data type containing "list" is read as "<kind>|<list
                                        // name>".
                                        if (pi.DataType.Contains("list"))
                                        {
                                            // retrieve the list items...
                                            DotNetNuke.Common.Lists.ListController lc = new DotNetNuke.Common.Lists.ListController();
                                            // With no "|" IndexOf gives -1, so the whole data type
                                            // is used as the list name.
                                            string sListName = pi.DataType.Substring(pi.DataType.IndexOf("|") + 1);

                                            // create radio or select box...
                                            string sListDisplay = string.Empty;
                                            string sEachItem = string.Empty;
                                            string sSelected = string.Empty;

                                            // create the radiolist or the selectlist...
                                            if (pi.DataType.Contains("list-multi"))
                                            {
                                                sListDisplay = "<div>{0}</div>";
                                                // Every checkbox has the same id and name, so all
                                                // checked values post under one field name.
                                                sEachItem = "<div><input type=\"checkbox\" id=\"" + sControlId + "\" name=\"" + sControlId + "\" value=\"{0}\"{2}><span>{1}</span></div>";
                                                sSelected = " checked=\"checked\" ";
                                            }
                                            else
                                            {
                                                sListDisplay = "<select id=\"" + sControlId + "\" name=\"" + sControlId + "\">{0}</select>";
                                                sEachItem = "<option value=\"{0}\" {2}>{1}</option>";
                                                sSelected = " selected=\"selected\" ";
                                            }

                                            string sItems = string.Empty;
                                            // Placeholders: {0} value, {1} text, {2} the selected
                                            // marker or empty.
                                            foreach (DotNetNuke.Common.Lists.ListEntryInfo li in lc.GetListEntryInfoItems(sListName, string.Empty))
                                            {
                                                // Only an entry equal to the default value is
                                                // preselected.
                                                if (li.Value == pi.DefaultValue)
                                                {
                                                    sItems += string.Format(sEachItem, li.Value, li.Text, sSelected);
                                                }
                                                else
                                                {
                                                    sItems += string.Format(sEachItem, li.Value, li.Text, string.Empty);
                                                }

                                            }

                                            // format the output... :)
                                            sb.AppendFormat(sListDisplay, sItems);
                                        }
                                        else
                                        {
                                            // a standard textbox...
                                            sb.Append("<input type=\"text\" id=\"" + sControlId + "\" name=\"" + sControlId + "\" title=\"" + GetSharedResource("[RESX:" + pi.PropertyName + ":MSG1]") + "\" value=\"" + pi.DefaultValue + "\" />");
                                        }
                                        sb.Append("</td>");

                                        sb.Append("</tr>");

                                        // build up the client validation array...
                                        // The last entry of an earlier cart row of this product ends without a comma.
                                        if (sbClientValidation[sbClientValidation.Length - 1] == '}')
                                        {
                                            sbClientValidation.Append(",");
                                        }
                                        sbClientValidation.Append("\"Prop-" + pi.PropertyDefId + "-" + dr["OrderItemId"].ToString() + "\":{");
                                        // The flag is written as "True" or "False" by
                                        // Convert.ToString.
                                        sbClientValidation.Append(JSON.Pair("required", Convert.ToString(pi.IsRequired)));
                                        sbClientValidation.Append(",");

                                        if (pi.IsRequired)
                                        {
                                            // Required fields must have at least two characters on
                                            // the client; the server only checks for non-empty.
                                            sbClientValidation.Append(JSON.Pair("minlength", "2"));
                                        }
                                        else
                                        {
                                            sbClientValidation.Append(JSON.Pair("minlength", "0"));
                                        }

                                        sbClientValidation.Append(",");

                                        // func and regex are optional and each brings its own
                                        // trailing comma, so msg1 always follows a comma.
                                        if (!string.IsNullOrEmpty(pi.ValidationAction))
                                        {
                                            sbClientValidation.Append(JSON.Pair("func", pi.ValidationAction));
                                            sbClientValidation.Append(",");
                                        }

                                        if (!string.IsNullOrEmpty(pi.ValidationExpression))
                                        {
                                            sbClientValidation.Append(JSON.Pair("regex", pi.ValidationExpression));
                                            sbClientValidation.Append(",");
                                        }

                                        sbClientValidation.Append(JSON.Pair("msg1", GetSharedResource("[RESX:" + pi.PropertyName + ":MSG1]")));
                                        sbClientValidation.Append(",");
                                        sbClientValidation.Append(JSON.Pair("msg2", GetSharedResource("[RESX:" + pi.PropertyName + ":MSG2]")));
                                        sbClientValidation.Append(",");
                                        sbClientValidation.Append(JSON.Pair("msg3", GetSharedResource("[RESX:" + pi.PropertyName + ":MSG3]")));
                                        sbClientValidation.Append("}");

                                        itemCount++;
                                        // Compares against all properties, not only enabled ones,
                                        // so a disabled property after the last enabled one leaves
                                        // a trailing comma.
                                        if (itemCount < colProperties.Count)
                                        {
                                            sbClientValidation.Append(",");
                                        }

                                    }
                                }

                                // finish off the outer div...
                                sb.Append("</table></div>");
                            }
                        }
                    }
                }

                // cleanup...
                dr.Close();
            }
            // finish the checkout form def object... 
            sbClientValidation.Append("};");

            // finish... and assign to viewstate.
            this.sScripts = sbClientValidation.ToString();
            // sOutput stays empty when the product is not in the cart, has no properties, or has
            // none enabled.
            this.sOutput = sb.ToString();
        }

    }

}
