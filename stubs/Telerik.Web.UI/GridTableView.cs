// Stand-in for Telerik.Web.UI.GridTableView: the settings of the grid's table (columns, data keys,
// paging, sorting); values set in code are kept in the grid's view state.
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    [ParseChildren(true)]
    public partial class GridTableView
    {
        private readonly GridColumnCollection _columns;
        private readonly GridDataKeyArray _dataKeyValues = new GridDataKeyArray();

        internal GridTableView(RadGrid owner)
        {
            OwnerGrid = owner;
            _columns = new GridColumnCollection(this);
        }

        public RadGrid OwnerGrid { get; private set; }

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public GridColumnCollection Columns
        {
            get { return _columns; }
        }

        [TypeConverter(typeof(StringArrayConverter))]
        public string[] DataKeyNames
        {
            get { return (string[]) OwnerGrid.State["DataKeyNames"] ?? new string[0]; }
            set { OwnerGrid.State["DataKeyNames"] = value; }
        }

        public GridDataKeyArray DataKeyValues
        {
            get { return _dataKeyValues; }
        }

        public bool AllowPaging
        {
            get { return (bool?) OwnerGrid.State["AllowPaging"] ?? false; }
            set { OwnerGrid.State["AllowPaging"] = value; }
        }

        public bool AllowSorting
        {
            get { return (bool?) OwnerGrid.State["AllowSorting"] ?? false; }
            set { OwnerGrid.State["AllowSorting"] = value; }
        }

        public int PageSize
        {
            get { return (int?) OwnerGrid.State["PageSize"] ?? 10; }
            set { OwnerGrid.State["PageSize"] = value; }
        }

        public int CurrentPageIndex
        {
            get { return (int?) OwnerGrid.State["CurrentPageIndex"] ?? 0; }
            set { OwnerGrid.State["CurrentPageIndex"] = value; }
        }

        /// <summary>
        /// This stub keeps only one sort expression, so sorting by another column replaces the
        /// current sort. Telerik's table view keeps a SortExpressions collection, which can hold
        /// several when multi-column sorting is on.
        /// </summary>
        internal string SortExpression
        {
            get { return (string) OwnerGrid.State["SortExpression"] ?? ""; }
            set { OwnerGrid.State["SortExpression"] = value; }
        }

        internal bool SortDescending
        {
            get { return (bool?) OwnerGrid.State["SortDescending"] ?? false; }
            set { OwnerGrid.State["SortDescending"] = value; }
        }
    }
}
