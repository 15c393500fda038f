// Stand-in for the NeatUpload library: the upload progress display; shows a plain "uploading" note when a trigger is clicked.
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DotNetNuke.Professional.Brettle.Web.NeatUpload
{
    public partial class ProgressBar : WebControl
    {
        private readonly List<Control> _triggers = new List<Control>();

        public ProgressBar() : base(HtmlTextWriterTag.Div)
        {
        }

        public void AddTrigger(Control control)
        {
            _triggers.Add(control);
        }

        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);
            foreach (var trigger in _triggers)
            {
                var webControl = trigger as WebControl;
                if (webControl != null)
                {
                    webControl.Attributes["onclick"] = "document.getElementById('" + ClientID + "').style.display='block';" + webControl.Attributes["onclick"];
                }
            }
            Style["display"] = "none";
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            // This stub writes only fixed text, unlike NeatUpload, whose bar shows the upload's
            // live progress.
            writer.Write("...");
        }
    }
}
