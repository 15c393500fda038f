// Stand-in for PayPal's web checkout (a payment service that can't be had). It takes the store's hand-off
// form and shows what it received (no payment is made), and it answers an IPN verification (cmd=_notify-validate)
// INVALID, i.e. unpaid; only a test's own call makes it answer VERIFIED: the test creates App_Data/paypal.verified.
using System.IO;
using System.Text;
using System.Web;

namespace PayPalStandIn
{
    public class WebScr : IHttpHandler
    {
        public const string VerifiedFile = "~/App_Data/paypal.verified";

        public bool IsReusable
        {
            get { return true; }
        }

        public void ProcessRequest(HttpContext context)
        {
            context.Response.ContentType = "text/plain";
            string body = new StreamReader(context.Request.InputStream, Encoding.ASCII).ReadToEnd();
            if (body.Contains("cmd=_notify-validate"))
            {
                context.Response.Write(File.Exists(context.Server.MapPath(VerifiedFile)) ? "VERIFIED" : "INVALID");
                return;
            }
            context.Response.ContentType = "text/html";
            StringBuilder page = new StringBuilder("<html><body><h1>PayPal stand-in</h1><p>No payment is taken here.</p><dl>");
            foreach (string key in context.Request.Form.AllKeys)
            {
                page.Append("<dt>").Append(HttpUtility.HtmlEncode(key)).Append("</dt><dd>").Append(HttpUtility.HtmlEncode(context.Request.Form[key])).Append("</dd>");
            }
            context.Response.Write(page.Append("</dl></body></html>").ToString());
        }
    }
}
