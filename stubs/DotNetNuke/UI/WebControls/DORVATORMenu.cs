// Stand-in for the platform's menu control: renders its nodes as nested lists of links; a node
// without a click action renders its text as HTML (e.g. a templated submenu).
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DotNetNuke.UI.WebControls
{
    public partial class DORVATORMenu : WebControl
    {
        private readonly MenuNodeCollection _menuNodes = new MenuNodeCollection(null);

        public MenuNodeCollection MenuNodes
        {
            get { return _menuNodes; }
        }

        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "dnnMenu");
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            RenderNodes(writer, _menuNodes);
        }

        private static void RenderNodes(HtmlTextWriter writer, MenuNodeCollection nodes)
        {
            if (nodes.Count == 0)
            {
                return;
            }
            writer.Write("<ul>");
            foreach (MenuNode node in nodes)
            {
                writer.Write("<li>");
                if (node.ClickAction == eClickAction.NoAction)
                {
                    writer.Write(node.Text);
                }
                else
                {
                    writer.Write("<a href=\"{0}\">{1}</a>", HttpUtility.HtmlAttributeEncode(node.NavigateURL), HttpUtility.HtmlEncode(node.Text));
                }
                RenderNodes(writer, node.MenuNodes);
                writer.Write("</li>");
            }
            writer.Write("</ul>");
        }
    }
}
