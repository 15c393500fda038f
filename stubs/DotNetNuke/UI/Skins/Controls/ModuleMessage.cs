// Stand-in for the platform's ModuleMessage: a message box shown in a module's container.
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DotNetNuke.UI.Skins.Controls
{
    public partial class ModuleMessage : WebControl
    {
        public enum ModuleMessageType
        {
            GreenSuccess,
            YellowWarning,
            RedError,
            BlueInfo
        }

        public ModuleMessage() : base(HtmlTextWriterTag.Div)
        {
        }

        public string Heading { get; set; }
        public string Text { get; set; }
        public ModuleMessageType IconType { get; set; }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            CssClass = "dnnModuleMessage dnnFormMessage " + (IconType == ModuleMessageType.GreenSuccess ? "dnnFormSuccess" : IconType == ModuleMessageType.YellowWarning ? "dnnFormWarning" : IconType == ModuleMessageType.RedError ? "dnnFormValidationSummary" : "dnnFormInfo");
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            if (!string.IsNullOrEmpty(Heading))
            {
                writer.Write("<strong>");
                writer.Write(Heading);
                writer.Write("</strong> ");
            }
            writer.Write(Text);
        }
    }
}
