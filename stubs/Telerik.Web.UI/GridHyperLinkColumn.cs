// Stand-in for Telerik.Web.UI.GridHyperLinkColumn: a link whose address and text come from fields.
using System.ComponentModel;
using System.Linq;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public partial class GridHyperLinkColumn : GridColumn
    {
        [TypeConverter(typeof(StringArrayConverter))]
        public string[] DataNavigateUrlFields
        {
            get { return Get("DataNavigateUrlFields", new string[0]); }
            set { Props["DataNavigateUrlFields"] = value; }
        }

        public string DataNavigateUrlFormatString
        {
            get { return Get("DataNavigateUrlFormatString", ""); }
            set { Props["DataNavigateUrlFormatString"] = value; }
        }

        public string DataTextField
        {
            get { return Get("DataTextField", ""); }
            set { Props["DataTextField"] = value; }
        }

        public override string SortExpression
        {
            get { return Get("SortExpression", DataTextField); }
            set { Props["SortExpression"] = value; }
        }

        internal override void InitializeCell(TableCell cell, GridItem item)
        {
            cell.Controls.Add(new HyperLink());
        }

        internal override void BindCell(TableCell cell, GridItem item)
        {
            var link = (HyperLink) cell.Controls[0];
            object[] values = DataNavigateUrlFields.Select(field => Eval(item.DataItem, field)).ToArray();
            if (values.Length > 0)
            {
                string format = DataNavigateUrlFormatString.Length > 0 ? DataNavigateUrlFormatString : "{0}";
                link.NavigateUrl = string.Format(format, values);
            }
            // Only the field's value is shown here, unformatted, while Telerik's
            // GridHyperLinkColumn also has a DataTextFormatString property that formats the link
            // text.
            link.Text = Format(null, Eval(item.DataItem, DataTextField));
        }
    }
}
