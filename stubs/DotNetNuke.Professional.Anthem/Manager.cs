// Stand-in for the Anthem callback library: runs a callback (a control method or a control event) inside the
// page's own life cycle and answers with the method's value, the new HTML of the updated controls, the new
// view state and the scripts to run, as JSON.
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Script.Serialization;
using System.Web.UI;

namespace DotNetNuke.Professional.Anthem
{
    public partial class Manager
    {
        private const string ItemKey = "Anthem.Manager";
        private readonly List<Control> _controls = new List<Control>();
        private readonly List<string> _scripts = new List<string>();
        private readonly Dictionary<string, string> _updated = new Dictionary<string, string>();
        private object _value;
        private string _error;
        private bool _hooked;

        public static bool IsCallBack
        {
            get
            {
                var context = HttpContext.Current;
                return context != null && (context.Request.QueryString["Anthem_CallBack"] == "true" || context.Request.Form["Anthem_CallBack"] == "true");
            }
        }

        private static Manager Current
        {
            get
            {
                var items = HttpContext.Current.Items;
                var manager = items[ItemKey] as Manager;
                if (manager == null)
                {
                    manager = new Manager();
                    items[ItemKey] = manager;
                }
                return manager;
            }
        }

        public static void Register(Control control)
        {
            var manager = Current;
            if (!manager._controls.Contains(control))
            {
                manager._controls.Add(control);
            }
            var page = control.Page;
            if (page == null || manager._hooked)
            {
                return;
            }
            manager._hooked = true;
            if (IsCallBack)
            {
                page.LoadComplete += manager.Page_LoadComplete;
                page.SaveStateComplete += manager.Page_SaveStateComplete;
            }
            else
            {
                page.ClientScript.RegisterClientScriptBlock(typeof(Manager), "Anthem", ReadScript(), true);
            }
        }

        public static void AddScriptForClientSideEval(string script)
        {
            Current._scripts.Add(script);
        }

        public static void RegisterStartupScript(string key, string script)
        {
            var page = HttpContext.Current.Handler as Page;
            if (IsCallBack || page == null)
            {
                AddScriptForClientSideEval(StripScriptTags(script));
            }
            else
            {
                page.ClientScript.RegisterStartupScript(typeof(Manager), key, script, !script.Contains("<script"));
            }
        }

        public static void RegisterClientScriptBlock(Type type, string key, string script)
        {
            var page = HttpContext.Current.Handler as Page;
            if (IsCallBack || page == null)
            {
                AddScriptForClientSideEval(StripScriptTags(script));
            }
            else
            {
                page.ClientScript.RegisterClientScriptBlock(type, key, script, !script.Contains("<script"));
            }
        }

        /// <summary>True from the page's PreRender on: hidden Anthem controls then still render, as an empty container.</summary>
        internal static bool IsRendering
        {
            get { return HttpContext.Current != null && HttpContext.Current.Items["Anthem.Rendering"] != null; }
        }

        internal static void HookRender(Page page)
        {
            var items = HttpContext.Current == null ? null : HttpContext.Current.Items;
            if (page == null || items == null || items["Anthem.RenderHooked"] != null)
            {
                return;
            }
            items["Anthem.RenderHooked"] = true;
            page.PreRender += (sender, e) => items["Anthem.Rendering"] = true;
        }

        /// <summary>The Visible of each Anthem control: what was set (shown by default), and shown anyway from PreRender on, below a visible parent.</summary>
        internal static bool IsVisible(Control control, StateBag viewState)
        {
            return (IsRendering || viewState["AnthemVisible"] as bool? != false) && (control.Parent == null || control.Parent.Visible);
        }

        /// <summary>Called by each Anthem control as it renders (an empty container when hidden, so a callback can show it): keeps its HTML when it is to be updated.</summary>
        internal static void WriteControl(Control control, HtmlTextWriter writer, StateBag viewState, Action<HtmlTextWriter> render)
        {
            var updatable = control as IUpdatableControl;
            var sb = new StringBuilder();
            if (viewState["AnthemVisible"] as bool? != false)
            {
                using (var inner = new HtmlTextWriter(new StringWriter(sb)))
                {
                    render(inner);
                }
            }
            var html = "<span id=\"Anthem_" + control.ClientID + "__\">" + sb + "</span>";
            writer.Write(html);
            if (HttpContext.Current != null && IsCallBack && updatable != null && updatable.UpdateAfterCallBack)
            {
                Current._updated[control.ClientID] = html;
            }
        }

        private void Page_LoadComplete(object sender, EventArgs e)
        {
            var request = HttpContext.Current.Request;
            var methodName = request.Form["Anthem_CallBackMethod"];
            if (string.IsNullOrEmpty(methodName))
            {
                return;
            }
            var target = request.Form["Anthem_CallBackType"];
            var control = _controls.Find(c => c.ClientID == target || c.UniqueID == target);
            if (control == null)
            {
                _error = "CONTROLNOTFOUND";
                return;
            }
            MethodInfo method = null;
            foreach (var m in control.GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance))
            {
                if (m.Name == methodName && m.GetCustomAttributes(typeof(MethodAttribute), true).Length > 0)
                {
                    method = m;
                    break;
                }
            }
            if (method == null)
            {
                _error = "METHODNOTFOUND";
                return;
            }
            var parameters = method.GetParameters();
            var args = new object[parameters.Length];
            for (var i = 0; i < parameters.Length; i++)
            {
                var raw = request.Form["Anthem_CallBackArgument" + i];
                var type = parameters[i].ParameterType;
                args[i] = raw == null || (raw == "null" && type != typeof(string)) ? null : Convert.ChangeType(raw, type);
            }
            try
            {
                _value = method.Invoke(control, args);
            }
            catch (TargetInvocationException ex)
            {
                _error = ex.InnerException.Message;
            }
        }

        private void Page_SaveStateComplete(object sender, EventArgs e)
        {
            ((Page)sender).SetRenderMethodDelegate(RenderCallBack);
        }

        private void RenderCallBack(HtmlTextWriter output, Control container)
        {
            var sb = new StringBuilder();
            using (var writer = new HtmlTextWriter(new StringWriter(sb)))
            {
                foreach (Control child in container.Controls)
                {
                    child.RenderControl(writer);
                }
            }
            var html = sb.ToString();
            var response = new Dictionary<string, object>
            {
                { "value", _value },
                { "error", _error },
                { "viewState", HiddenValue(html, "__VIEWSTATE") },
                { "eventValidation", HiddenValue(html, "__EVENTVALIDATION") },
                { "controls", _updated },
                { "script", _scripts }
            };
            var context = HttpContext.Current;
            context.Response.ContentType = "application/json";
            output.Write(new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.Serialize(response));
        }

        private static string HiddenValue(string html, string name)
        {
            var match = Regex.Match(html, "id=\"" + name + "\" value=\"([^\"]*)\"");
            return match.Success ? HttpUtility.HtmlDecode(match.Groups[1].Value) : null;
        }

        private static string StripScriptTags(string script)
        {
            return Regex.Replace(script, "</?script[^>]*>", "", RegexOptions.IgnoreCase);
        }

        private static string ReadScript()
        {
            using (var stream = typeof(Manager).Assembly.GetManifestResourceStream("DotNetNuke.Professional.Anthem.Anthem.js"))
            using (var reader = new StreamReader(stream))
            {
                return reader.ReadToEnd();
            }
        }
    }
}
