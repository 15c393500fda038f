// The host's login form (ctl=Login): user name and password checked by UserController, forms cookie on success.
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security.Membership;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;

namespace DotNetNuke.Framework
{
    public partial class LoginForm : CompositeControl
    {
        private TextBox txtUsername;
        private TextBox txtPassword;
        private Button cmdLogin;

        protected override void CreateChildControls()
        {
            txtUsername = new TextBox { ID = "txtUsername" };
            txtPassword = new TextBox { ID = "txtPassword", TextMode = TextBoxMode.Password };
            cmdLogin = new Button { ID = "cmdLogin", Text = "Login" };
            cmdLogin.Click += cmdLogin_Click;
            Controls.Add(new LiteralControl("<div class=\"login\">"));
            Controls.Add(new Label { Text = "User Name:", AssociatedControlID = "txtUsername" });
            Controls.Add(new LiteralControl(" "));
            Controls.Add(txtUsername);
            Controls.Add(new LiteralControl("<br/>"));
            Controls.Add(new Label { Text = "Password:", AssociatedControlID = "txtPassword" });
            Controls.Add(new LiteralControl(" "));
            Controls.Add(txtPassword);
            Controls.Add(new LiteralControl("<br/>"));
            Controls.Add(cmdLogin);
            Controls.Add(new LiteralControl("</div>"));
        }

        private void cmdLogin_Click(object sender, EventArgs e)
        {
            var settings = PortalController.GetCurrentPortalSettings();
            var status = UserLoginStatus.LOGIN_FAILURE;
            var user = UserController.ValidateUser(settings.PortalId, txtUsername.Text.Trim(), txtPassword.Text, "", settings.PortalName, Page.Request.UserHostAddress, ref status);
            if (user == null)
            {
                var message = status == UserLoginStatus.LOGIN_USERNOTAPPROVED ? "Your account has not been authorized yet." : "Login Failed. Please remember that passwords are case sensitive.";
                Skin.AddModuleMessage(this, message, ModuleMessage.ModuleMessageType.RedError);
                return;
            }
            UserController.UserLogin(settings.PortalId, user, settings.PortalName, Page.Request.UserHostAddress, false);
            var returnUrl = UrlUtils.ValidReturnUrl(Page.Request.QueryString["returnurl"]) ?? Globals.NavigateURL(settings.HomeTabId);
            Page.Response.Redirect(returnUrl, false);
            Context.ApplicationInstance.CompleteRequest();
        }
    }
}
