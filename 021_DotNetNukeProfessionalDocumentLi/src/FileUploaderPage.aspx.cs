/*
 * Hosts a file-upload control in a page meant for an iframe, reading portal, tab, module source
 * and flat-view settings from the query string. On load it adds stylesheet links for the host,
 * skin, skin file, portal and module levels. Which optional stylesheets exist is remembered in a
 * shared "DLCSS" hashtable. On the first request it registers a script that asks the parent window
 * to resize the iframe. When the uploader reports completion, the handler builds a script that
 * calls back into the parent window based on what the upload produced, and rendering is captured
 * as a string so a fixed attribution span can be stripped.
 */
using System;
using System.Web.UI;
using System.Collections;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using DotNetNuke;
using DotNetNuke.Framework;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security.Roles;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Entities.Host;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// The scripts built here call resizeIFrame, fileUploaderExecuted, fileUploaderExecutedUnzip
    /// and displayDetailPanes on window.parent, so the hosting page must define those functions.
    /// </summary>
    public class FileUploaderPage : PageBase
    {
        # region Constructors

        # endregion 

        # region Controls

        protected PlaceHolder CSS;
        protected FileUploader dlFileUploader;

        # endregion

        # region Private Declarations

        /// <summary>
        /// -1 means "not read yet", and a failed parse also resets the field to -1, so a missing or
        /// bad value is looked up again on every access and still yields -1.
        /// </summary>
        private int _iPortalID = -1;
        private int _iTabID = -1;
        private string _sModuleControlSrc = "";
        /// <summary>
        /// false means both "not read" and "read as false", so a false value re-parses "ifv" on
        /// each access.
        /// </summary>
        private bool _bIsFlatView = false;

        # endregion

        # region Public Properties

        public int TabID
        {
            get
            {
                // Reads "tid" once and caches it; for example "?tid=abc" throws in int.Parse and
                // leaves -1.
                if ((_iTabID == -1) && (Page.Request.QueryString["tid"] != null))
                {
                    try
                    {
                        _iTabID = int.Parse(Page.Request.QueryString["tid"]);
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
                if ((_iPortalID == -1) && (Page.Request.QueryString["pid"] != null))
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
        public string ModuleControlSrc
        {
            get
            {
                if ((_sModuleControlSrc == "") && (Page.Request.QueryString["mcs"] != null))
                {
                    try
                    {
                        // The module control path arrives URL-encoded in "mcs" and is decoded
                        // before use as a file path and stylesheet URL.
                        _sModuleControlSrc = Page.Server.UrlDecode(Page.Request.QueryString["mcs"]);
                    }
                    catch
                    {
                        _sModuleControlSrc = "";
                    }
                }
                return _sModuleControlSrc;
            }
        }
        public bool IsFlatView
        {
            get
            {
                if ((!_bIsFlatView) && (Page.Request.QueryString["ifv"] != null))
                {
                    try
                    {
                        // bool.Parse accepts "true" or "false" in any letter case; a value such as
                        // "1" throws and falls back to false.
                        _bIsFlatView = bool.Parse(Page.Request.QueryString["ifv"]);
                    }
                    catch
                    {
                        _bIsFlatView = false;
                    }
                }
                return _bIsFlatView;
            }
        }

        # endregion

        # region Event Handlers

        /// <summary>
        /// Any failure while setting up the UI goes to the platform's module-load exception
        /// handling instead of escaping the page.
        /// </summary>
        protected void Page_Load(System.Object sender, EventArgs e) {

			try 
			{
                SetupUI();
            }
			catch (Exception exc) 
			{
                // Module failed to load
				Exceptions.ProcessModuleLoadException(this, exc);
			}

        }

        /// <summary>
        /// The whole page is rendered into a StringWriter first so the markup can be edited as text
        /// before it reaches the real writer.
        /// </summary>
        protected override void Render(HtmlTextWriter writer)
        {
            // Remove PoweredBy line from HTML
            System.IO.StringWriter stringWriter = new System.IO.StringWriter();
            HtmlTextWriter htmlWriter = new HtmlTextWriter(stringWriter);
            base.Render(htmlWriter);
            htmlWriter.Close();
            string h = stringWriter.ToString();
            // Only an exact character-for-character match of this span is removed; any change in
            // the control's output leaves the span in place.
            string new_h = h.Replace("<span style=\"font-size:smaller;\">&nbsp;(Powered&nbsp;by&nbsp;<a target=\"_blank\" href=\"http://www.brettle.com/neatupload\">NeatUpload</a>)</span>", "");

            writer.Write(new_h);
        }

        # endregion

        # region Private Methods

        private void SetupUI()
        {
            ManageStyleSheets();
            // The help script and resize call are registered only on the first request; postbacks
            // skip them.
            if (!Page.IsPostBack)
            {
                // Javascript
                string strScript = "";
                strScript += "<script language=\"javascript\" src=\"" + ResolveUrl("../../js/help.js") + "\" type=\"text/javascript\"></script>";

                // IFRAME Resize
                strScript += "<script language='javascript'>";
                // Passes the body's scroll width so the parent page can size the iframe to fit its
                // content.
                strScript += "window.parent.resizeIFrame(document.body.scrollWidth);";
                strScript += "</script>";

                Page.ClientScript.RegisterStartupScript(this.GetType(), "FileUploaderPage", strScript);
            }
        }

        private void ManageStyleSheets()
        {
            // Portal settings are built from just the query-string tab ID and an alias that
            // carries only the portal ID.
            PortalAliasInfo portalAlias = new PortalAliasInfo();
            portalAlias.PortalID = PortalID;
            PortalSettings currentPortalSettings = new PortalSettings(TabID, portalAlias);

            Control objCSS = FindControl("CSS");
            HtmlGenericControl objCSSLink;
            string strCacheKey;

            // DLCSS maps an ID made from a path to either a stylesheet URL or "" for "checked, no
            // file". Because it is shared through DataCache across requests, File.Exists runs only
            // for keys not yet present.
            Hashtable DLCSS = (Hashtable)DataCache.GetCache("DLCSS");
            if (DLCSS == null)
            {
                DLCSS = new Hashtable();
            }

            // Without a "CSS" placeholder control no stylesheet links are added at all.
            if ((objCSS != null))
            {
                // load HostPath css
                strCacheKey = Globals.CreateValidID(Globals.HostPath);
                objCSSLink = new HtmlGenericControl("LINK");
                objCSSLink.ID = strCacheKey;
                objCSSLink.Attributes["rel"] = "stylesheet";
                objCSSLink.Attributes["type"] = "text/css";
                objCSSLink.Attributes["href"] = Globals.HostPath + "default.css";
                objCSS.Controls.Add(objCSSLink);

                // Load Skin Package Level CSS
                strCacheKey = Globals.CreateValidID(currentPortalSettings.ActiveTab.SkinPath);
                if (!DLCSS.ContainsKey(strCacheKey))
                {
                    if (System.IO.File.Exists(Server.MapPath(currentPortalSettings.ActiveTab.SkinPath) + "skin.css"))
                    {
                        DLCSS[strCacheKey] = currentPortalSettings.ActiveTab.SkinPath + "skin.css";
                    }
                    else
                    {
                        // Storing "" records the missing file so later requests skip the disk
                        // check.
                        DLCSS[strCacheKey] = "";
                    }

                    // Under the NoCaching setting the table is still used for this request but is
                    // not saved.
                    if (Host.PerformanceSetting != Globals.PerformanceSettings.NoCaching)
                    {
                        DataCache.SetCache("DLCSS", DLCSS);
                    }
                }
                if (DLCSS[strCacheKey].ToString() != "")
                {
                    objCSSLink = new HtmlGenericControl("LINK");
                    objCSSLink.ID = strCacheKey;
                    objCSSLink.Attributes["rel"] = "stylesheet";
                    objCSSLink.Attributes["type"] = "text/css";
                    objCSSLink.Attributes["href"] = DLCSS[strCacheKey].ToString();
                    objCSS.Controls.Add(objCSSLink);
                }

                // Load Skin File Level CSS (.ASCX.CSS)
                strCacheKey = Globals.CreateValidID(currentPortalSettings.ActiveTab.SkinSrc.Replace(".ascx", ".css"));
                if (!DLCSS.ContainsKey(strCacheKey))
                {
                    if (System.IO.File.Exists(Server.MapPath(currentPortalSettings.ActiveTab.SkinSrc.Replace(".ascx", ".css"))))
                    {
                        DLCSS[strCacheKey] = currentPortalSettings.ActiveTab.SkinSrc.Replace(".ascx", ".css");
                    }
                    else
                    {
                        DLCSS[strCacheKey] = "";
                    }

                    if (Host.PerformanceSetting != Globals.PerformanceSettings.NoCaching)
                    {
                        DataCache.SetCache("DLCSS", DLCSS);
                    }
                }
                if (DLCSS[strCacheKey].ToString() != "")
                {
                    objCSSLink = new HtmlGenericControl("LINK");
                    objCSSLink.ID = strCacheKey;
                    objCSSLink.Attributes["rel"] = "stylesheet";
                    objCSSLink.Attributes["type"] = "text/css";
                    objCSSLink.Attributes["href"] = DLCSS[strCacheKey].ToString();
                    objCSS.Controls.Add(objCSSLink);
                }

                // Load Portal Level CSS
                strCacheKey = Globals.CreateValidID(currentPortalSettings.HomeDirectory);
                objCSSLink = new HtmlGenericControl("LINK");
                objCSSLink.ID = strCacheKey;
                objCSSLink.Attributes["rel"] = "stylesheet";
                objCSSLink.Attributes["type"] = "text/css";
                objCSSLink.Attributes["href"] = currentPortalSettings.HomeDirectory + "portal.css";
                objCSS.Controls.Add(objCSSLink);

                // Load Module Level CSS
                strCacheKey = Globals.CreateValidID(ModuleControlSrc.Substring(0, ModuleControlSrc.LastIndexOf("/")));
                if (!DLCSS.ContainsKey(strCacheKey))
                {
                    if (System.IO.File.Exists(Server.MapPath(ModuleControlSrc.Substring(0, ModuleControlSrc.LastIndexOf("/") + 1)) + "module.css"))
                    {
                        DLCSS[strCacheKey] = ModuleControlSrc.Substring(0, ModuleControlSrc.LastIndexOf("/") + 1) + "module.css";
                    }
                    else
                    {
                        DLCSS[strCacheKey] = "";
                    }

                    if (Host.PerformanceSetting != Globals.PerformanceSettings.NoCaching)
                    {
                        DataCache.SetCache("DLCSS", DLCSS);
                    }
                }
                // The module stylesheet is skipped if a control with the same ID is already in the
                // placeholder. It is inserted at index 0 so its link comes before the others.
                if (DLCSS[strCacheKey].ToString() != "" && objCSS != null && objCSS.FindControl(strCacheKey) == null)
                {
                    objCSSLink = new HtmlGenericControl("LINK");
                    objCSSLink.ID = strCacheKey;
                    objCSSLink.Attributes["rel"] = "stylesheet";
                    objCSSLink.Attributes["type"] = "text/css";
                    objCSSLink.Attributes["href"] = DLCSS[strCacheKey].ToString();
                    objCSS.Controls.AddAt(0, objCSSLink);
                }
            }
        }

        # endregion

        /// <summary>
        /// Builds one script block: the uploader's own JavaScript followed by a single call into
        /// the parent window chosen from the event's flags.
        /// </summary>
        protected void FileUploader_FileUploaderExecuted(object sender, EventArgs e)
        {
            FileUploaderExecutedEventArgs fuea = e as FileUploaderExecutedEventArgs;
            string strClientScript = "";
            string strClientScript2 = "";
            
            // Javascript
            strClientScript += "<script language='javascript'>";
            strClientScript += fuea.JavaScript;

            if (fuea != null)
            {
                if (fuea.ShowDocumentProperties)
                {
                    // For example, DocumentId 42 in a moderated folder gives
                    // "window.parent.fileUploaderExecuted(42,'true');".
                    strClientScript2 = "window.parent.fileUploaderExecuted(" + fuea.DocumentId + ",'" + fuea.IsFolderModerated.ToString().ToLower() + "');";
                }
                else
                {
                    if (fuea.DocumentIds != null)
                    {
                        string strDocIds = string.Empty;
                        // For example, IDs 3 and 5 build "3|5|", and TrimEnd turns it into "3|5".
                        foreach (int id in fuea.DocumentIds)
                        {
                            strDocIds += id + "|";
                        }
                        strClientScript2 = @"window.parent.fileUploaderExecutedUnzip('" + strDocIds.TrimEnd('|') + "');";
                    }
                    else
                    {
                        // Outside flat view, the parent's detail panes are refreshed with -1; in
                        // flat view, the parent page reloads itself.
                        if (IsFlatView == false)
                        {
                            // Not Flat View
                            strClientScript2 = "window.parent.displayDetailPanes(-1);";
                        }
                        else
                        {
                            // Flat view
                            strClientScript2 = "window.parent.location.href=window.parent.location.href;";
                        }
                    }
                }
            }

            strClientScript += strClientScript2 + "</script>";            
         
            
            // Register Client Side Script    
            Page.ClientScript.RegisterClientScriptBlock(this.GetType(), "FileUploader2", strClientScript);
        }
    }
}
