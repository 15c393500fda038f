using System;
using System.Web.UI;

namespace DotNetNuke.Professional.Commerce.Controls
{
    /// <summary>
    /// A client callback: the page's script posts "cbid" (this control's UniqueID) and the values
    /// "cbparam0", "cbparam1", ...; the control raises CallbackHandler, sends what the handler renders
    /// as the whole response, and ends it.
    /// </summary>
    public class Callback : Control
    {
        public delegate void CallbackEventHandler(object sender, CallBackEventArgs e);

        public event CallbackEventHandler CallbackHandler;

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (Page.Request.Form["cbid"] != UniqueID || CallbackHandler == null)
            {
                return;
            }
            string[] parameters = new string[Math.Max(2, Page.Request.Form.Count)];
            for (int i = 0; i < parameters.Length; i++)
            {
                parameters[i] = Page.Request.Form["cbparam" + i];
            }
            Page.Response.Clear();
            Page.Response.ContentType = "text/html";
            // The handler renders into a buffer that is sent only when the response was not ended inside it
            // (a view that writes its own reply and ends the response): what the handler's catch wrote of the
            // abort stays out of the reply.
            System.IO.StringWriter output = new System.IO.StringWriter();
            CallbackHandler(this, new CallBackEventArgs(parameters, new HtmlTextWriter(output)));
            if ((System.Threading.Thread.CurrentThread.ThreadState & System.Threading.ThreadState.AbortRequested) == 0)
            {
                Page.Response.Write(output.ToString());
            }
            Page.Response.End();
        }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.Write("<input type=\"hidden\" id=\"" + ClientID + "\" value=\"" + UniqueID + "\" class=\"apcallback\" />");
        }
    }

    public class CallBackEventArgs : EventArgs
    {
        public CallBackEventArgs(string[] parameters, HtmlTextWriter output)
        {
            Parameters = parameters;
            Output = output;
        }

        public string[] Parameters { get; private set; }

        public HtmlTextWriter Output { get; private set; }
    }
}
