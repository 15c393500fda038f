// Stand-in for the platform's tree node list: adding a node makes it a child of the owner.
using System.Collections.Generic;

namespace DotNetNuke.UI.WebControls
{
    public partial class TreeNodeCollection : List<TreeNode>
    {
        private readonly TreeNode owner;

        public TreeNodeCollection(TreeNode owner)
        {
            this.owner = owner;
        }

        public new int Add(TreeNode node)
        {
            node.Parent = owner;
            base.Add(node);
            return Count - 1;
        }
    }
}
