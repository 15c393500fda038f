// Stand-in for the platform's Globals: site paths and the URLs that the host page Default.aspx resolves.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Hosting;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Security.Permissions;

namespace DotNetNuke.Common
{
    public static partial class Globals
    {
        public enum PerformanceSettings
        {
            NoCaching = 0,
            LightCaching = 1,
            ModerateCaching = 3,
            HeavyCaching = 6
        }

        public enum PortalRegistrationType
        {
            NoRegistration = 0,
            PrivateRegistration = 1,
            PublicRegistration = 2,
            VerifiedRegistration = 3
        }

        public const string glbDefaultPage = "Default.aspx";

        public static string ApplicationPath
        {
            get
            {
                var path = HostingEnvironment.ApplicationVirtualPath ?? (HttpContext.Current != null ? HttpContext.Current.Request.ApplicationPath : "/");
                return path == "/" ? "" : path.TrimEnd('/');
            }
        }

        public static string ApplicationMapPath
        {
            get
            {
                var path = HostingEnvironment.ApplicationPhysicalPath ?? AppDomain.CurrentDomain.BaseDirectory;
                return path.TrimEnd('/', '\\');
            }
        }

        public static string HostPath
        {
            get { return ApplicationPath + "/Portals/_default/"; }
        }

        public static string HostMapPath
        {
            get { return System.IO.Path.Combine(ApplicationMapPath, "Portals", "_default") + System.IO.Path.DirectorySeparatorChar; }
        }

        public static string ServerName
        {
            get { return Environment.MachineName; }
        }

        public static PortalSettings GetPortalSettings()
        {
            return PortalController.GetCurrentPortalSettings();
        }

        public static string NavigateURL()
        {
            var settings = GetPortalSettings();
            return NavigateURL(settings == null ? -1 : settings.ActiveTab.TabID, "");
        }

        public static string NavigateURL(int tabID)
        {
            return NavigateURL(tabID, "");
        }

        public static string NavigateURL(string controlKey)
        {
            var settings = GetPortalSettings();
            return NavigateURL(settings == null ? -1 : settings.ActiveTab.TabID, controlKey);
        }

        public static string NavigateURL(string controlKey, params string[] additionalParameters)
        {
            var settings = GetPortalSettings();
            return NavigateURL(settings == null ? -1 : settings.ActiveTab.TabID, controlKey, additionalParameters);
        }

        public static string NavigateURL(int tabID, string controlKey)
        {
            return NavigateURL(tabID, controlKey, new string[0]);
        }

        public static string NavigateURL(int tabID, string controlKey, params string[] additionalParameters)
        {
            return NavigateURL(tabID, false, GetPortalSettings(), controlKey, additionalParameters);
        }

        public static string NavigateURL(int tabID, PortalSettings settings, string controlKey, params string[] additionalParameters)
        {
            return NavigateURL(tabID, false, settings, controlKey, additionalParameters);
        }

        public static string NavigateURL(int tabID, bool isSuperTab, PortalSettings settings, string controlKey, params string[] additionalParameters)
        {
            return NavigateURL(tabID, isSuperTab, settings, controlKey, null, additionalParameters);
        }

        // Default.aspx?tabid=N[&ctl=KEY][&name=value...]
        public static string NavigateURL(int tabID, bool isSuperTab, PortalSettings settings, string controlKey, string language, params string[] additionalParameters)
        {
            // This stub always builds a plain Default.aspx?tabid= query and ignores isSuperTab,
            // settings and language, while the platform turns the tab and parameters into a
            // friendly URL through its URL provider.
            var url = ApplicationPath + "/" + glbDefaultPage;
            var query = new List<string>();
            if (tabID != -1) query.Add("tabid=" + tabID);
            if (!string.IsNullOrEmpty(controlKey)) query.Add("ctl=" + HttpUtility.UrlEncode(controlKey));
            if (additionalParameters != null)
            {
                foreach (var parameter in additionalParameters)
                {
                    if (!string.IsNullOrEmpty(parameter)) query.Add(parameter.TrimStart('&', '?'));
                }
            }
            return query.Count == 0 ? url : url + "?" + string.Join("&", query);
        }

