// Stand-in for the platform's tree node: text, key, tooltip, tick and child nodes.
namespace DotNetNuke.UI.WebControls
{
    public partial class TreeNode
    {
        public TreeNode(string text)
        {
            Text = text;
            TreeNodes = new TreeNodeCollection(this);
        }

        public string Text { get; set; }

        public string Key { get; set; }

        public string ToolTip { get; set; }

        public bool Selected { get; set; }

        public bool Expanded { get; set; }

        public TreeNode Parent { get; internal set; }

        public TreeNodeCollection TreeNodes { get; private set; }

        /// <summary>Expands every ancestor, so the node shows.</summary>
        public void MakeNodeVisible()
        {
            for (var node = Parent; node != null; node = node.Parent)
            {
                node.Expanded = true;
            }
        }
    }
}
