// Stand-in for the platform's ImageCommandColumn: a grid column whose cells hold a command button (an image when ImageURL is set)
// carrying the row's KeyField value as its argument.
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DotNetNuke.UI.WebControls
{
    public partial class ImageCommandColumn : DataGridColumn
    {
        public string CommandName { get; set; }
        public string KeyField { get; set; }
        public string ImageURL { get; set; }
        public string Text { get; set; }

        public override void InitializeCell(TableCell cell, int columnIndex, ListItemType itemType)
        {
            base.InitializeCell(cell, columnIndex, itemType);
            if (itemType != ListItemType.Item && itemType != ListItemType.AlternatingItem && itemType != ListItemType.SelectedItem)
            {
                return;
            }
            IButtonControl button;
            if (string.IsNullOrEmpty(ImageURL))
            {
                button = new LinkButton { Text = Text };
            }
            else
            {
                button = new ImageButton { ImageUrl = ImageURL, AlternateText = Text, ToolTip = Text };
            }
            button.CommandName = CommandName;
            button.CausesValidation = false;
            var control = (Control)button;
            control.DataBinding += OnButtonDataBinding;
            cell.Controls.Add(control);
        }

        private void OnButtonDataBinding(object sender, EventArgs e)
        {
            var button = (IButtonControl)sender;
            var item = (DataGridItem)((Control)sender).NamingContainer;
            if (!string.IsNullOrEmpty(KeyField))
            {
                button.CommandArgument = Convert.ToString(DataBinder.Eval(item.DataItem, KeyField));
            }
        }
    }
}
