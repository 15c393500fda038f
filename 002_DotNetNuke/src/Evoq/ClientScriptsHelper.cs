/*
 * Adds the rich text editor's stylesheet and script, or the inline editing script, to a page
 * through the client resource manager.
 */
using System.Web.UI;
using DotNetNuke.Framework;
using DotNetNuke.Web.Client.ClientResourceManagement;

namespace Evoq.Common
{
    /// <summary>
    /// Registers the client files of the rich text editor and of inline editing.
    /// </summary>
    public static class ClientScriptsHelper
    {
        public static void RegisterRedactorResources(Page page)
        {
            // Asks for jQuery to be registered on the page too, before the editor's own stylesheet
            // and script are added.
            jQuery.RequestRegistration();
            ClientResourceManager.RegisterStyleSheet(page, "~/DesktopModules/HTML/Css/redactor.css");
            ClientResourceManager.RegisterScript(page, "~/DesktopModules/HTML/ClientScripts/redactor.js");
        }

        public static void RegisterInlineEditingResources(Page page)
        {
            // Registers only this script: unlike RegisterRedactorResources it requests neither
            // jQuery nor a stylesheet.
            ClientResourceManager.RegisterScript(page, "~/DesktopModules/HTML/ClientScripts/inlineEditing.js");
        }
    }
}
