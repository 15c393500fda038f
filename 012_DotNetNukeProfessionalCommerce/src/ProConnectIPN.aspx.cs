/*
 * Receives PayPal Instant Payment Notifications for an order. The order and portal ids come from
 * the query string, and the posted body is sent back to the configured PayPal URL with
 * cmd=_notify-validate; only a VERIFIED reply goes further. The order is then found by invoice and
 * payment method, and its amount, currency and receiver are compared with the order and the
 * commerce settings before the payment reference and status are saved. A completed payment marks
 * the order paid, posts it and emails the receipt. Other outcomes are written to the order log or
 * to a log file.
 */
using System;
using System.Net;
using System.IO;
using System.Globalization;
using System.Text;
using System.Web;
using DotNetNuke.Professional.Commerce.Orders;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Professional.Commerce;
using DotNetNuke.Professional.Commerce.Data;

namespace DotNetNuke.Professional.Commerce
{
    public class PayPalIPN : System.Web.UI.Page
    {
        protected System.Web.UI.HtmlControls.HtmlForm form1;

        protected void Page_Load(object sender, EventArgs e)
        {

            try
            {

                // The query string must begin with two name=value pairs, order id first and portal
                // id second. For example, "o=12&p=0" gives orderId 12 and portalId 0. The names
                // are ignored, and missing pairs throw into the outer catch.
                string strUrlRead = Server.UrlDecode(Request.ServerVariables["QUERY_STRING"]);

                string[] arr1;
                string[] arr2;
                string[] arr3;

                int portalId;
                int orderId;

                arr1 = strUrlRead.Split(Convert.ToChar("&"));

                arr2 = arr1[0].Split(Convert.ToChar("="));
                arr3 = arr1[1].Split(Convert.ToChar("="));

                orderId = Convert.ToInt32(arr2[1]);
                portalId = Convert.ToInt32(arr3[1]);

                // read the post from PayPal system and add 'cmd'
                HttpWebRequest req;

                string urlPayPal = "https://www.sandbox.paypal.com/cgi-bin/webscr";
                // The hard-coded address is only a default, and the PayPalURL setting replaces it.
                string urlDefault = urlPayPal;

                CommerceSettingsController settingsCtrl = new CommerceSettingsController();
                CommerceSettings settings = new CommerceSettings(portalId, orderId);
                urlDefault = settings.PayPalURL;

                req = (HttpWebRequest)WebRequest.Create(urlDefault);

                req.Method = "POST";
                req.ContentType = "application/x-www-form-urlencoded";

                // The raw posted body is sent back unchanged as ASCII with the validation command
                // appended, as the IPN verification step expects.
                byte[] param = Request.BinaryRead(HttpContext.Current.Request.ContentLength);
                string strRequest = Encoding.ASCII.GetString(param);
                strRequest += "&cmd=_notify-validate";

                // ContentLength uses the string length, which equals the byte count because ASCII
                // writes one byte per character.
                req.ContentLength = strRequest.Length;

                StreamWriter sw = new StreamWriter(req.GetRequestStream(), Encoding.ASCII);
                sw.Write(strRequest);
                sw.Close();

                StreamReader sr = new StreamReader(req.GetResponse().GetResponseStream());
                string strResponse = sr.ReadToEnd();
                sr.Close();

                // Only the exact text VERIFIED continues. INVALID and any other reply are only
                // written to the log file.
                if(strResponse == "VERIFIED")
                {

                    string invoice = Request["invoice"];
                    // custom carries the payment method id, and Convert.ToInt16 limits it to the
                    // short range before it is widened to int.
                    int paymentMethodId = Convert.ToInt16(Request["custom"]); //paymentMethodId

                    OrderInfo o = null;
                    OrdersController oCtrl = new OrdersController();

                    try
                    {
                        o = oCtrl.Order_GetByInvoice(0, portalId, invoice, paymentMethodId);

                        if (o != null)
                        {
                            CultureInfo culture = new CultureInfo("en-US");

                            // The order total is formatted with en-US rules and two decimals so it
                            // matches the mc_gross text exactly; for example, 1234.5 becomes
                            // "1234.50". The receiver check ignores case, but the currency check
                            // does not.
                            string payPalFormattedAmount = string.Format(culture.NumberFormat, "{0:#####0.00}", Convert.ToDouble(o.GrandTotal, culture.NumberFormat));
                            if (payPalFormattedAmount == Request["mc_gross"] && Request["mc_currency"] == settings.Currency && string.Equals(Request["business"], settings.PayPalId, StringComparison.OrdinalIgnoreCase))
                            {
                                // A notice is applied when its txn_id differs from the stored
                                // reference or the order is not yet paid. A repeated notice with
                                // the same txn_id for an already paid order changes nothing.
                                if (o.PaymentRef != Request["txn_id"] || !o.IsPaid)
                                {
                                    o.PaymentRef = Request["txn_id"];
                                    o.PaymentCustom1 = Request["payment_status"];
                                    o.PaymentCustom2 = Request["payment_type"];

                                    //Fixes a problem where the status can have different cases.
                                    if (Request["payment_status"].ToUpper() == "COMPLETED")
                                    {
                                        o.DatePaid = DateTime.Now;
                                        o.IsPaid = true;
                                    }

                                    // The order is saved for every accepted notice, so a status
                                    // other than completed is still stored in PaymentCustom1.
                                    oCtrl.Order_Save(o);

                                    // Only a paid order is posted and receipted. Otherwise just
                                    // the status text is logged.
                                    if (o.IsPaid)
                                    {
                                        DataProvider.Instance().OrderLog_Save(o.OrderId, Guid.Empty, "PayPal IPN Received".ToString(), (int)OrderType.StandardOrder, "PayPal: " + Request["txn_id"].ToString());
                                        OrderActions.PostOrder(o.PortalId, o.ModuleId, o.OrderId, Guid.Empty);
                                        Email.SendOrderNotification(portalId, Guid.Empty, orderId, settings.FromEmail, o.OrderId, o.UserId, settings.ReceiptEmailTemplate);
                                    }
                                    else
                                    {
                                        DataProvider.Instance().OrderLog_Save(o.OrderId, Guid.Empty, "PayPal IPN Received".ToString(), (int)OrderType.StandardOrder, "PayPal: " + o.PaymentCustom1);
                                    }
                                }
                            }
                            else
                            {
                                // On a mismatch both amounts, the currency and the receiver are
                                // logged, and the order is left unchanged.
                                DataProvider.Instance().OrderLog_Save(o.OrderId, Guid.Empty, "PayPal IPN Received".ToString(), 2, "PayPal: Incorrect order amount, currency or receiver: GrandTotal = " + o.GrandTotal + " AND mc_gross = " + Request["mc_gross"] + " " + Request["mc_currency"] + " to " + Request["business"]);
                            }

                        }
                        else
                        {
                            DataProvider.Instance().OrderLog_Save(Guid.Empty, Guid.Empty, "PayPal IPN Received".ToString(), 2, "PayPal: Load Order Failed");
                        }

                    }
                    catch (Exception ex)
                    {
                        // Errors after verification go to the order log, tied to the order when it
                        // was loaded.
                        DataProvider.Instance().OrderLog_Save(o != null ? o.OrderId : Guid.Empty, Guid.Empty, "PayPal IPN Received".ToString(), 2, "ERROR: " + Environment.NewLine + ex.Message);
                    }

                }
                else if (strResponse == "INVALID")
                {
                    WriteLog("INVALID PAYPAL RESPONSE");
                }
                else
                {
                    WriteLog(strResponse);
                    WriteLog("INVALID RESPONSE");
                }

            }
            catch (Exception ex)
            {
                // Failures before or during verification, such as a malformed query string, end
                // here, and only the stack trace is logged.
                WriteLog("LN67 " + ex.StackTrace);
            }

        }

        /// <summary>
        /// Appends a time-stamped line to a log file under the site, creating the file first if it
        /// does not exist.
        /// </summary>
        private void WriteLog(string msg)
        {
            string filePathAndName = Server.MapPath("~/DesktopModules/DrameTra/Commerce/exceptions.log");

            if (!File.Exists(filePathAndName))
            {
                FileStream f = File.Create(filePathAndName);
                f.Close();
            }

            using (StreamWriter w = File.AppendText(filePathAndName))
            {
                w.WriteLine(DateTime.Now + "     " + msg);
                w.Flush();
                w.Close();
            }
        }
    }



}
