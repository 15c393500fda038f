/*
 * Renders the product list for the nearest enclosing module. It walks up the control tree to the
 * first PortalModuleBase, picks a template file, and writes the template after the store's token
 * parser has filled it for that module's user, module, portal and tab.
 */
using System.Web.UI;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Professional.Commerce.Templates;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce.Controls
{
    /// <summary>
    /// Lists the store's products: renders the product template (TemplatePath, else the theme's or the
    /// store's product_list.htm) through the store's tokens.
    /// </summary>
    public class ProductRepeater : Control
    {
        public const string DefaultTemplate = "~/DesktopModules/DrameTra/Commerce/templates/product_list.htm";

        public string TemplatePath { get; set; }

        protected override void Render(HtmlTextWriter writer)
        {
            PortalModuleBase module = null;
            // The loop stops at the first ancestor that is a module; with none, nothing is
            // rendered.
            for (Control c = Parent; c != null && module == null; c = c.Parent)
            {
                module = c as PortalModuleBase;
            }
            if (module == null)
            {
                return;
            }
            // An explicit TemplatePath wins and is not checked on disk. Otherwise the theme's file
            // is used, e.g. theme "blue" gives ".../themes/blue/templates/product_list.htm". The
            // default is used when the theme is empty or that file does not exist.
            string path = TemplatePath;
            if (string.IsNullOrEmpty(path))
            {
                string theme = new CommerceSettings(module.PortalId, module.ModuleId).Theme;
                path = "~/DesktopModules/DrameTra/Commerce/themes/" + theme + "/templates/product_list.htm";
                if (string.IsNullOrEmpty(theme) || !System.IO.File.Exists(Page.Server.MapPath(path)))
                {
                    path = DefaultTemplate;
                }
            }
            string template = Utilities.Common.GetFile(Page.Server.MapPath(path));
            writer.Write(Tokens.ParseTokens(template, module.UserId, module.ModuleId, module.PortalId, module.TabId));
        }
    }
}
