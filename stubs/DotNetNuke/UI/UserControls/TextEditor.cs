// Stand-in for the platform's rich text editor control: a multi-line text box.
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DotNetNuke.UI.UserControls
{
    [ValidationProperty("Text")]
    public partial class TextEditor : UserControl
    {
        /// <summary>
        /// This stub always shows one plain multi-line text box, unlike the platform's TextEditor,
        /// which can also show a rich HTML editor.
        /// </summary>
        private readonly TextBox textBox = new TextBox { ID = "txtDesktopHTML", TextMode = TextBoxMode.MultiLine, Rows = 8, Columns = 60 };

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            Controls.Add(textBox);
        }

        public string Text
        {
            get { return textBox.Text; }
            set { textBox.Text = value; }
        }
    }
}
