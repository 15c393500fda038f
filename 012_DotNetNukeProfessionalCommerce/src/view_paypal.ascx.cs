/*
 * Hands the shopper off to PayPal. It looks up the order by the stored invoice number and user and
 * registers the PayPal form fields as hidden inputs. It then adds a script that points the page's
 * first form at the PayPalURL setting and submits it. The return URL leads back to the checkout
 * page's finished view, and the notify URL points to the module's PayPalIPN.aspx with the module
 * and portal ids. The hand-off is logged against the order and the session is cleared while the
 * page is still being built.
 */
using DotNetNuke.Common;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace DotNetNuke.Professional.Commerce
{
    public class view_paypal : CartBase
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            Orders.OrdersController objO = new Orders.OrdersController();
            Orders.OrderInfo o = objO.Order_GetByInvoice(ModuleId, PortalId, OrderNumber, UserId);

            // _xclick is PayPal's single-item Buy Now command; custom carries the user id.
            AddHiddenField("cmd", "_xclick");
            AddHiddenField("upload", "1");
            AddHiddenField("business", Settings.PayPalId);
            AddHiddenField("custom", UserId.ToString());
            AddHiddenField("payer_email", UserInfo.Email);
            AddHiddenField("first_name", UserInfo.FirstName);
            AddHiddenField("last_name", UserInfo.LastName);
            AddHiddenField("lc", Settings.PayPalLanguage);

            // Always http here; the domain switches to https further down, and only the notify URL
            // uses that change.
            string strDomain = "http://" + DotNetNuke.Common.Globals.GetDomainName(HttpContext.Current.Request);
            string strExitURL = Urls.NavigateUrl(Settings.CheckoutPage, string.Empty, "apv=finished", "apon=" + o.InvoiceNumber);

            // A relative exit URL is made absolute with this domain.
            if (!strExitURL.StartsWith("http"))
            {
                strExitURL = strDomain + Page.ResolveUrl(strExitURL);
            }


            string strProtocol = string.Empty;

            // The protocol prefix is removed wherever it occurs in the string and put back once at
            // the front; then the lowercase %2f and %3a escapes are turned back into / and :.
            if (strExitURL.StartsWith("https://"))
            {
                strProtocol = "https://";
                strExitURL = strExitURL.Replace(strProtocol, "");
            }
            else if (strExitURL.StartsWith("http://"))
            {
                strProtocol = "http://";
                strExitURL = strExitURL.Replace(strProtocol, "");
            }

            strExitURL = strProtocol + strExitURL;
            strExitURL = strExitURL.Replace("%2f", "/");
            strExitURL = strExitURL.Replace("%3a", ":");

            // On a secure request the notify URL uses https.
            if (HttpContext.Current.Request.IsSecureConnection)
            {
                strDomain = strDomain.Replace("http://", "https://");
            }

            // The path and query are URL-encoded here, and only the %2f, %3a and %3f escapes are
            // undone afterwards.
            string strNotifyURL = Server.UrlEncode("DesktopModules/DrameTra/Commerce/PayPalIPN.aspx?mid=" + ModuleId + "&pid=" + PortalId);

            strNotifyURL = strNotifyURL.Replace("%2f", "/");
            strNotifyURL = strDomain + "/" + strNotifyURL;
            AddHiddenField("currency_code", this.Settings.Currency);
            AddHiddenField("return", strExitURL);
            // rm 2 asks PayPal to send the buyer back to the return URL by POST with the payment
            // variables.
            AddHiddenField("rm", "2");
            strNotifyURL = strNotifyURL.Replace("%3a", ":");
            strNotifyURL = strNotifyURL.Replace("%3f", "?");
            System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo("en-US");

            // Formatted with en-US so the decimal separator is a dot whatever the server culture:
            // 1234.5 becomes "1234.50", with no grouping.
            string amt = String.Format(culture.NumberFormat, "{0:#####0.00}", System.Convert.ToDouble(o.GrandTotal, culture.NumberFormat));

            AddHiddenField("amount", amt);
            AddHiddenField("invoice", OrderNumber);
            AddHiddenField("notify_url", strNotifyURL);
            AddHiddenField("item_name", "Test");
            // Logged with status 1 against the order before the submit script is added.
            DataProvider.Instance().OrderLog_Save(o.OrderId, ShopperId, ("Send User to PayPal").ToString(), 1, string.Empty);

            Literal lit = new Literal();


            // The script posts the page's first form, with its hidden fields, to the PayPalURL
            // setting.
            lit.Text = "<script type=\"text/javascript\">var doc = document.forms[0];doc.action = '" + Settings.PayPalURL + "';doc.submit();</script>";
            Controls.Add(lit);
            KillSession();
        }

        /// <summary>
        /// Registers a hidden input on the page form, so it is part of the post the script sends to
        /// PayPal.
        /// </summary>
        private void AddHiddenField(string name, string value)
        {
            Page.ClientScript.RegisterHiddenField(name, value);
        }



    }
}
