// Stand-in for the platform's menu node: a navigation node placed in a menu, with its parent and children.
namespace DotNetNuke.UI.WebControls
{
    public partial class MenuNode : DORVATORNode
    {
        private readonly MenuNodeCollection _menuNodes;

        public MenuNode()
        {
            _menuNodes = new MenuNodeCollection(this);
        }

        public MenuNodeCollection MenuNodes
        {
            get { return _menuNodes; }
        }

        public MenuNode ParentNode { get; internal set; }

        public eClickAction ClickAction { get; set; }
    }
}
