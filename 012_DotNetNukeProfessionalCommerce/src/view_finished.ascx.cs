/*
 * Shows a finished order to the signed-in user who placed it, looked up by the invoice number in
 * the "apon" query value. Page_Load redirects anonymous visitors. BindOrder then loads the order,
 * drops it when its UserId is not the current user's, and binds the order's detail rows to
 * rptOrder. The public helpers ParseSpecialInstructions, GetOrderData and GetDownloads turn stored
 * instruction text and property XML into HTML. GetDownloads reads the shared Order field, so it
 * only works after BindOrder has set it.
 */
#region Using Directives

using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;
using System.Web;
using System.Web.Security;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Icons;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Professional.Commerce.Checkout;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Files;
using DotNetNuke.Professional.Commerce.Orders;
using DotNetNuke.Professional.Commerce.Utilities;

#endregion

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// view_finished displays a completed order and its downloads to the customer who placed it
    /// </summary>
    public class view_finished : CartBase
    {
        #region Variables
        /// <summary>
        /// Stays null when no invoice was given, when none was found, or when the order belongs to
        /// another user.
        /// </summary>
        public OrderInfo Order;
        protected Repeater rptOrder;
        public string InvoiceNumber = string.Empty;
        #endregion

        #region Event Handlers

        protected void Page_Load(object sender, EventArgs e)
        {
            if (!this.Request.IsAuthenticated)
            {
                // The one-argument Response.Redirect ends the response, so the order code below
                // never runs for anonymous visitors.
                this.Response.Redirect(NavigateUrl(TabId));
            }

            if (this.Request.QueryString["apon"] != null)
            {  
                this.OrderNumber = null;
                this.InvoiceNumber = this.Request.QueryString["apon"];
            }

            // Without an "apon" value, InvoiceNumber stays empty and nothing is bound.
            if (!String.IsNullOrEmpty(this.InvoiceNumber))
            {
                this.BindOrder();
            }
        }

        #endregion

        #region private methods

        private void BindOrder()
        {
            OrdersController oc = new OrdersController();
            this.Order = oc.Order_GetByInvoice(this.ModuleId,this.PortalId,this.InvoiceNumber,this.CurrentUser.UserId);
            
            if (this.Order == null)
            {
                return;
            }
            // Second ownership check on top of passing the user id to the lookup. A mismatch
            // clears Order, so the page shows no order.
            if (this.Order.UserId != this.CurrentUser.UserId)
            {
                this.Order = null;
                return;
            }

            this.rptOrder.DataSource = oc.OrderDetails_List(this.PortalId, Order.OrderId);
            this.rptOrder.DataBind();  

        }

        public string ParseSpecialInstructions(string Instructions, string OrderDetailsId)
        {
            if (!String.IsNullOrEmpty(Instructions))
            {
                // Encoded line breaks are turned into <br /> before unescaping, because after
                // unescaping they would be raw newlines. For example, "A%0AB%20C" becomes "A<br
                // />B C".
                Instructions = Instructions.Replace("%0A", "<br />");
                Instructions = Uri.UnescapeDataString(Instructions);
            }

            // Null or empty input comes back unchanged.
            if (!String.IsNullOrEmpty(Instructions) && Instructions.Contains("[DOWNLOADS]"))
            {
                Instructions = Instructions.Replace("[DOWNLOADS]", this.GetDownloads(OrderDetailsId));
            }
            return Instructions;
        }

        /// <summary>
        /// Returns an empty string for unpaid orders. OrderDetailsId must be a GUID string, or the
        /// Guid constructor throws. For each file of the detail and this user, a copy of the
        /// [DownloadTemplate] resource has [ICON], [URL], [TITLE], [SIZE] and [FILENAME] replaced,
        /// and the URL points at viewer.ashx with the file id in fk. Two files give
        /// &lt;ul&gt;&lt;li&gt;…&lt;/li&gt;&lt;li&gt;…&lt;/li&gt;&lt;/ul&gt;, and no files give an
        /// empty string rather than an empty list.
        /// </summary>
        public string GetDownloads(string OrderDetailsId)
        {
            if (!this.Order.IsPaid)
            {
                return string.Empty;
            }
            Guid g = new Guid(OrderDetailsId);
          
            string Template = GetSharedResource("[DownloadTemplate]");
            FileController fc = new FileController();
            string sDownloads = string.Empty;
            string sURL = this.Page.ResolveUrl("~/DesktopModules/DrameTra/Commerce/viewer.ashx") + "?fk={0}";
            string sIcon = IconController.IconURL("Dn", "32X32");
            string sDownload = Localization.GetSharedResource("[RESX:Download]");

            foreach (FileInfo fi in fc.FilesListByOrderDetail(g,this.UserId))
            {
                string s = Template;
                s = s.Replace("[ICON]", "<img src=\"" + sIcon + "\" title=\"" + sDownload + "\" />");
                s = s.Replace("[URL]", string.Format(sURL,fi.FileId.ToString()));
                s = s.Replace("[TITLE]", fi.Title);
                s = s.Replace("[SIZE]", Utilities.Format.FormatFileSize(fi.FileSize));
                s = s.Replace("[FILENAME]", fi.FileName);
                sDownloads += "<li>" + s + "</li>";
            }
            if (sDownloads != string.Empty)
            {
                sDownloads = "<ul>" + sDownloads + "</ul>";
            }
            return sDownloads;
        }


        /// <summary>
        /// A null document throws inside the try, so the result is an empty string.
        /// </summary>
        public string GetOrderData(string ProductSku,System.Xml.XmlDocument orderdata)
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
        /// Lists the enabled properties of ProductSku as
        /// &lt;li&gt;&lt;b&gt;label:&lt;/b&gt;value&lt;/li&gt; rows inside a &lt;ul&gt;. The label
        /// is the URL-decoded shared resource "[RESX:" + PropertyName + "]". The value is the
        /// HTML-encoded text of the second child node of the property element found anywhere in
        /// orderdata whose id equals PropertyDefId. For PropertyDefId 3 labelled Color, whose
        /// element's second child holds Red, the row is
        /// &lt;li&gt;&lt;b&gt;Color:&lt;/b&gt;Red&lt;/li&gt;. Any exception, such as malformed XML,
        /// gives an empty string.
        /// </summary>
        public string GetOrderData(string ProductSku,string orderdata)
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

                var pi = pc.ListProperties(PortalId, 0, ProductSku);
                foreach (PropertiesInfo pInfo in pi)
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
                            UserProp = od.SelectSingleNode("//properties/property[@id=" + pInfo.PropertyDefId + "]");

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


        #endregion
    }
}
