/*
 * Hosts the user picker in its own page. Query-string values give the tab, portal, module control
 * path, resource file and locale, each parsed once and cached in a field. Page_Load sets the
 * thread culture, localizes the close link and fills the CSS placeholder with stylesheet links for
 * the host, the active tab's skin, the portal and the module folder. Whether a skin or module
 * stylesheet file exists is remembered in a Hashtable cached under DLCSS, so later requests skip
 * the disk check unless caching is turned off.
 */
using System;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Tabs;

using System.Globalization;
using System.Threading;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// Page class; CSS and lnkClose are wired to the markup controls with those IDs.
    /// </summary>
    public class UserPickerPage : System.Web.UI.Page
    {
        #region Controls
        protected System.Web.UI.WebControls.PlaceHolder CSS;
        protected System.Web.UI.WebControls.HyperLink lnkClose;
        #endregion

        #region Private Member Variables
        /// <summary>
        /// -1 and the empty string mean a value not yet read. A missing or unparsable parameter
        /// leaves the default, so it is read again on the next access.
        /// </summary>
        private int _iPortalID = -1;
        private int _iTabID = -1;

        private string _sLocalResourceFile = "";
        private string _sLocale = "";
        private string _sModuleControlSrc = "";
        #endregion

        #region Public Properties
        public int TabID
        {
            get
            {
                if (_iTabID == -1 && Page.Request.QueryString["tabid"] != null)
                {
                    try
                    {
                        _iTabID = int.Parse(Page.Request.QueryString["tabid"]);
                    }
                    catch
                    {
                        _iTabID = -1;
                    }
                }
                return _iTabID;
            }
        }
        public int PortalID
        {
            get
            {
                if (_iPortalID == -1 && Page.Request.QueryString["pid"] != null)
                {
                    try
                    {
                        _iPortalID = int.Parse(Page.Request.QueryString["pid"]);
                    }
                    catch
                    {
                        _iPortalID = -1;
                    }
                }
                return _iPortalID;
            }
        }
        /// <summary>
        /// Path of the module control, from the URL-decoded mcs parameter; ManageStyleSheets uses
        /// its folder to find module.css.
        /// </summary>
        public string ModuleControlSrc
        {
            get
            {
                if (_sModuleControlSrc == "" && Page.Request.QueryString["mcs"] != null)
                {
                    try
                    {
                        _sModuleControlSrc = Server.UrlDecode(Page.Request.QueryString["mcs"]);
                    }
                    catch
                    {
                        _sModuleControlSrc = "";
                    }
                }
                return _sModuleControlSrc;
            }
        }
        public string LocalResourceFile
        {
            get
            {
                if (_sLocalResourceFile == "" && Page.Request.QueryString["lrf"] != null)
                {
                    try
                    {
                        _sLocalResourceFile = Server.UrlDecode(Page.Request.QueryString["lrf"]);
                    }
                    catch
                    {
                        _sLocalResourceFile = "";
                    }
                }
                return _sLocalResourceFile;
            }
        }
        /// <summary>
        /// Culture name from the l parameter; an empty value makes SetupUI create the invariant
        /// culture.
        /// </summary>
        public string Locale
        {
            get
            {
                if (_sLocale == "" && Page.Request.QueryString["l"] != null)
                {
                    try
                    {
                        _sLocale = Server.UrlDecode(Page.Request.QueryString["l"]);
                    }
                    catch
                    {
                        _sLocale = "";
                    }
                }
                return _sLocale;
            }
        }
        #endregion

        #region Private Member Events
        /// <summary>
        /// Runs on every request, postbacks included; exceptions go to DotNetNuke's module load
        /// exception handling.
        /// </summary>
        protected void Page_Load(System.Object sender, System.EventArgs e)
        {
            try
            {
                SetupUI();
            }
            catch (Exception exc)
            {
                DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(this, exc);
            }
        }
        #endregion

        #region Private Methods
        private void SetupUI()
        {
            ManageStyleSheets();

            // Locale must be a culture name CultureInfo accepts; an unknown name throws, and
            // Page_Load catches it.
            Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo(Locale);
            lnkClose.Text = DotNetNuke.Services.Localization.Localization.GetString("lnkClose", LocalResourceFile);
        }

        private void ManageStyleSheets()
        {
            // PortalSettings is built for TabID from an alias that holds only the portal id. Its
            // ActiveTab supplies the skin paths and its HomeDirectory the portal folder.
            DotNetNuke.Entities.Portals.PortalAliasInfo portalAliasInfo = new DotNetNuke.Entities.Portals.PortalAliasInfo();
            portalAliasInfo.PortalID = PortalID;
            DotNetNuke.Entities.Portals.PortalSettings settings = new DotNetNuke.Entities.Portals.PortalSettings(TabID, portalAliasInfo);

            System.Web.UI.Control ctlCSS = FindControl("CSS");
            string sCSS;

            // Maps each stylesheet's element id to its URL, or to an empty string when the file
            // was not found, so a miss is cached as well as a hit.
            System.Collections.Hashtable htCSS = (System.Collections.Hashtable)DataCache.GetCache("DLCSS");
            if (htCSS == null)
            {
                htCSS = new System.Collections.Hashtable();
            }

            // Without a CSS placeholder on the page, no links are added.
            if (ctlCSS != null)
            {
                // Adding CSS reference per DORVATOR module control, not afterwards in the html (we want to be able to override these settings)
                // also see http://www.microsoft.com/mscorp/ip/standards/html2.asp
                sCSS = Globals.CreateValidID(Globals.HostPath);
                // The host default.css is linked every time, without a file check.
                System.Web.UI.HtmlControls.HtmlGenericControl ctlStyleSheet = new System.Web.UI.HtmlControls.HtmlGenericControl("LINK");
                ctlStyleSheet.ID = sCSS;
                ctlStyleSheet.Attributes["rel"] = "stylesheet";
                ctlStyleSheet.Attributes["type"] = "text/css";
                ctlStyleSheet.Attributes["href"] = Globals.HostPath + "default.css";
                ctlCSS.Controls.Add(ctlStyleSheet);

                // The skin folder's skin.css is checked on disk only when its id is not yet in the
                // table; the table is then stored back in the cache unless caching is off.
                sCSS = Globals.CreateValidID(settings.ActiveTab.SkinPath);
                if (!htCSS.ContainsKey(sCSS))
                {
                    if (System.IO.File.Exists(Server.MapPath(settings.ActiveTab.SkinPath) + "skin.css"))
                    {
                        htCSS[sCSS] = settings.ActiveTab.SkinPath + "skin.css";
                    }
                    else
                    {
                        htCSS[sCSS] = "";
                    }
                    if (DotNetNuke.Entities.Host.Host.PerformanceSetting != Globals.PerformanceSettings.NoCaching)
                    {
                        DataCache.SetCache("DLCSS", htCSS);
                    }
                }
                if (htCSS[sCSS].ToString() != "")
                {
                    ctlStyleSheet = new System.Web.UI.HtmlControls.HtmlGenericControl("LINK");
                    ctlStyleSheet.ID = sCSS;
                    ctlStyleSheet.Attributes["rel"] = "stylesheet";
                    ctlStyleSheet.Attributes["type"] = "text/css";
                    ctlStyleSheet.Attributes["href"] = htCSS[sCSS].ToString();
                    ctlCSS.Controls.Add(ctlStyleSheet);
                }

                // The skin's own stylesheet sits next to its .ascx with a .css extension; for
                // example, Home.ascx gives Home.css.
                sCSS = Globals.CreateValidID(settings.ActiveTab.SkinSrc.Replace(".ascx", ".css"));
                if (!htCSS.ContainsKey(sCSS))
                {
                    if (System.IO.File.Exists(Server.MapPath(settings.ActiveTab.SkinSrc.Replace(".ascx", ".css"))))
                    {
                        htCSS[sCSS] = settings.ActiveTab.SkinSrc.Replace(".ascx", ".css");
                    }
                    else
                    {
                        htCSS[sCSS] = "";
                    }
                    if (DotNetNuke.Entities.Host.Host.PerformanceSetting != Globals.PerformanceSettings.NoCaching)
                    {
                        DataCache.SetCache("DLCSS", htCSS);
                    }
                }
                if (htCSS[sCSS].ToString() != "")
                {
                    ctlStyleSheet = new System.Web.UI.HtmlControls.HtmlGenericControl("LINK");
                    ctlStyleSheet.ID = sCSS;
                    ctlStyleSheet.Attributes["rel"] = "stylesheet";
                    ctlStyleSheet.Attributes["type"] = "text/css";
                    ctlStyleSheet.Attributes["href"] = htCSS[sCSS].ToString();
                    ctlCSS.Controls.Add(ctlStyleSheet);
                }

                // portal.css in the portal home folder is linked without a file check.
                sCSS = Globals.CreateValidID(settings.HomeDirectory);
                ctlStyleSheet = new System.Web.UI.HtmlControls.HtmlGenericControl("LINK");
                ctlStyleSheet.ID = sCSS;
                ctlStyleSheet.Attributes["rel"] = "stylesheet";
                ctlStyleSheet.Attributes["type"] = "text/css";
                ctlStyleSheet.Attributes["href"] = settings.HomeDirectory + "portal.css";
                ctlCSS.Controls.Add(ctlStyleSheet);

                // mcs must contain a '/'. The folder id is everything before the last slash, and
                // without one Substring gets length -1 and throws. For
                // /DesktopModules/Lib/View.ascx the file checked is
                // /DesktopModules/Lib/module.css.
                sCSS = Globals.CreateValidID(ModuleControlSrc.Substring(0, ModuleControlSrc.LastIndexOf("/")));
                if (!htCSS.ContainsKey(sCSS))
                {
                    if (System.IO.File.Exists(Server.MapPath(ModuleControlSrc.Substring(0, ModuleControlSrc.LastIndexOf("/") + 1)) + "module.css"))
                    {
                        htCSS[sCSS] = ModuleControlSrc.Substring(0, ModuleControlSrc.LastIndexOf("/") + 1) + "module.css";
                    }
                    else
                    {
                        htCSS[sCSS] = "";
                    }
                    if (DotNetNuke.Entities.Host.Host.PerformanceSetting != Globals.PerformanceSettings.NoCaching)
                    {
                        DataCache.SetCache("DLCSS", htCSS);
                    }
                }
                // module.css is inserted at index 0 so its link comes before the others. It is
                // skipped when a control with the same id is already in the placeholder.
                if (htCSS[sCSS].ToString() != "" && ctlCSS != null && ctlCSS.FindControl(sCSS) == null)
                {
                    ctlStyleSheet = new System.Web.UI.HtmlControls.HtmlGenericControl("LINK");
                    ctlStyleSheet.ID = sCSS;
                    ctlStyleSheet.Attributes["rel"] = "stylesheet";
                    ctlStyleSheet.Attributes["type"] = "text/css";
                    ctlStyleSheet.Attributes["href"] = htCSS[sCSS].ToString();
                    ctlCSS.Controls.AddAt(0, ctlStyleSheet);
                }
            }
        }
        #endregion
    }
}
