// Stand-in for the platform's PagingControl: "Page n of m" and links to the pages of a list (query string currentpage=n).
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Common;

namespace DotNetNuke.UI.WebControls
{
    public partial class PagingControl : WebControl
    {
        public int TotalRecords { get; set; }
        public int PageSize { get; set; }
        public int CurrentPage { get; set; }
        public string QuerystringParams { get; set; }
        public int TabID { get; set; }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            int pageSize = PageSize > 0 ? PageSize : 10;
            int pages = (TotalRecords + pageSize - 1) / pageSize;
            if (pages < 1)
            {
                return;
            }
            writer.Write("<span class=\"pagingSummary\">Page " + CurrentPage + " of " + pages + "</span> ");
            // This stub links every page number and has no first, previous, next or last links,
            // unlike the platform's PagingControl, which shows those.
            for (int page = 1; page <= pages; page++)
            {
                if (page == CurrentPage)
                {
                    writer.Write("<span class=\"pagingCurrent\">" + page + "</span> ");
                    continue;
                }
                var parameters = new List<string>();
                foreach (string parameter in (QuerystringParams ?? "").Split('&'))
                {
                    if (parameter.Length > 0)
                    {
                        parameters.Add(parameter);
                    }
                }
                parameters.Add("currentpage=" + page);
                writer.Write("<a class=\"pagingLink\" href=\"" + HttpUtility.HtmlAttributeEncode(Globals.NavigateURL(TabID, "", parameters.ToArray())) + "\">" + page + "</a> ");
            }
        }
    }
}
