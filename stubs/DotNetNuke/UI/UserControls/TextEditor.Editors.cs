// Stand-in for the platform's TextEditor, part 002: its rich and basic editors (both the one text box here).
using System.Web.UI;
using DotNetNuke.Modules.HTMLEditorProvider;

namespace DotNetNuke.UI.UserControls
{
    public partial class TextEditor
    {
        private HtmlEditorProvider richText;

        public HtmlEditorProvider RichText
        {
            get { return richText ?? (richText = new HtmlEditorProvider(this)); }
        }

        public Control BasicTextEditor
        {
            get { return textBox; }
        }
    }
}
