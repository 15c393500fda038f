// Stand-in for the platform's ModuleActionCollection: a module's actions, shown as links by the container.
using System.Collections.Generic;
using DotNetNuke.Security;

namespace DotNetNuke.Entities.Modules.Actions
{
    public partial class ModuleActionCollection : List<ModuleAction>
    {
        public ModuleAction Add(int ID, string Title, string CmdName, string CmdArg, string Icon, string Url, bool UseActionEvent, SecurityAccessLevel Secure, bool Visible, bool NewWindow)
        {
            return Add(ID, Title, CmdName, CmdArg, Icon, Url, "", UseActionEvent, Secure, Visible, NewWindow);
        }

        public ModuleAction Add(int ID, string Title, string CmdName, string CmdArg, string Icon, string Url, string ClientScript, bool UseActionEvent, SecurityAccessLevel Secure, bool Visible, bool NewWindow)
        {
            var action = new ModuleAction(ID, Title, CmdName, CmdArg, Icon, Url, ClientScript, UseActionEvent, Secure, Visible, NewWindow);
            Add(action);
            return action;
        }

        public ModuleAction Add(int ID, string Title, string CmdName)
        {
            return Add(ID, Title, CmdName, "", "", "", false, SecurityAccessLevel.Anonymous, true, false);
        }
    }
}
