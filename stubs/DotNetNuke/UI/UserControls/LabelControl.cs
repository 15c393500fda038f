// Stand-in for the platform's label control (~/controls/LabelControl.ascx): the label of a form field.
using System.Web;
using System.Web.UI;

namespace DotNetNuke.UI.UserControls
{
    public partial class LabelControl : UserControl
    {
        public string Text { get; set; }
        public string ControlName { get; set; }
        public string HelpText { get; set; }

        /// <summary>
        /// HelpText is never rendered in this stub; the platform's label control shows it as the
        /// field's help.
        /// </summary>
        protected override void Render(HtmlTextWriter writer)
        {
            Control target = string.IsNullOrEmpty(ControlName) || Parent == null ? null : Parent.FindControl(ControlName);
            writer.Write("<label class=\"dnnLabel\"" + (target == null ? "" : " for=\"" + target.ClientID + "\"") + ">" +
                         HttpUtility.HtmlEncode(Text ?? "") + "</label>");
        }
    }
}
