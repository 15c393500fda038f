// The host page (Default.aspx): portal and user of the request, the plain skin with its menu, the modules of
// ?tabid= each in a container, ?ctl=KEY&mid=N, the settings page (ctl=Module), login/logout, access checks; the modules
// of a page are joined by module communication.
using System;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using DotNetNuke.Common;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Communications;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.UI.Containers;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;

namespace DotNetNuke.Framework
{
    public partial class DefaultPage : PageBase
    {
        /// <summary>
        /// Every page gets this one fixed skin in this stub. The platform's host page loads the
        /// skin chosen for the tab or the portal.
        /// </summary>
        public const string SkinSrc = "~/Portals/_default/Skins/Plain/Home.ascx";

        private readonly ModuleCommunicate communicator = new ModuleCommunicate();
        private Control contentPane;
        private ModuleSettingsBase settingsControl;

        protected PlaceHolder SkinPlaceHolder;

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            var settings = PortalController.GetCurrentPortalSettings();
            var user = UserController.GetCurrentUserInfo();
            Title = settings.PortalName + " > " + settings.ActiveTab.TabName;

            var skin = LoadControl(SkinSrc);
            skin.ID = "dnn";
            SkinPlaceHolder.Controls.Add(skin);
            contentPane = skin.FindControl("ContentPane") ?? skin;
            var userPane = skin.FindControl("UserPane") as PlaceHolder;
            if (userPane != null)
            {
                userPane.Controls.Add(new LiteralControl(user.UserID < 0
                    ? "<a class=\"login\" href=\"" + HttpUtility.HtmlAttributeEncode(Globals.NavigateURL("Login")) + "\">Login</a>"
                    : "<span class=\"user\">" + HttpUtility.HtmlEncode(string.IsNullOrEmpty(user.DisplayName) ? user.Username : user.DisplayName) + "</span> <a class=\"logout\" href=\"" + HttpUtility.HtmlAttributeEncode(Globals.NavigateURL("Logout")) + "\">Logout</a>"));
            }

            var ctl = Request.QueryString["ctl"] ?? "";
            int moduleId;
            if (!int.TryParse(Request.QueryString["mid"] ?? Request.QueryString["ModuleId"], out moduleId)) moduleId = -1;

