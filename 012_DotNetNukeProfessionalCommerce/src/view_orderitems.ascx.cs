/*
 * Lists line items either from the shopper's temporary cart or from a placed order, depending on
 * whether OrderGuid is set, and binds them to rptOrder. GetOrderData turns a product's enabled
 * properties, and the customer's values for them taken from order XML, into an HTML list.
 */
using System;
using System.Xml;
using System.Web.UI.WebControls;
using DotNetNuke.Professional.Commerce.Cart;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Orders;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// view_orderitems lists the items of the current cart or of a placed order
    /// </summary>
    public class view_orderitems : CartBase
    {
        protected Repeater rptOrder;

        #region Event Handlers

        protected void Page_Load(object sender, EventArgs e)
        {
            this.BindOrder();
            string orderView = this.Request.Params["apv"];

        }

        private void BindOrder()
        {
            // With no OrderGuid, the temporary rows stored for ShopperId are listed. Otherwise the
            // placed order's details are listed, and an unknown order leaves the repeater unbound.
            if (this.OrderGuid == System.Guid.Empty)
            {
                rptOrder.DataSource = DataProvider.Instance().OrderTemp_List(this.ShopperId);               
                rptOrder.DataBind();
            }
            else
            {
                var oc = new OrdersController();
                OrderInfo oInfo = oc.Order_Get(this.ModuleId, this.PortalId, this.OrderGuid);
                if (oInfo != null)
                {
                    rptOrder.DataSource = oInfo.OrderDetails;
                    rptOrder.DataBind();
                }
            }



        }

        #endregion
        /// <summary>
        /// A null document throws inside the try, so the result is an empty string.
        /// </summary>
        public string GetOrderData(string ProductSku, XmlDocument orderdata)
        {
            try
            {
                return GetOrderData(ProductSku, orderdata.OuterXml);
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Builds an &lt;li&gt;&lt;b&gt;label:&lt;/b&gt;value&lt;/li&gt; row for each enabled
        /// property of ProductSku, wrapped in a &lt;ul&gt;. The label comes from the URL-decoded
        /// "[RESX:" + PropertyName + "]" resource. Any exception, including malformed XML, gives an
        /// empty string.
        /// </summary>
        public string GetOrderData(string ProductSku, string orderdata)
        {
            try
            {
                PropertiesController pc = new PropertiesController();
                System.Xml.XmlDocument od = null;
                if (!string.IsNullOrEmpty(orderdata))
                {
                    od = new System.Xml.XmlDocument();
                    od.LoadXml(orderdata);
                }
                string sProperties = string.Empty;
                string sTextFormat = "<li><b>{0}:</b>{1}</li>";
                string sPropDef = string.Empty;
                string sPropData = string.Empty;
                System.Xml.XmlNode UserProp = null;

                foreach (PropertiesInfo pInfo in pc.ListProperties(this.PortalId, 0, ProductSku))
                {
                    if (pInfo.IsEnabled)
                    {
                        sPropDef = string.Empty;
                        sPropData = string.Empty;
                        sPropDef = GetSharedResource("[RESX:" + pInfo.PropertyName + "]");
                        sPropDef = System.Web.HttpUtility.UrlDecode(sPropDef, System.Text.Encoding.Default);
                        UserProp = null;

                        if (od != null)
                        {
                            // This path starts at the root, so the document element must be
                            // properties; the "//" form in view_finished matches anywhere. The
                            // value is the HTML-encoded text of the property element's second
                            // child node.
                            UserProp = od.SelectSingleNode("/properties/property[@id=" + pInfo.PropertyDefId + "]");

                            if (UserProp != null)
                            {
                                sPropData = System.Web.HttpUtility.HtmlEncode(UserProp.ChildNodes.Item(1).InnerText);
                            }
                        }

                        // Enabled properties with no matching element still get a row, with an
                        // empty value.
                        sProperties += string.Format(sTextFormat, sPropDef, sPropData);
                    }
                }

                if (!string.IsNullOrEmpty(sProperties))
                {
                    sProperties = "<ul>" + sProperties + "</ul>";
                }
                return sProperties;

            }
            catch
            {
                return string.Empty;
            }
        }
    }
}
