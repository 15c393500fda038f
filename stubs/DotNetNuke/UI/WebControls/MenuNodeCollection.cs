// Stand-in for the platform's collection of menu nodes; adding a node makes the owner its parent.
using System.Collections;
using System.Collections.Generic;

namespace DotNetNuke.UI.WebControls
{
    public partial class MenuNodeCollection : IEnumerable
    {
        private readonly List<MenuNode> _nodes = new List<MenuNode>();
        private readonly MenuNode _owner;

        public MenuNodeCollection(MenuNode owner)
        {
            _owner = owner;
        }

        public int Count
        {
            get { return _nodes.Count; }
        }

        public int Add(MenuNode node)
        {
            node.ParentNode = _owner;
            _nodes.Add(node);
            return _nodes.Count - 1;
        }

        public void Remove(MenuNode node)
        {
            _nodes.Remove(node);
            node.ParentNode = null;
        }

        public void Clear()
        {
            _nodes.Clear();
        }

        public IEnumerator GetEnumerator()
        {
            return _nodes.GetEnumerator();
        }
    }
}
