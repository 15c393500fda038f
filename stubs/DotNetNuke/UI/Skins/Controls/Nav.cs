// Stand-in for the platform's menu skin object: creates the navigationControl provider named in
// web.config (ProviderName, else the default), hands it the skin object's other attributes and
// binds it to the portal's pages that the current user may see.
using System;
using System.Linq;
using System.Web.Compilation;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Framework.Providers;
using DotNetNuke.NavigationControl;
using DotNetNuke.Security.Permissions;
using DotNetNuke.UI.WebControls;

namespace DotNetNuke.UI.Skins.Controls
{
    public partial class Nav : SkinObjectBase
    {
        private DORVATORMenuNavigationProvider _provider;

        public string ProviderName { get; set; }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            ProviderConfiguration configuration = ProviderConfiguration.GetProviderConfiguration("navigationControl");
            var provider = (Provider) configuration.Providers[ProviderName ?? configuration.DefaultProvider];
            _provider = (DORVATORMenuNavigationProvider) Activator.CreateInstance(DotNetNuke.Framework.Reflection.CreateType(provider.Type));
            foreach (string name in Attributes.Keys)
            {
                _provider.CustomAttributes.Add(new CustomAttribute {Name = name, Value = Attributes[name]});
            }
            Controls.Add(_provider);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Every visible page the user may view is bound here, at all depths; the platform's
            // Nav narrows the nodes by attributes such as Level and ExpandDepth.
            _provider.Bind(GetNodes(-1));
        }

        protected override void Render(System.Web.UI.HtmlTextWriter writer)
        {
            RenderChildren(writer);
        }

        private DORVATORNodeCollection GetNodes(int parentId)
        {
            var nodes = new DORVATORNodeCollection();
            var tabs = new TabController().GetTabsByPortal(PortalSettings.PortalId).Values
                .Where(t => t.ParentId == parentId && t.IsVisible && !t.IsDeleted && TabPermissionController.CanViewPage(t))
                .OrderBy(t => t.TabOrder);
            foreach (TabInfo tab in tabs)
            {
                var node = new DORVATORNode {ID = tab.TabID.ToString(), Text = tab.TabName, NavigateURL = tab.FullUrl};
                node.DORVATORNodes.AddRange(GetNodes(tab.TabID));
                nodes.Add(node);
            }
            return nodes;
        }
    }
}
