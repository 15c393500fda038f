// Stand-in for the platform's rich text editor provider: the control that edits the HTML.
using System.Web.UI;

namespace DotNetNuke.Modules.HTMLEditorProvider
{
    public partial class HtmlEditorProvider
    {
        public HtmlEditorProvider(Control htmlEditorControl)
        {
            HtmlEditorControl = htmlEditorControl;
        }

        public Control HtmlEditorControl { get; private set; }
    }
}
