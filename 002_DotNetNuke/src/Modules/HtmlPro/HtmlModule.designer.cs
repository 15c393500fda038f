namespace DotNetNuke.Modules.HtmlPro
{
    public partial class HtmlModule
    {
        protected global::System.Web.UI.HtmlControls.HtmlGenericControl lblContent;

        protected global::System.Web.UI.WebControls.Panel InLineEditorScript;

        protected global::System.Web.UI.WebControls.Panel MakeMasterPagePanel;
    }
}
