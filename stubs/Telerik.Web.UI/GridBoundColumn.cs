// Stand-in for Telerik.Web.UI.GridBoundColumn: shows one field (a property path such as "A.B.C") as text.
using System.Web;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public partial class GridBoundColumn : GridColumn
    {
        public string DataField
        {
            get { return Get("DataField", ""); }
            set { Props["DataField"] = value; }
        }

        public string DataFormatString
        {
            get { return Get("DataFormatString", ""); }
            set { Props["DataFormatString"] = value; }
        }

        public override string SortExpression
        {
            get { return Get("SortExpression", DataField); }
            set { Props["SortExpression"] = value; }
        }

        internal override void BindCell(TableCell cell, GridItem item)
        {
            // This stub always HTML-encodes. Telerik's GridBoundColumn encodes only when its
            // HtmlEncode property is set, and that property defaults to false.
            string text = HttpUtility.HtmlEncode(Format(DataFormatString, Eval(item.DataItem, DataField)));
            cell.Text = text.Length > 0 ? text : "&nbsp;";
        }
    }
}
