// Stand-in for the platform's PageBase: the base of the site's pages. Before the page renders, each control under a
// module control that carries resourcekey="KEY" takes its text (and tool tip) from KEY.Text (KEY.ToolTip) in the
// resource file of that module control, as the platform localizes a module control's markup.
using System.Globalization;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Services.Localization;

namespace DotNetNuke.Framework
{
    public partial class PageBase : Page
    {
        public CultureInfo PageCulture
        {
            get { return CultureInfo.CurrentCulture; }
        }

        public PortalSettings PortalSettings
        {
            get { return PortalController.GetCurrentPortalSettings(); }
        }

        protected override void Render(HtmlTextWriter writer)
        {
            LocalizeControls(this, null);
            base.Render(writer);
        }

        private static void LocalizeControls(Control control, string resourceFile)
        {
            var module = control as PortalModuleBase;
            if (module != null) resourceFile = module.LocalResourceFile;
            var key = resourceFile == null || !(control is IAttributeAccessor) ? null : ((IAttributeAccessor)control).GetAttribute("resourcekey");
            if (!string.IsNullOrEmpty(key))
            {
                SetText(control, "Text", Localization.GetString(key + ".Text", resourceFile));
                SetText(control, "ToolTip", Localization.GetString(key + ".ToolTip", resourceFile));
            }
            foreach (Control child in control.Controls) LocalizeControls(child, resourceFile);
        }

        private static void SetText(Control control, string name, string text)
        {
            var property = control.GetType().GetProperty(name, typeof(string));
            if (string.IsNullOrEmpty(text)) return;
            if (property != null && property.CanWrite) property.SetValue(control, text, null);
            else if (name == "Text" && control is HtmlContainerControl) ((HtmlContainerControl)control).InnerText = text;
        }
    }
}
