// Stand-in for the Anthem callback library: a CheckBoxList whose HTML is sent back after a callback when UpdateAfterCallBack is set;
// the checked items are read back from the posted form (a hidden field marks that the list was on it).
using System.Web.UI;

namespace DotNetNuke.Professional.Anthem
{
    public partial class CheckedListBox : System.Web.UI.WebControls.CheckBoxList, IUpdatableControl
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

        protected override void OnLoad(System.EventArgs e)
        {
            base.OnLoad(e);
            var form = Page == null ? null : Page.Request.Form;
            if (form != null && Page.IsPostBack && IsEnabled && form[UniqueID + "$present"] != null)
            {
                for (var i = 0; i < Items.Count; i++)
                {
                    Items[i].Selected = form[UniqueID + "$" + i] != null;
                }
            }
        }

        protected override void Render(HtmlTextWriter writer)
        {
            Manager.WriteControl(this, writer, ViewState, w =>
            {
                base.Render(w);
                w.Write("<input type=\"hidden\" name=\"" + UniqueID + "$present\" value=\"1\" />");
            });
        }
    }
}