        public static string AccessDeniedURL()
        {
            return AccessDeniedURL("");
        }

        public static string AccessDeniedURL(string Message)
        {
            var url = NavigateURL("Access Denied");
            return string.IsNullOrEmpty(Message) ? url : url + (url.Contains("?") ? "&" : "?") + "message=" + HttpUtility.UrlEncode(Message);
        }

        public static string LoginURL(string returnURL, bool @override)
        {
            return NavigateURL("Login") + (string.IsNullOrEmpty(returnURL) ? "" : "&returnurl=" + HttpUtility.UrlEncode(returnURL));
        }

        public static bool ValidateLoginTabID(int tabId)
        {
            var tab = new DotNetNuke.Entities.Tabs.TabController().GetTab(tabId);
            return tab != null && !tab.IsDeleted;
        }

        /// <summary>
        /// In this stub the result is true whenever the user can administer the page; the platform
        /// also requires that the user has switched the page into edit mode.
        /// </summary>
        public static bool IsEditMode()
        {
            return TabPermissionController.CanAdminPage();
        }

        public static string ResolveUrl(string url)
        {
            if (string.IsNullOrEmpty(url)) return url;
            return url.StartsWith("~") ? ApplicationPath + url.Substring(1) : url;
        }

        public static string AddHTTP(string strURL)
        {
            if (string.IsNullOrEmpty(strURL)) return strURL;
            if (strURL.StartsWith("mailto:") || strURL.Contains("://") || strURL.StartsWith("/") || strURL.StartsWith("~")) return strURL;
            var secure = HttpContext.Current != null && HttpContext.Current.Request.IsSecureConnection;
            return (secure ? "https://" : "http://") + strURL;
        }

        /// <summary>
        /// This stub always returns true, where the platform reads this from a setting.
        /// </summary>
        public static bool UsePortNumber()
        {
            return true;
        }

        public static string GetDomainName(HttpRequest request)
        {
            return (request.Url.Authority + request.ApplicationPath).TrimEnd('/');
        }

        public static string CreateValidID(string inputValue)
        {
            var id = Regex.Replace(inputValue ?? "", "[^A-Za-z0-9_-]", "_");
            return id.Length > 0 && char.IsDigit(id[0]) ? "_" + id : id;
        }

        public static string FormatAddress(object Unit, object Street, object City, object Region, object Country, object PostalCode)
        {
            var parts = new[] { Unit, Street, City, Region, Country, PostalCode }.Select(p => Convert.ToString(p)).Where(p => !string.IsNullOrEmpty(p));
            return string.Join(", ", parts);
        }

        /// <summary>The element named ContentType of the XML (its root when no name is given).</summary>
        public static System.Xml.XmlNode GetContent(string Content, string ContentType)
        {
            var doc = new System.Xml.XmlDocument();
            doc.LoadXml(Content);
            return string.IsNullOrEmpty(ContentType) ? doc.DocumentElement : doc.SelectSingleNode("//" + ContentType);
        }

        public static ArrayList GetPortalTabs(ArrayList objDesktopTabs, bool blnNoneSpecified, bool blnHidden, bool blnDeleted, bool blnURL)
        {
            var tabs = new ArrayList();
            if (blnNoneSpecified) tabs.Add(new TabInfo { TabID = -1, TabName = "<None Specified>" });
            foreach (TabInfo tab in objDesktopTabs)
            {
                if ((blnHidden || tab.IsVisible) && (blnDeleted || !tab.IsDeleted) && (blnURL || string.IsNullOrEmpty(tab.Url)))
                {
                    tabs.Add(tab);
                }
            }
            return tabs;
        }
    }
}
