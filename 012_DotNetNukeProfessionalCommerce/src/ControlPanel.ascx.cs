/*
 * Builds the commerce admin shell for one module. Each load registers client scripts and a
 * stylesheet, builds the navigation menu HTML from a config file, runs first-time setup, and puts
 * one view user control into the placeholder. Views are swapped without a full postback through
 * the cbShell callback, which loads the requested view with GetControl and renders only the
 * placeholder back to the browser. GetControl clears the placeholder first, so whichever call runs
 * last in a request decides the view that is shown.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;
using System.Xml.XPath;
using System.IO;
using System.Reflection;
using DotNetNuke.Professional.Commerce.Controls;

namespace DotNetNuke.Professional.Commerce
{
	public class ControlPanel : CommerceControlPanelBase
	{
        public string helperPath;
        /// <summary>
        /// Menu markup as a nested ul/li HTML string; LoadMenu rebuilds it from scratch on every
        /// load.
        /// </summary>
        public string MenuItems = string.Empty;

        protected Callback cbShell;
        protected PlaceHolder plhControlPanel;
        protected Label lblProd;
        protected Label lblCopy;

		protected void Page_Load(object sender, EventArgs e)
		{
            string currLang = "en-US";
            // A language in the query string wins; otherwise the user's preferred locale is used,
            // and the result is passed on to the script handler.
            if (Request.QueryString["language"] != null) 
            {
                currLang = Request.QueryString["language"];
            }
            else
            {
                currLang = UserInfo.Profile.PreferredLocale;
            }

            // The script handler URL carries portal, module, admin flag and language, so the
            // script it returns is specific to this module instance and locale.
            this.Page.ClientScript.RegisterClientScriptInclude(this.Page.GetType(), "dorvator_comm.scripts", this.Page.ResolveUrl("~/DesktopModules/DrameTra/Commerce/scripts/scripts.ashx") + "?PortalId=" + this.PortalId + "&ModuleId=" + this.ModuleId + "&isadmin=true&language="+ currLang);

            // Creates the client history object with JSON.stringify and JSON.parse as its
            // serializers.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "history", "window.dhtmlHistory.create({ toJSON: function (o) { return JSON.stringify(o); }, fromJSON: function (s) { return JSON.parse(s); } });",   true);
            // The handler has to be attached on every request, callbacks included, because the
            // page object is rebuilt each time; without it cbShell_Callback never runs.
            cbShell.CallbackHandler += new Callback.CallbackEventHandler(cbShell_Callback);
            DotNetNuke.Framework.jQuery.RegisterDorvatorJQueryPlugins(this.Page);
            LoadMenu();
            
            // Setup runs only until IsInstalled is stored as "True"; a failure is logged and
            // swallowed, so the flag stays unset and setup is tried again on the next load.
            if (!Settings.IsInstalled)
            {
                try
                {
                    PurchaseConfig pc = new PurchaseConfig();
                    pc.PurchaseInit(this.PortalId,this.ModuleId);
                    CommerceSettingsController.Update("IsInstalled", "True", PortalId, ModuleId);
                }
                catch (Exception ex)
                {
                    DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
                }
            }


            HtmlGenericControl objHeadLink = new HtmlGenericControl("link");
            objHeadLink.Attributes["rel"] = "stylesheet";
            objHeadLink.Attributes["type"] = "text/css";
            objHeadLink.Attributes["href"] = this.Page.ResolveUrl("~/DesktopModules/DrameTra/Commerce/ControlPanel.css");
            // The link is added only when the page has a control with ID "CSS"; at index 0 it
            // comes before the other stylesheets there, so later sheets can override it.
            Control ctrl = this.Page.FindControl("CSS");

            if (ctrl != null)
            {
                ctrl.Controls.AddAt(0, objHeadLink);
            }

            lblProd.Visible = true;
            lblCopy.Visible = true;
            lblProd.Text = "Commerce " + Assembly.GetExecutingAssembly().GetName().Version.ToString();
            lblCopy.Text = string.Format("&nbsp;&nbsp;©{0}", DateTime.Now.Year) + " Example Software Inc.";

            //First Run
            if (this.Settings.OrderSeed == 0)
            {
                // An OrderSeed of 0 is treated as a store not yet set up, so the options view
                // opens; otherwise the dashboard opens.
                GetControl("admin_options", string.Empty);
            }
            else
            {
                GetControl("admin_dashboard", string.Empty);
            }

            // A posted cpview field replaces the default view, because GetControl clears the
            // placeholder before adding.
            if (Request.Form["cpview"]!=null)
            {
                GetControl(Request.Form["cpview"], string.Empty);
            }
        }

        /// <summary>
        /// Each view node in the config becomes a top-level li whose id is the view key. A view
        /// whose permissions attribute is empty is always listed. Otherwise it is listed only if
        /// the user has Edit access under at least one of its comma-separated permission keys.
        /// </summary>
        private void LoadMenu()
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(Server.MapPath("~/DesktopModules/DrameTra/Commerce/config/controlpanel.config"));

            MenuItems = "<ul>";
            int x =0;

            if (doc != null)
            {

                XmlNodeList views = doc.SelectNodes("//views/view");

                foreach (XmlNode view in views)
                {
                    // Every view node must carry a permissions attribute, even an empty one,
                    // because its Value is read directly.
                    string perms = view.Attributes["permissions"].Value;

                    bool showMenu = true;

                    if (!string.IsNullOrEmpty(perms))
                    {

                        showMenu = false;
                        foreach (string perm in perms.Split(Convert.ToChar(",")))
                        {
                            if (DotNetNuke.Security.Permissions.ModulePermissionController.HasModuleAccess(DotNetNuke.Security.SecurityAccessLevel.Edit, perm, ModuleConfiguration))
                            {
                                showMenu = true;
                                break;
                            }
                        }
                    }
                    else
                    {
                        showMenu = true;
                    }

                    if (showMenu)
                    {
                        // The admin_home entry leaves the shell by going to the page's own tab
                        // URL; every other entry calls the client LoadView function with its key.
                        if (view.Attributes["key"].Value == "admin_home")
                        {
                            MenuItems += "<li id=\"" + view.Attributes["key"].Value + "\"><div><span  onclick=\"window.location.href='" + DotNetNuke.Common.Globals.NavigateURL(TabId) + "'\">";
                        }
                        else
                        {
                            MenuItems += "<li id=\"" + view.Attributes["key"].Value + "\"><div><span  onclick=\"LoadView('" + view.Attributes["key"].Value + "');\">";
                        }

                        // Label text comes from the first child node's text, falling back to the
                        // title attribute when that text is empty.
                        if (string.IsNullOrEmpty(view.FirstChild.InnerText))
                        {
                            MenuItems += view.Attributes["title"].Value;
                        }
                        else
                        {
                            MenuItems += view.FirstChild.InnerText;
                        }

                        MenuItems += "</span>";

                        //subviews
                        XmlNodeList subviews = view.SelectNodes("//views/view[@key='" + view.Attributes["key"].Value + "']/subviews/view");
                        // Subviews are found by matching the parent's key from the document root,
                        // so two views sharing a key would each list the subviews of both.
                        if (subviews.Count > 0)
                        {
                            MenuItems += "<ul>";
                            foreach (XmlNode subview in subviews)
                            {
                                // Subview items always use LoadView and get no permission check of
                                // their own; they are listed whenever their parent is.
                                MenuItems += "<li id=\"" + subview.Attributes["key"].Value + "\"><div><span onclick=\"LoadView('" + subview.Attributes["key"].Value + "');\">";

                                if (string.IsNullOrEmpty(subview.FirstChild.InnerText))
                                {
                                    MenuItems += subview.Attributes["title"].Value;
                                }
                                else
                                {
                                    MenuItems += subview.FirstChild.InnerText;
                                }

                                MenuItems += "</span></div></li>";

                            }

                            MenuItems += "</ul>";
                        }

                        MenuItems += "</div></li>";
                    }
                    x++;
                }
            }

            MenuItems += "</ul>";
        }

        #region CallBack Handling

        /// <summary>
        /// Index 0 of the callback parameters is the view key and index 1 an options string. The
        /// literal "undefined", which a missing client value can arrive as, is mapped to empty so
        /// that no Params are set.
        /// </summary>
        public void cbShell_Callback(object sender, CallBackEventArgs e)
        {
            try
            {
                string view = string.Empty;

                if (e.Parameters[1] != null)
                {
                    view = e.Parameters[1];
                }

                if (view == "undefined")
                {
                    view = string.Empty;
                }

                GetControl(e.Parameters[0], view);
                StringWriter swriter = new StringWriter();
                HtmlTextWriter hwriterr = new HtmlTextWriter(swriter);
                // Only the placeholder is rendered into the callback output, so the client
                // receives just the view's HTML.
                plhControlPanel.RenderControl(e.Output);
            }
            catch(Exception ex)
            {
                // Any failure is sent back as the exception message in place of the view HTML.
                // This includes a view name outside the views folder and a control that is not a
                // CommerceControlPanelBase.
                Literal lit = new Literal();
                lit.Text = ex.Message;
                lit.RenderControl(e.Output);
            }
		}
        #endregion

        #region Shell

        /// <summary>
        /// GetControl - Builds the controlpanel UI View
        /// 
        ///  Notes: CPUI
        ///  Creates the View control
        ///  Loads Cp Base control
        ///  Sets the user controls module Configuration
        ///  Adds the user control to the plhControlPanel Place Holder
        /// </summary>
        /// <param name="view"></param>
        public void GetControl(string view, string options)
        {
            // Clearing first makes each call replace the current view rather than stack on it.
            plhControlPanel.Controls.Clear();

            string viewsPath = "~/DesktopModules/DrameTra/Commerce/views/";
            string relPath = string.Empty;
            relPath = viewsPath + view + ".ascx";

            // Both paths are made absolute and the folder path gets a trailing separator. A name
            // such as "../x", or one resolving into a sibling folder whose name merely starts the
            // same way, then fails the prefix test and throws.
            string viewsDir = Path.GetFullPath(Server.MapPath(viewsPath)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string viewFile = Path.GetFullPath(Server.MapPath(relPath));
            if (!viewFile.StartsWith(viewsDir, StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("Invalid view.", "view");
            }

            // The cast throws InvalidCastException if the user control at that path does not
            // derive from CommerceControlPanelBase.
            CommerceControlPanelBase control = (CommerceControlPanelBase)LoadControl(relPath);
            // The view key becomes the control ID, and the shell's module configuration is handed
            // to the view so both refer to the same portal and module.
            control.ID = view;
            control.ModuleConfiguration = this.ModuleConfiguration;
            // Params keeps the control's own default when options is empty.
            if (options != string.Empty)
            {
                control.Params = options;
            }

            if (!plhControlPanel.Controls.Contains(control))
            {
                plhControlPanel.Controls.Add(control);
            }
        }
       
        #endregion
	}
}
