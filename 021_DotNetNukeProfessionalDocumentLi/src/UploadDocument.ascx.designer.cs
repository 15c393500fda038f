namespace DotNetNuke.Professional.DocumentLibrary
{
    public partial class UploadDocument
    {
        protected global::System.Web.UI.HtmlControls.HtmlGenericControl divUploadDocument;

        protected global::System.Web.UI.HtmlControls.HtmlGenericControl ifFileUpload;

        protected global::System.Web.UI.WebControls.Label lblTitleFileUpload;

        protected global::System.Web.UI.WebControls.Label lblTitleModerate;

        protected global::DotNetNuke.Professional.Anthem.PlaceHolder plhIFrame;

        protected global::DotNetNuke.Professional.Anthem.Panel pnlDL;
    }
}
