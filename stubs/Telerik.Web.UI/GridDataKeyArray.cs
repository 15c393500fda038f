// Stand-in for Telerik.Web.UI.GridDataKeyArray: per data row, the values of the table view's DataKeyNames.
using System.Collections;
using System.Collections.Generic;

namespace Telerik.Web.UI
{
    public partial class GridDataKeyArray
    {
        private readonly List<Hashtable> _keys = new List<Hashtable>();

        public Hashtable this[int index]
        {
            get { return _keys[index]; }
        }

        internal void Add(Hashtable keys)
        {
            _keys.Add(keys);
        }

        internal void Clear()
        {
            _keys.Clear();
        }
    }
}
