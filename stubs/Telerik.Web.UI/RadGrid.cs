// Stand-in for Telerik.Web.UI.RadGrid: a plain data grid. It asks for data (NeedDataSource), binds
// rows (ItemDataBound), pages and sorts the data itself, bubbles row commands (ItemCommand) and
// rebuilds its rows from view state on postback so that the controls in them raise their events.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    [ParseChildren(true), PersistChildren(false)]
    public partial class RadGrid : WebControl, INamingContainer
    {
        private GridTableView _masterTableView;
        private bool _boundThisRequest;

        public event GridNeedDataSourceEventHandler NeedDataSource;
        public event GridItemEventHandler ItemDataBound;
        public event GridCommandEventHandler ItemCommand;

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public GridTableView MasterTableView
        {
            get { return _masterTableView ?? (_masterTableView = new GridTableView(this)); }
        }

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public GridColumnCollection Columns
        {
            get { return MasterTableView.Columns; }
        }

        public object DataSource { get; set; }

        internal StateBag State
        {
            get { return ViewState; }
        }

        internal bool Tracking
        {
            get { return IsTrackingViewState; }
        }

        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        /// <summary>Asks for the data again (NeedDataSource) and binds it.</summary>
        public void Rebind()
        {
            RaiseNeedDataSource(GridRebindReason.ExplicitRebind);
            DataBind();
        }

        public override void DataBind()
        {
            OnDataBinding(EventArgs.Empty);
            CreateItems(true);
        }

        protected override void CreateChildControls()
        {
            Controls.Clear();
            if (ViewState["ItemCount"] != null)
            {
                CreateItems(false);
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // A grid never bound asks for its data once by itself.
            if (!_boundThisRequest && ViewState["ItemCount"] == null)
            {
                if (DataSource == null)
                {
                    RaiseNeedDataSource(GridRebindReason.InitialLoad);
                }
                if (DataSource != null)
                {
                    DataBind();
                }
            }
        }

        protected override bool OnBubbleEvent(object source, EventArgs args)
        {
            var e = args as GridCommandEventArgs;
            if (e == null)
            {
                return false;
            }
            if (ItemCommand != null)
            {
                // Handlers here cannot stop the sort or page change that follows. Telerik's
                // GridCommandEventArgs has a Canceled property; setting it keeps the grid from
                // running its own handling of the command.
                ItemCommand(this, e);
            }
            GridTableView view = MasterTableView;
            if (e.CommandName == "Sort")
            {
                var expression = (string) e.CommandArgument;
                // Clicking the sorted column again only flips between ascending and descending, so
                // the grid never returns to unsorted. Telerik's grid clears the sort on the third
                // click while AllowNaturalSort keeps its default of true.
                view.SortDescending = view.SortExpression == expression && !view.SortDescending;
                view.SortExpression = expression;
                RaiseNeedDataSource(GridRebindReason.PostBackEvent);
                DataBind();
            }
            else if (e.CommandName == "Page")
            {
                view.CurrentPageIndex = int.Parse((string) e.CommandArgument);
                RaiseNeedDataSource(GridRebindReason.PostBackEvent);
                DataBind();
            }
            return true;
        }

        protected override object SaveViewState()
        {
            // Columns added in code are not in the markup: keep their type and settings.
            object[] columns = Columns.Cast<GridColumn>().Where(c => c.AddedInCode)
                .Select(c => (object) new object[]
                                          {
                                              c.GetType().AssemblyQualifiedName,
                                              c.Props.Keys.Cast<string>().ToArray(),
                                              c.Props.Values.Cast<object>().ToArray()
                                          })
                .ToArray();
            return new Pair(base.SaveViewState(), columns.Length > 0 ? columns : null);
        }

        protected override void LoadViewState(object savedState)
        {
            var pair = savedState as Pair;
            if (pair == null)
            {
                base.LoadViewState(savedState);
                return;
            }
            base.LoadViewState(pair.First);
            if (pair.Second == null)
            {
                return;
            }
            foreach (object[] saved in (object[]) pair.Second)
            {
                var column = (GridColumn) Activator.CreateInstance(Type.GetType((string) saved[0], true));
                var keys = (string[]) saved[1];
                var values = (object[]) saved[2];
                for (int i = 0; i < keys.Length; i++)
                {
                    column.Props[keys[i]] = values[i];
                }
                Columns.Add(column);
            }
        }

        protected virtual void OnItemDataBound(GridItemEventArgs e)
        {
            if (ItemDataBound != null)
            {
                ItemDataBound(this, e);
            }
        }

        private void RaiseNeedDataSource(GridRebindReason reason)
        {
            if (NeedDataSource != null)
            {
                NeedDataSource(this, new GridNeedDataSourceEventArgs(reason));
            }
        }

        /// <summary>
        /// Builds the header, the rows of the current page and the pager: from the data source, or
        /// (on postback) from the counts and data keys kept in view state.
        /// </summary>
        private void CreateItems(bool useDataSource)
        {
            Controls.Clear();
            var table = new Table {CssClass = "rgMasterTable", CellSpacing = 0};
            Controls.Add(table);
            GridTableView view = MasterTableView;
            view.DataKeyValues.Clear();
            List<object> pageItems = null;
            int itemCount;
            int pageCount;
            object[] savedKeys;
            if (useDataSource)
            {
                List<object> all = ResolveDataSource(DataSource).Cast<object>().ToList();
                if (view.SortExpression.Length > 0)
                {
                    Func<object, object> key = item => GridColumn.Eval(item, view.SortExpression);
                    all = (view.SortDescending ? all.OrderByDescending(key, Comparer<object>.Default) : all.OrderBy(key, Comparer<object>.Default)).ToList();
                }
                int pageSize = view.AllowPaging ? Math.Max(1, view.PageSize) : Math.Max(1, all.Count);
                pageCount = Math.Max(1, (all.Count + pageSize - 1) / pageSize);
                if (view.CurrentPageIndex >= pageCount)
                {
                    view.CurrentPageIndex = pageCount - 1;
                }
                pageItems = all.Skip(view.CurrentPageIndex * pageSize).Take(pageSize).ToList();
                itemCount = pageItems.Count;
                savedKeys = new object[itemCount];
                ViewState["ItemCount"] = itemCount;
                ViewState["PageCount"] = pageCount;
                _boundThisRequest = true;
            }
            else
            {
                itemCount = (int) ViewState["ItemCount"];
                pageCount = (int) ViewState["PageCount"];
                savedKeys = (object[]) ViewState["DataKeys"] ?? new object[itemCount];
            }
            string[] keyNames = view.DataKeyNames;

            var header = new GridItem(view, -1, GridItemType.Header);
            table.Rows.Add(header);
            foreach (GridColumn column in Columns)
            {
                var cell = new TableHeaderCell();
                header.Cells.Add(cell);
                column.InitializeHeaderCell(cell, view);
            }
            if (useDataSource)
            {
                OnItemDataBound(new GridItemEventArgs(header));
            }

            for (int i = 0; i < itemCount; i++)
            {
                var item = new GridDataItem(view, i, i % 2 == 0 ? GridItemType.Item : GridItemType.AlternatingItem);
                table.Rows.Add(item);
                foreach (GridColumn column in Columns)
                {
                    var cell = new TableCell();
                    item.Cells.Add(cell);
                    column.InitializeCell(cell, item);
                }
                // Rows rebuilt from view state raise no event in this stub, and neither do bound
                // rows before ItemDataBound. Telerik raises ItemCreated for every row it creates,
                // whether bound or rebuilt, and that event is where controls added in code get
                // recreated on postback.
                if (useDataSource)
                {
                    item.DataItem = pageItems[i];
                    savedKeys[i] = keyNames.Select(name => GridColumn.Eval(item.DataItem, name)).ToArray();
                }
                var keys = new Hashtable();
                var values = (object[]) savedKeys[i] ?? new object[0];
                for (int k = 0; k < keyNames.Length && k < values.Length; k++)
                {
                    keys[keyNames[k]] = values[k];
                }
                view.DataKeyValues.Add(keys);
                if (useDataSource)
                {
                    foreach (GridColumn column in Columns)
                    {
                        column.BindCell(item.Cells[column.OrderIndex], item);
                    }
                    item.DataBind();
                    OnItemDataBound(new GridItemEventArgs(item));
                }
            }
            if (useDataSource)
            {
                ViewState["DataKeys"] = savedKeys;
            }

            if (view.AllowPaging && pageCount > 1)
            {
                var pager = new GridItem(view, -1, GridItemType.Pager);
                table.Rows.Add(pager);
                var cell = new TableCell {ColumnSpan = Math.Max(1, Columns.Count), CssClass = "rgPager"};
                pager.Cells.Add(cell);
                for (int p = 0; p < pageCount; p++)
                {
                    if (p == view.CurrentPageIndex)
                    {
                        cell.Controls.Add(new Label {Text = (p + 1).ToString()});
                    }
                    else
                    {
                        cell.Controls.Add(new LinkButton {Text = (p + 1).ToString(), CommandName = "Page", CommandArgument = p.ToString(), CausesValidation = false});
                    }
                    cell.Controls.Add(new LiteralControl(" "));
                }
            }
            ChildControlsCreated = true;
        }

        private static IEnumerable ResolveDataSource(object source)
        {
            var dataSet = source as DataSet;
            if (dataSet != null)
            {
                return dataSet.Tables.Count > 0 ? dataSet.Tables[0].DefaultView : (IEnumerable) new object[0];
            }
            var listSource = source as IListSource;
            if (listSource != null)
            {
                return listSource.GetList();
            }
            return source as IEnumerable ?? new object[0];
        }
    }
}
