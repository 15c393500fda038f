// Stand-in for the Anthem callback library: a PlaceHolder whose HTML is sent back after a callback.
using System.Web.UI;

namespace DotNetNuke.Professional.Anthem
{
    public partial class PlaceHolder : System.Web.UI.WebControls.PlaceHolder, IUpdatableControl
    {
        private bool _updateAfterCallBack;

        public bool UpdateAfterCallBack
        {
            get { return _updateAfterCallBack || AutoUpdateAfterCallBack; }
            set { _updateAfterCallBack = value; }
        }

        public bool AutoUpdateAfterCallBack { get; set; }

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
