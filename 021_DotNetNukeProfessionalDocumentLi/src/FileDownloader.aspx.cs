/*
 * Hosts the download control. On load it links stylesheets, sets the thread culture from cl and
 * fills the localized title, message and close link. ManageStyleSheets adds link elements to the
 * CSS placeholder: host default.css first, then a skin.css from the tab's skin folder, then a .css
 * file named after the skin file, then portal.css, and finally module.css from the module folder.
 * Whether each optional file exists is remembered in a Hashtable cached under DLCSS, which maps
 * the element ID to its href, or to "" when the file is missing.
 */
namespace DotNetNuke.Professional.DocumentLibrary
{
    using System;
    using System.Globalization;
    using System.Threading;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using DotNetNuke.Common;
    using DotNetNuke.Common.Utilities;
    using DotNetNuke.Entities.Host;
    using DotNetNuke.Entities.Portals;
    using DotNetNuke.Services.Exceptions;
    using DotNetNuke.Services.Localization;

    /// <summary>
	/// Page that hosts the document download.
	/// </summary>
	public class FileDownloaderPage : System.Web.UI.Page
    {
		#region Controls

		protected PlaceHolder CSS;
		protected Label lblDownload;
		protected Label lblTitleDownload;
		protected HyperLink lnkClose;

		#endregion

		#region Private members

		private int _iPortalID = -1;
		private int _iTabID = -1;
		private string _sLocalResourceFile = "";
		private string _sLocale = "";
		private string _sModuleControlSrc = "";

        #endregion

        /// <summary>
        /// Gets the tab ID.
        /// </summary>
        /// <value>The tab ID.</value>
		public int TabID
		{
			get
			{
				// Parsed once from tabid; a missing or non-numeric value returns -1 and is read
				// again on the next call.
				if (_iTabID == -1)
				{
					if (Page.Request.QueryString["tabid"] != null)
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
				}

				return _iTabID;
			}
		}

        /// <summary>
        /// Gets the portal ID.
        /// </summary>
        /// <value>The portal ID.</value>
		public int PortalID
		{
			get
			{
				if (_iPortalID == -1)
				{
					if (Page.Request.QueryString["pid"] != null)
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
				}

				return _iPortalID;
			}
		}

        /// <summary>
        /// Gets the module control SRC.
        /// </summary>
        /// <value>The module control SRC.</value>
		public string ModuleControlSrc
		{
			get
			{
				if (_sModuleControlSrc == "")
				{
					if (Page.Request.QueryString["mcs"] != null)
					{
						try
						{
							// mcs is the module control path; the folder part before its last
							// slash locates module.css.
							_sModuleControlSrc = Server.UrlDecode(Page.Request.QueryString["mcs"]);
						}
						catch
						{
							_sModuleControlSrc = "";
						}
					}
				}

				return _sModuleControlSrc;
			}
		}
		
        /// <summary>
        /// Gets the LocalResourceFile.
        /// </summary>
        /// <value>The LocalResourceFile.</value>
        public string LocalResourceFile
		{
			get
			{
				if (_sLocalResourceFile == "")
				{
					if (Page.Request.QueryString["lrf"] != null)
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
				}

				return _sLocalResourceFile;
			}
		}

        /// <summary>
        /// Gets the Locale.
        /// </summary>
        /// <value>The Locale.</value>
		public string Locale
		{
			get
			{
				if (_sLocale == "")
				{
					if (Page.Request.QueryString["cl"] != null)
					{
						try
						{
							_sLocale = Server.UrlDecode(Page.Request.QueryString["cl"]);
						}
						catch
						{
							_sLocale = "";
						}
					}
				}

				return _sLocale;
			}
		}

        /// <summary>
        /// Handles the Load event of the Page control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		protected void Page_Load(object sender, EventArgs e)
		{
			try
			{
				ManageStyleSheets();

				// An empty cl gives the invariant culture. An unknown culture name throws, which
				// skips the label texts below and goes to the module load handler.
				Thread.CurrentThread.CurrentCulture = new CultureInfo(Locale);

                lblDownload.Text = Localization.GetString("lblDownload", LocalResourceFile);
                lnkClose.Text = Localization.GetString("lnkClose", LocalResourceFile);
                // The link closes the window only when it was opened by another window; the
                // javascript:void(0) target keeps the click from navigating.
                lnkClose.Attributes.Add("onclick", "if (window.opener != null){window.close();}");
                lnkClose.NavigateUrl = "javascript:void(0);";
                lblTitleDownload.Text = Localization.GetString("lblDownloadTitle", LocalResourceFile);
			}
			catch (Exception exc)
			{
				// Module failed to load
				Exceptions.ProcessModuleLoadException(this, exc);
			}
		}

