// Stand-in for the platform's Exceptions: logs errors to the event log and shows them in the module's container.
using System;
using System.Threading;
using System.Web;
using System.Web.UI;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;

namespace DotNetNuke.Services.Exceptions
{
    public static partial class Exceptions
    {
        public static void ProcessModuleLoadException(PortalModuleBase objPortalModuleBase, Exception exc)
        {
            ProcessModuleLoadException((Control)objPortalModuleBase, exc, true);
        }

        public static void ProcessModuleLoadException(PortalModuleBase objPortalModuleBase, Exception exc, bool DisplayErrorMessage)
        {
            ProcessModuleLoadException((Control)objPortalModuleBase, exc, DisplayErrorMessage);
        }

        public static void ProcessModuleLoadException(string FriendlyMessage, PortalModuleBase objPortalModuleBase, Exception exc, bool DisplayErrorMessage)
        {
            ProcessModuleLoadException(FriendlyMessage, (Control)objPortalModuleBase, exc, DisplayErrorMessage);
        }

        public static void ProcessModuleLoadException(Control ctrl, Exception exc)
        {
            ProcessModuleLoadException(ctrl, exc, true);
        }

        public static void ProcessModuleLoadException(Control ctrl, Exception exc, bool DisplayErrorMessage)
        {
            ProcessModuleLoadException("An error has occurred.", ctrl, exc, DisplayErrorMessage);
        }

        public static void ProcessModuleLoadException(string FriendlyMessage, Control ctrl, Exception exc)
        {
            ProcessModuleLoadException(FriendlyMessage, ctrl, exc, true);
        }

        // A redirect (ThreadAbortException) is no error: it goes on.
        public static void ProcessModuleLoadException(string FriendlyMessage, Control ctrl, Exception exc, bool DisplayErrorMessage)
        {
            if (exc is ThreadAbortException) return;
            LogException(exc);
            if (!DisplayErrorMessage || ctrl == null) return;
            var message = FriendlyMessage + " " + HttpUtility.HtmlEncode(exc.Message);
            if (UserController.GetCurrentUserInfo().IsSuperUser) message += "<pre>" + HttpUtility.HtmlEncode(exc.ToString()) + "</pre>";
            Skin.AddModuleMessage(ctrl, message, ModuleMessage.ModuleMessageType.RedError);
        }

        public static void ProcessPageLoadException(Exception exc)
        {
            ProcessPageLoadException(exc, null);
        }

        public static void ProcessPageLoadException(Exception exc, string URL)
        {
            if (exc is ThreadAbortException) return;
            LogException(exc);
            if (HttpContext.Current != null && !string.IsNullOrEmpty(URL)) HttpContext.Current.Response.Redirect(URL, true);
            else throw new HttpException(500, exc.Message, exc);
        }

        /// <summary>
        /// This stub writes the exception to standard error and inserts a GENERAL_EXCEPTION row
        /// straight into EventLog, dropping any failure of that insert, where the platform logs
        /// through its exception log controller.
        /// </summary>
        public static void LogException(Exception exc)
        {
            if (exc == null || exc is ThreadAbortException) return;
            Console.Error.WriteLine(exc);
            try
            {
                var settings = PortalController.GetCurrentPortalSettings();
                var user = UserController.GetCurrentUserInfo();
                DataProvider.Instance().Execute(
                    "INSERT INTO EventLog (LogGUID, LogTypeKey, LogUserID, LogUserName, LogPortalID, LogPortalName, LogCreateDate, LogServerName, LogProperties) VALUES (UUID(), @p0, @p1, @p2, @p3, @p4, NOW(), @p5, @p6)",
                    "GENERAL_EXCEPTION", user.UserID, user.Username, settings == null ? -1 : settings.PortalId, settings == null ? "" : settings.PortalName, Environment.MachineName, exc.ToString());
            }
            catch (Exception logError)
            {
                Console.Error.WriteLine(logError.Message);
            }
        }
    }
}
