// Stand-in for the Anthem callback library: a Calendar whose HTML is sent back after a callback when UpdateAfterCallBack is set.
using System.Web.UI;

namespace DotNetNuke.Professional.Anthem
{
    public partial class Calendar : System.Web.UI.WebControls.Calendar, IUpdatableControl
    {
        public bool UpdateAfterCallBack { get; set; }

        public override bool Visible
        {
            get { return Manager.IsVisible(this, ViewState); }
            set { ViewState["AnthemVisible"] = value; }
        }

        protected override void OnInit(System.EventArgs e)
        {
            base.OnInit(e);
            Manager.HookRender(Page);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            Manager.WriteControl(this, writer, ViewState, base.Render);
        }
    }
}
