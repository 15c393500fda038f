// Stand-in for the platform's Container: the frame of one module on a page (title, action links, messages, content),
// after an anchor named by the module's id.
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Common;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;

namespace DotNetNuke.UI.Containers
{
    public partial class Container : WebControl, INamingContainer
    {
        private readonly PlaceHolder messages = new PlaceHolder();
        private readonly PlaceHolder content = new PlaceHolder();
        private readonly Literal actions = new Literal();
        private readonly Literal title = new Literal();

        /// <summary>
        /// The frame is fixed markup built in code in this stub, unlike the platform, where a
        /// Container is a user control loaded from a container skin file.
        /// </summary>
        public Container() : base(HtmlTextWriterTag.Div)
        {
            CssClass = "container";
            Controls.Add(new LiteralControl("<h2 class=\"title\">"));
            Controls.Add(title);
            Controls.Add(new LiteralControl("</h2><div class=\"actions\">"));
            Controls.Add(actions);
            Controls.Add(new LiteralControl("</div><div class=\"messages\">"));
            Controls.Add(messages);
            Controls.Add(new LiteralControl("</div><div class=\"content\">"));
            Controls.Add(content);
            Controls.Add(new LiteralControl("</div>"));
        }

        public ModuleInfo ModuleConfiguration { get; set; }

        public Control ModuleControl { get; private set; }

        public string Title
        {
            get { return title.Text; }
            set { title.Text = value; }
        }

        public PlaceHolder ContentPane
        {
            get { return content; }
        }

        public void SetModuleControl(Control control)
        {
            ModuleControl = control;
            content.Controls.Add(control);
        }

        public void AddMessage(Control message)
        {
            messages.Controls.Add(message);
        }

        // The module's actions (IActionable) as links, and the settings page for those who may manage the module.
        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);
            var links = new System.Text.StringBuilder();
            var actionable = ModuleControl as IActionable;
            if (actionable != null && ModuleConfiguration != null)
            {
                foreach (var action in actionable.ModuleActions)
                {
                    if (!action.Visible || string.IsNullOrEmpty(action.Url)) continue;
                    if (!ModulePermissionController.HasModuleAccess(action.Secure, "", ModuleConfiguration)) continue;
                    links.AppendFormat("<a class=\"action\" href=\"{0}\"{2}>{1}</a> ", HttpUtility.HtmlAttributeEncode(action.Url), HttpUtility.HtmlEncode(action.Title), action.NewWindow ? " target=\"_blank\"" : "");
                }
            }
            if (ModuleConfiguration != null && ModuleConfiguration.ModuleID >= 0 && ModulePermissionController.CanManageModule(ModuleConfiguration))
            {
                links.AppendFormat("<a class=\"action settings\" href=\"{0}\">Settings</a>", HttpUtility.HtmlAttributeEncode(Globals.NavigateURL(ModuleConfiguration.TabID, "Module", "ModuleId=" + ModuleConfiguration.ModuleID)));
            }
            actions.Text = links.ToString();
        }

        protected override void Render(HtmlTextWriter writer)
        {
            if (ModuleConfiguration != null && ModuleConfiguration.ModuleID >= 0) writer.Write("<a name=\"" + ModuleConfiguration.ModuleID + "\"></a>");
            base.Render(writer);
        }
    }
}
