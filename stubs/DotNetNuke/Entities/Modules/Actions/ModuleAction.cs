// Stand-in for the platform's ModuleAction: one entry of a module's action menu.
using DotNetNuke.Security;

namespace DotNetNuke.Entities.Modules.Actions
{
    public partial class ModuleAction
    {
        public ModuleAction(int id) : this(id, "", "", "", "", "", "", false, SecurityAccessLevel.Anonymous, true, false)
        {
        }

        public ModuleAction(int id, string title, string cmdName, string cmdArg, string icon, string url, string clientScript, bool useActionEvent, SecurityAccessLevel secure, bool visible, bool newWindow)
        {
            ID = id;
            Title = title;
            CommandName = cmdName;
            CommandArgument = cmdArg;
            Icon = icon;
            Url = url;
            ClientScript = clientScript;
            UseActionEvent = useActionEvent;
            Secure = secure;
            Visible = visible;
            NewWindow = newWindow;
            Actions = new ModuleActionCollection();
        }

        public int ID { get; set; }
        public string Title { get; set; }
        public string CommandName { get; set; }
        public string CommandArgument { get; set; }
        public string Icon { get; set; }
        public string Url { get; set; }
        public string ClientScript { get; set; }
        public bool UseActionEvent { get; set; }
        public SecurityAccessLevel Secure { get; set; }
        public bool Visible { get; set; }
        public bool NewWindow { get; set; }
        public ModuleActionCollection Actions { get; set; }
    }
}
