<%@ WebHandler Language="C#" Class="CommerceSignupLists" %>
// The account form's lists: the countries of the platform's Country list, as formdefs.lists.country.
using System.Text;
using System.Web;
using DotNetNuke.Common.Lists;

public class CommerceSignupLists : IHttpHandler
{
    public bool IsReusable { get { return true; } }

    public void ProcessRequest(HttpContext context)
    {
        StringBuilder sb = new StringBuilder("var formdefs = window.formdefs || {}; formdefs.lists = { country: [");
        bool first = true;
        foreach (ListEntryInfo entry in new ListController().GetListEntryInfoItems("Country", ""))
        {
            sb.Append(first ? "" : ",").Append("{value:'").Append(HttpUtility.JavaScriptStringEncode(entry.Value)).Append("',text:'").Append(HttpUtility.JavaScriptStringEncode(entry.Text)).Append("'}");
            first = false;
        }
        context.Response.ContentType = "text/javascript";
        context.Response.Write(sb.Append("] };").ToString());
    }
}
