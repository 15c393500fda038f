// Stand-in for Telerik.Web.UI.GridColumn: the base of the grid's columns; its settings live in a
// property bag so that columns added in code survive postbacks in the grid's view state.
using System;
using System.Collections;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public abstract partial class GridColumn
    {
        internal readonly Hashtable Props = new Hashtable();
        internal GridColumnCollection Owner;
        internal bool AddedInCode;

        public string HeaderText
        {
            get { return Get("HeaderText", ""); }
            set { Props["HeaderText"] = value; }
        }

        public string UniqueName
        {
            get { return Get("UniqueName", ""); }
            set { Props["UniqueName"] = value; }
        }

        public virtual string SortExpression
        {
            get { return Get("SortExpression", ""); }
            set { Props["SortExpression"] = value; }
        }

        /// <summary>The column's place in the row: its cell index.</summary>
        public int OrderIndex
        {
            get { return Owner == null ? -1 : Owner.IndexOf(this); }
        }

        internal T Get<T>(string key, T defaultValue)
        {
            object value = Props[key];
            return value == null ? defaultValue : (T) value;
        }

        /// <summary>Fills a header cell: a sort link when the grid sorts, else the header text.</summary>
        internal virtual void InitializeHeaderCell(TableCell cell, GridTableView view)
        {
            if (view.AllowSorting && SortExpression.Length > 0)
            {
                cell.Controls.Add(new LinkButton {Text = HeaderText, CommandName = "Sort", CommandArgument = SortExpression, CausesValidation = false});
            }
            else
            {
                cell.Text = HeaderText.Length > 0 ? HeaderText : "&nbsp;";
            }
        }

        /// <summary>Creates the controls of a data cell (also when a row is rebuilt from view state).</summary>
        internal virtual void InitializeCell(TableCell cell, GridItem item)
        {
        }

        /// <summary>Fills a data cell from the row's data item.</summary>
        internal virtual void BindCell(TableCell cell, GridItem item)
        {
        }

        internal static string Format(string format, object value)
        {
            if (value == null || value == DBNull.Value)
            {
                return "";
            }
            return string.IsNullOrEmpty(format) ? value.ToString() : string.Format(format, value);
        }

        internal static object Eval(object dataItem, string expression)
        {
            return string.IsNullOrEmpty(expression) ? null : DataBinder.Eval(dataItem, expression);
        }
    }
}
