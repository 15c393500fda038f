namespace DotNetNuke.Modules.HtmlPro
{
    public partial class EditHtml
    {
        protected global::System.Web.UI.HtmlControls.HtmlGenericControl ehContent;

        protected global::System.Web.UI.UserControl txtContent;

        protected global::System.Web.UI.HtmlControls.HtmlGenericControl divSubmittedContent;

        protected global::System.Web.UI.WebControls.Literal litCurrentContentPreview;

        protected global::System.Web.UI.WebControls.PlaceHolder placeMasterContent;

        protected global::System.Web.UI.HtmlControls.HtmlGenericControl divSaveActions;

        protected global::System.Web.UI.WebControls.LinkButton cmdClose;
    }
}