            if (ctl.Equals("Login", StringComparison.OrdinalIgnoreCase))
            {
                AddContainer("Login", null).SetModuleControl(new LoginForm { ID = "Login" });
            }
            else if (ctl.Equals("Logout", StringComparison.OrdinalIgnoreCase))
            {
                new PortalSecurity().SignOut();
                Response.Redirect(Globals.NavigateURL(settings.HomeTabId), true);
            }
            else if (!TabPermissionController.CanViewPage())
            {
                Deny(user);
            }
            else if (ctl.Equals("Module", StringComparison.OrdinalIgnoreCase))
            {
                LoadSettingsPage(moduleId, settings);
            }
            else if (ctl.Equals("Access Denied", StringComparison.OrdinalIgnoreCase))
            {
                var container = AddContainer("Access Denied", null);
                container.AddMessage(new ModuleMessage { Text = HttpUtility.HtmlEncode(Request.QueryString["message"] ?? "You do not have access to this content."), IconType = ModuleMessage.ModuleMessageType.YellowWarning });
            }
            else if (ctl.Length > 0)
            {
                LoadModuleControl(ctl, moduleId, settings, user);
            }
            else
            {
                foreach (ModuleInfo module in settings.ActiveTab.Modules)
                {
                    if (module.ControlType != SecurityAccessLevel.Anonymous && !ModulePermissionController.HasModuleAccess(module.ControlType == SecurityAccessLevel.Edit ? SecurityAccessLevel.View : module.ControlType, "", module)) continue;
                    if (!ModulePermissionController.CanViewModule(module) && !ModulePermissionController.CanEditModuleContent(module)) continue;
                    LoadModule(module, module.DisplayTitle ? module.ModuleTitle : "");
                }
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            RegisterJQuery();
            if (settingsControl != null && !IsPostBack)
            {
                try
                {
                    settingsControl.LoadSettings();
                }
                catch (Exception exc)
                {
                    Exceptions.ProcessModuleLoadException(settingsControl, exc);
                }
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            RegisterJQuery();
            RegisterAntiForgeryToken();
        }

        // A signed-in user's page carries the anti-forgery token that the web API's check compares: the cookie the
        // modules' scripts send back as the RequestVerificationToken header, and the same value in a hidden field.
        private void RegisterAntiForgeryToken()
        {
            // This stub writes one GUID to both the cookie and the hidden field on every signed-in
            // page. The platform registers the token only when a module asks for anti-forgery
            // support through its services framework. Its cookie and field then hold ASP.NET's
            // paired anti-forgery values, not one shared value.
            if (!Request.IsAuthenticated) return;
            var name = DotNetNuke.Web.Api.ValidateAntiForgeryTokenAttribute.CookieName;
            var cookie = Request.Cookies[name];
            var token = cookie == null || string.IsNullOrEmpty(cookie.Value) ? Guid.NewGuid().ToString("N") : cookie.Value;
            if (cookie == null || cookie.Value != token) Response.Cookies.Add(new HttpCookie(name, token) { Path = Request.ApplicationPath });
            ClientScript.RegisterHiddenField(name, token);
        }

        // jQuery goes in before the plugin scripts that controls register in their Load (requests made later still get it).
        private void RegisterJQuery()
        {
            if (Context.Items["jquery_registered"] != null)
            {
                ClientScript.RegisterClientScriptInclude(typeof(DefaultPage), "jquery", ResolveUrl(jQuery.JQueryFile));
            }
        }

        private void LoadModuleControl(string ctl, int moduleId, PortalSettings settings, UserInfo user)
        {
            var module = moduleId < 0 ? null : ModuleController.Instance.GetModule(moduleId, settings.ActiveTab.TabID, false);
            var control = ModuleControlController.GetModuleControlByControlKey(ctl, module == null ? -1 : module.ModuleDefID);
            if (control == null)
            {
                Response.StatusCode = 404;
                AddContainer("Not Found", null).AddMessage(new ModuleMessage { Text = "The control '" + HttpUtility.HtmlEncode(ctl) + "' was not found.", IconType = ModuleMessage.ModuleMessageType.RedError });
                return;
            }
            module = module == null ? new ModuleInfo { TabID = settings.ActiveTab.TabID, PortalID = settings.PortalId } : module.Clone();
            module.ModuleControlId = control.ModuleControlID;
            module.ControlSrc = control.ControlSrc;
            module.ControlKey = control.ControlKey;
            module.ControlTitle = control.ControlTitle;
            module.ControlType = control.ControlType;
            if (!ModulePermissionController.HasModuleAccess(control.ControlType, "", module))
            {
                Deny(user);
                return;
            }
            LoadModule(module, string.IsNullOrEmpty(control.ControlTitle) ? module.ModuleTitle : control.ControlTitle);
        }

        private void LoadSettingsPage(int moduleId, PortalSettings settings)
        {
            var module = ModuleController.Instance.GetModule(moduleId, settings.ActiveTab.TabID, false);
            if (module == null || !ModulePermissionController.CanManageModule(module))
            {
                Deny(UserController.GetCurrentUserInfo());
                return;
            }
            var container = AddContainer("Module Settings: " + module.ModuleTitle, null);
            var control = ModuleControlController.GetModuleControlByControlKey("Settings", module.ModuleDefID);
            if (control == null)
            {
                container.AddMessage(new ModuleMessage { Text = "This module has no settings.", IconType = ModuleMessage.ModuleMessageType.BlueInfo });
                return;
            }
            module = module.Clone();
            module.ControlSrc = control.ControlSrc;
            module.ControlKey = control.ControlKey;
            module.ControlType = control.ControlType;
            try
            {
                settingsControl = (ModuleSettingsBase)LoadControl("~/" + control.ControlSrc.TrimStart('~', '/'));
                settingsControl.ID = "Settings";
                settingsControl.ModuleConfiguration = module;
                container.ModuleConfiguration = module;
                container.SetModuleControl(settingsControl);
            }
            catch (Exception exc)
            {
                ShowError(container, exc);
                return;
            }
            var update = new LinkButton { ID = "cmdUpdate", Text = "Update", CssClass = "dnnPrimaryAction" };
            update.Click += (sender, args) =>
            {
                settingsControl.UpdateSettings();
                ModuleController.SynchronizeModule(module.ModuleID);
                Response.Redirect(Globals.NavigateURL(module.TabID), false);
                Context.ApplicationInstance.CompleteRequest();
            };
            container.ContentPane.Controls.Add(new LiteralControl("<div class=\"settingsActions\">"));
            container.ContentPane.Controls.Add(update);
            container.ContentPane.Controls.Add(new LiteralControl(" <a href=\"" + HttpUtility.HtmlAttributeEncode(Globals.NavigateURL(module.TabID)) + "\">Cancel</a></div>"));
        }

        private void LoadModule(ModuleInfo module, string title)
        {
            var container = AddContainer(title, module);
            try
            {
                var src = "~/" + module.ControlSrc.TrimStart('~', '/');
                var control = LoadControl(src);
                control.ID = Globals.CreateValidID(Path.GetFileNameWithoutExtension(src));
                var moduleControl = control as PortalModuleBase;
                if (moduleControl != null) moduleControl.ModuleConfiguration = module;
                container.SetModuleControl(control);
                communicator.LoadCommunicator(control);
            }
            catch (Exception exc)
            {
                ShowError(container, exc);
            }
        }

        private Container AddContainer(string title, ModuleInfo module)
        {
            var container = new Container { ID = module == null ? "ctrHost" : "ctr" + module.ModuleID, Title = HttpUtility.HtmlEncode(title), ModuleConfiguration = module };
            contentPane.Controls.Add(container);
            return container;
        }

        private void Deny(UserInfo user)
        {
            if (user.UserID < 0)
            {
                Response.Redirect(Globals.LoginURL(Request.RawUrl, false), true);
            }
            Response.StatusCode = 403;
            AddContainer("Access Denied", null).AddMessage(new ModuleMessage { Text = "You do not have access to this content.", IconType = ModuleMessage.ModuleMessageType.YellowWarning });
        }

        private static void ShowError(Container container, Exception exc)
        {
            Exceptions.LogException(exc);
            container.AddMessage(new ModuleMessage { Text = "Error loading module: " + HttpUtility.HtmlEncode(exc.Message) + "<pre>" + HttpUtility.HtmlEncode(exc.ToString()) + "</pre>", IconType = ModuleMessage.ModuleMessageType.RedError });
        }
    }
}
