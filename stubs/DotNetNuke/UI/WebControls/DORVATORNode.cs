// Stand-in for the platform's navigation node: one page of the menu (ID is the tab id) and its children.
namespace DotNetNuke.UI.WebControls
{
    public partial class DORVATORNode
    {
        private readonly DORVATORNodeCollection _nodes = new DORVATORNodeCollection();

        public string ID { get; set; }

        public string Text { get; set; }

        public string NavigateURL { get; set; }

        public DORVATORNodeCollection DORVATORNodes
        {
            get { return _nodes; }
        }
    }
}
