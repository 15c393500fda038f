// Stand-in for Telerik.Web.UI.GridColumnCollection: the columns of a table view, in order.
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Telerik.Web.UI
{
    public partial class GridColumnCollection : IList
    {
        private readonly List<GridColumn> _columns = new List<GridColumn>();
        private readonly GridTableView _owner;

        internal GridColumnCollection(GridTableView owner)
        {
            _owner = owner;
        }

        public GridColumn this[int index]
        {
            get { return _columns[index]; }
        }

        object IList.this[int index]
        {
            get { return _columns[index]; }
            set { _columns[index] = (GridColumn) value; }
        }

        public int Count
        {
            get { return _columns.Count; }
        }

        public void Add(GridColumn column)
        {
            column.Owner = this;
            // Columns added once the grid tracks its view state (i.e. in code, not in markup) are kept there.
            column.AddedInCode = _owner.OwnerGrid.Tracking;
            _columns.Add(column);
        }

        public GridColumn FindByUniqueName(string uniqueName)
        {
            return _columns.FirstOrDefault(c => c.UniqueName == uniqueName);
        }

        public int IndexOf(GridColumn column)
        {
            return _columns.IndexOf(column);
        }

        public IEnumerator GetEnumerator()
        {
            return _columns.GetEnumerator();
        }

        int IList.Add(object value)
        {
            Add((GridColumn) value);
            return _columns.Count - 1;
        }

        void IList.Clear()
        {
            _columns.Clear();
        }

        bool IList.Contains(object value)
        {
            return _columns.Contains(value as GridColumn);
        }

        int IList.IndexOf(object value)
        {
            return _columns.IndexOf(value as GridColumn);
        }

        void IList.Insert(int index, object value)
        {
            ((GridColumn) value).Owner = this;
            _columns.Insert(index, (GridColumn) value);
        }

        void IList.Remove(object value)
        {
            _columns.Remove(value as GridColumn);
        }

        void IList.RemoveAt(int index)
        {
            _columns.RemoveAt(index);
        }

        bool IList.IsFixedSize
        {
            get { return false; }
        }

        bool IList.IsReadOnly
        {
            get { return false; }
        }

        void ICollection.CopyTo(System.Array array, int index)
        {
            ((ICollection) _columns).CopyTo(array, index);
        }

        object ICollection.SyncRoot
        {
            get { return this; }
        }

        bool ICollection.IsSynchronized
        {
            get { return false; }
        }
    }
}