        /// <summary>
        /// Manages the style sheets.
        /// </summary>
		private void ManageStyleSheets()
		{
            //Attempt to recycle skin.css as it needs to be included in the page for it to properly function
			var oPortalAliasInfo = new PortalAliasInfo {PortalID = PortalID};
		    // The skin paths and the home directory used below are read from these settings, built
		    // from the tab id and the pid portal.
		    var oPaneNamePortalSettings = new PortalSettings(TabID, oPortalAliasInfo);

		    var oCSS = Page.FindControl("CSS");
		    HtmlGenericControl oCss;
		    string cssName;

			// The table is shared by every request while it is cached; with caching turned off a
			// new table is built on each request.
			var oHash = (System.Collections.Hashtable)DataCache.GetCache("DLCSS");
			if (oHash == null)
			{
				oHash = new System.Collections.Hashtable();
			}

			// Without a CSS placeholder on the page, no stylesheet is added.
			if (oCSS != null)
			{
				//must come first for overrides
				cssName = Globals.CreateValidID(Globals.HostPath);
				oCss = new HtmlGenericControl("LINK") {ID = cssName};
				oCss.Attributes["rel"] = "stylesheet";
				oCss.Attributes["type"] = "text/css";
				oCss.Attributes["href"] = Globals.HostPath + "default.css";
				oCSS.Controls.Add(oCss);

				//must come second for overrides
				cssName = Globals.CreateValidID(oPaneNamePortalSettings.ActiveTab.SkinPath);
				// Each path is probed on disk only once per key. A missing file is stored as "" so
				// that it is skipped later without being checked again.
				if (!oHash.ContainsKey(cssName))
				{
					if (System.IO.File.Exists(Server.MapPath(oPaneNamePortalSettings.ActiveTab.SkinPath) + "skin.css"))
					{
						oHash[cssName] = oPaneNamePortalSettings.ActiveTab.SkinPath + "skin.css";
					}
					else
					{
						oHash[cssName] = "";
					}
					// The table is written back only when host caching is on.
					if (Host.PerformanceSetting != Globals.PerformanceSettings.NoCaching)
					{
					    DataCache.SetCache("DLCSS", oHash);
					}
				}

				if (oHash[cssName].ToString() != "")
				{
					oCss = new HtmlGenericControl("LINK") {ID = cssName};
					oCss.Attributes["rel"] = "stylesheet";
					oCss.Attributes["type"] = "text/css";
					oCss.Attributes["href"] = oHash[cssName].ToString();
					oCSS.Controls.Add(oCss);
				}

				//must come third for overrides
				//recycle gracefully used skin.css and we have a specific skin.css for our skin
				cssName = Globals.CreateValidID(oPaneNamePortalSettings.ActiveTab.SkinSrc.Replace(".ascx", ".css"));
				if (!oHash.ContainsKey(cssName))
				{
					// The skin file path with .ascx replaced by .css is checked; for example
					// a/b/Home.ascx becomes a/b/Home.css.
					if (System.IO.File.Exists(Server.MapPath(oPaneNamePortalSettings.ActiveTab.SkinSrc.Replace(".ascx", ".css"))))
					{
						oHash[cssName] = oPaneNamePortalSettings.ActiveTab.SkinSrc.Replace(".ascx", ".css");
					}
					else
					{
						oHash[cssName] = "";
					}
					if (Host.PerformanceSetting != Globals.PerformanceSettings.NoCaching)
					{
					    DataCache.SetCache("DLCSS", oHash);
					}
				}

				if (oHash[cssName].ToString() != "")
				{
					oCss = new HtmlGenericControl("LINK") {ID = cssName};
					oCss.Attributes["rel"] = "stylesheet";
					oCss.Attributes["type"] = "text/css";
					oCss.Attributes["href"] = oHash[cssName].ToString();
					oCSS.Controls.Add(oCss);
				}

				//must come four for overrides
				cssName = Globals.CreateValidID(oPaneNamePortalSettings.HomeDirectory);
				// portal.css is linked without checking that the file exists.
				oCss = new HtmlGenericControl("LINK") {ID = cssName};
				oCss.Attributes["rel"] = "stylesheet";
				oCss.Attributes["type"] = "text/css";
				oCss.Attributes["href"] = oPaneNamePortalSettings.HomeDirectory + "portal.css";
				oCSS.Controls.Add(oCss);

				//must come last for overrides
				if (!string.IsNullOrEmpty(ModuleControlSrc))
				{
					// Example: mcs a/b/View.ascx gives the folder a/b/ and the file
					// a/b/module.css. With an empty mcs, cssName keeps the home-directory ID set
					// above.
					cssName = Globals.CreateValidID(ModuleControlSrc.Substring(0, ModuleControlSrc.LastIndexOf("/")));
				}

				if (!oHash.ContainsKey(cssName))
				{
					if (System.IO.File.Exists(Server.MapPath(ModuleControlSrc.Substring(0, ModuleControlSrc.LastIndexOf("/") + 1)) + "module.css"))
					{
						oHash[cssName] = ModuleControlSrc.Substring(0, ModuleControlSrc.LastIndexOf("/") + 1) + "module.css";
					}
					else
					{
						oHash[cssName] = "";
					}
					if (Host.PerformanceSetting != Globals.PerformanceSettings.NoCaching)
					{
					    DataCache.SetCache("DLCSS", oHash);
					}
				}

				// This link is inserted at index 0 of the placeholder and is skipped when a
				// control with the same ID has already been added.
				if (oHash[cssName].ToString() != "" && oCSS.FindControl(cssName) == null)
				{
					oCss = new HtmlGenericControl("LINK") {ID = cssName};
					oCss.Attributes["rel"] = "stylesheet";
					oCss.Attributes["type"] = "text/css";
					oCss.Attributes["href"] = oHash[cssName].ToString();
					oCSS.Controls.AddAt(0, oCss);
				}
			}
		}
	}
}
