// Stand-in for the platform's menu navigation provider: a control that fills its menu from the
// navigation nodes it is bound to and renders the menu.
using System.Collections.Generic;
using System.Web.UI;
using DotNetNuke.Entities.Portals;
using DotNetNuke.UI.WebControls;

namespace DotNetNuke.NavigationControl
{
    public partial class DORVATORMenuNavigationProvider : UserControl
    {
        private readonly DORVATORMenu _menu = new DORVATORMenu();
        private readonly List<CustomAttribute> _customAttributes = new List<CustomAttribute>();

        public DORVATORMenuNavigationProvider()
        {
            Controls.Add(_menu);
        }

        public DORVATORMenu Menu
        {
            get { return _menu; }
        }

        public List<CustomAttribute> CustomAttributes
        {
            get { return _customAttributes; }
        }

        public PortalSettings PortalSettings
        {
            get { return PortalController.GetCurrentPortalSettings(); }
        }

        public virtual void Bind(DORVATORNodeCollection objNodes)
        {
            Menu.MenuNodes.Clear();
            AddNodes(Menu.MenuNodes, objNodes);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            // Only the menu: controls a provider adds for its own work are not part of the page.
            Menu.RenderControl(writer);
        }

        private static void AddNodes(MenuNodeCollection target, IEnumerable<DORVATORNode> nodes)
        {
            foreach (DORVATORNode node in nodes)
            {
                var menuNode = new MenuNode {ID = node.ID, Text = node.Text, NavigateURL = node.NavigateURL};
                target.Add(menuNode);
                AddNodes(menuNode.MenuNodes, node.DORVATORNodes);
            }
        }
    }
}
