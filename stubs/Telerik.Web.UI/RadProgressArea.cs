// Stand-in for Telerik.Web.UI.RadProgressArea: shows the current request's progress as plain text.
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Telerik.Web.UI.Upload;

namespace Telerik.Web.UI
{
    public partial class RadProgressArea : WebControl
    {
        private readonly ProgressAreaStrings _localization = new ProgressAreaStrings();

        public ProgressIndicators ProgressIndicators
        {
            get { return (ProgressIndicators?) ViewState["ProgressIndicators"] ?? (ProgressIndicators.SelectedFilesCount | ProgressIndicators.TimeEstimated | ProgressIndicators.TransferSpeed); }
            set { ViewState["ProgressIndicators"] = value; }
        }

        public ProgressAreaStrings Localization
        {
            get { return _localization; }
        }

        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        /// <summary>
        /// This stub writes only the Uploaded and CurrentFileName captions as text and ignores
        /// ProgressIndicators. Telerik's area draws progress bars and the chosen indicators and
        /// refreshes them on the client.
        /// </summary>
        protected override void RenderContents(HtmlTextWriter writer)
        {
            RadProgressContext context = RadProgressContext.Current;
            if (context.PrimaryPercent != null)
            {
                writer.Write(HttpUtility.HtmlEncode(string.Format("{0} {1}%", _localization.Uploaded, context.PrimaryPercent)));
            }
            if (context.CurrentOperationText != null)
            {
                writer.Write(" " + HttpUtility.HtmlEncode(string.Format("{0} {1}", _localization.CurrentFileName, context.CurrentOperationText)));
            }
        }
    }
}
