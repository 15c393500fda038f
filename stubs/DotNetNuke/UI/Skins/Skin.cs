// Stand-in for the platform's Skin: the base of the skin .ascx; puts module messages into the module's container.
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.UI.Containers;
using DotNetNuke.UI.Skins.Controls;

namespace DotNetNuke.UI.Skins
{
    public partial class Skin : UserControl
    {
        public static void AddModuleMessage(Control control, string message, ModuleMessage.ModuleMessageType moduleMessageType)
        {
            AddModuleMessage(control, "", message, moduleMessageType);
        }

        public static void AddModuleMessage(Control control, string heading, string message, ModuleMessage.ModuleMessageType moduleMessageType)
        {
            if (control == null) return;
            var moduleMessage = new ModuleMessage { Heading = heading, Text = message, IconType = moduleMessageType };
            var parent = control.Parent;
            while (parent != null && !(parent is Container)) parent = parent.Parent;
            if (parent != null)
            {
                ((Container)parent).AddMessage(moduleMessage);
            }
            else if (control.Page != null)
            {
                AddPageMessage(control.Page, heading, message, moduleMessageType);
            }
        }

        public static void AddPageMessage(Page page, string heading, string message, ModuleMessage.ModuleMessageType moduleMessageType)
        {
            var holder = Find(page, "MessagePane") as PlaceHolder;
            var target = holder ?? (Control)page.Form ?? page;
            target.Controls.Add(new ModuleMessage { Heading = heading, Text = message, IconType = moduleMessageType });
        }

        private static Control Find(Control parent, string id)
        {
            foreach (Control child in parent.Controls)
            {
                if (child.ID == id) return child;
                var found = Find(child, id);
                if (found != null) return found;
            }
            return null;
        }
    }
}
