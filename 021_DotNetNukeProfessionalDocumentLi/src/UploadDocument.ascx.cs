/*
 * A DotNetNuke user control that shows a file-upload pane inside an iframe for a document library.
 * On every request Page_Load registers the control with Manager and hides the pane; full page
 * loads also build a small startup script that Page_PreRender emits. Client script later calls
 * BindData through a callback. BindData reads the folder's moderation flag, shows the pane with
 * its titles, and points the iframe at the uploader page with a query string. Settings such as
 * PortalId, IsFlatView and BigUploads live in view state, so they must be set before BindData for
 * the URL to carry them.
 */
using System;
using System.Data;
using System.Linq;
using System.Text;
using System.Threading;

using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Web.Caching;

using DotNetNuke;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Framework.JavaScriptLibraries;
using DotNetNuke.Security;

using DotNetNuke.Professional.Brettle.Web.NeatUpload;
using DotNetNuke.Professional.Anthem;
using DotNetNuke.Professional.DocumentLibrary;

namespace DotNetNuke.Professional.DocumentLibrary
{
    public partial class UploadDocument : DotNetNuke.Entities.Modules.PortalModuleBase
    {
        #region private members

        /// <summary>
        /// Defaults to true until a callback has run SetupIsCallback.
        /// </summary>
        protected bool IsFirstCallback
        {
            get
            {
                if (ViewState["IsFC"] == null)
                    return true;
                else
                    return (bool)ViewState["IsFC"];
            }
            set
            {
                ViewState["IsFC"] = value;
            }
        }

        /// <summary>
        /// Takes the resource file of the grandparent control, so this control must sit two levels
        /// below a PortalModuleBase or the cast throws.
        /// </summary>
        private string LocalResourceFile
        {
            get
            {
                return ((DotNetNuke.Entities.Modules.PortalModuleBase)Parent.Parent).LocalResourceFile;
            }
        }

        #endregion

        #region properties

        public string StatusID
        {
            get
            {
                if (ViewState["statusID"] != null)
                    return (string)ViewState["statusID"];
                else
                    return null;

            }
            set
            {
                ViewState["statusID"] = value; 
            }

        }

        protected StringBuilder JavaScript { get; set; }

        protected int DocumentID
        {
            get
            {
                if (ViewState["DId"] != null)
                    return (int)ViewState["DId"];
                else
                    return -1;
            }
            set
            {
                ViewState["DId"] = value;
            }
        }

        /// <summary>
        /// Stored in view state, defaulting to 0 when unset; BindData passes it to the moderation
        /// lookup.
        /// </summary>
        public int PortalId
        {
            get
            {
                if (ViewState["PId"] != null)
                    return (int)ViewState["PId"];
                else
                    return 0;
            }
            set
            {
                ViewState["PId"] = value;
            }
        }

        public bool IsFlatView
        {
            get
            {
                if (ViewState["IFV"] != null)
                    return (bool)ViewState["IFV"];
                else
                    return false;
            }
            set
            {
                ViewState["IFV"] = value;
            }
        }

        public bool IsFolderModerated
        {
            get
            {
                if (ViewState["IFM"] != null)
                    return (bool)ViewState["IFM"];
                else
                    return false;
            }
            set
            {
                ViewState["IFM"] = value;
            }
        }

        public bool BigUploads
        {
            get
            {
                if (ViewState["BU"] != null)
                    return (bool)ViewState["BU"];
                else
                    return false;
            }
            set
            {
                ViewState["BU"] = value;
            }
        }
        #endregion

        #region Event Handlers

        /// <summary>
        /// Emits the script only on full page requests, and only after SetupUIJavascript has filled
        /// JavaScript.
        /// </summary>
        protected void Page_PreRender(object sender, EventArgs e)
        {
            if (!Manager.IsCallBack && JavaScript != null)
            {
                Page.ClientScript.RegisterStartupScript(this.GetType(), "UploadDocument", JavaScript.ToString());
            }
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                // Registers with Manager before reading Manager.IsCallBack in the steps below.
                Manager.Register(this);
                // Hides the pane and turns off its view state and callback updates on each load,
                // so it stays hidden until BindData shows it.
                SetupUIFirstLoad(false);
                if (!Manager.IsCallBack)
                    SetupUIJavascript();

            }
            catch (Exception ex)
            {
                Exceptions.ProcessModuleLoadException(this, ex);
            }
        }

        /// <summary>
        /// Order matters: the pane is made visible and callback-updated first, so the placeholder
        /// and title changes below reach the client.
        /// </summary>
        private void SetupIsCallback()
        {
            SetupUIFirstLoad(true);
            SetupUICallbacks();
            SetupUI();
            if (IsFirstCallback == true)
                IsFirstCallback = false;
        }

        private void SetupUIFirstLoad(bool bStatus)
        {
            pnlDL.Visible = bStatus;
            pnlDL.EnableViewState = bStatus;
            pnlDL.UpdateAfterCallBack = bStatus;
        }

        private void SetupUIJavascript()
        {
            StringBuilder jsScript = new StringBuilder();
            jsScript.Append("<script language=\"javascript\">");
            // Publishes this control's client id and registers the upload div as detail pane 4 in
            // the page's pane array.
            jsScript.Append("var g_sUploadDocumentClientId = '" + ClientID + "';");
            jsScript.Append("g_oDetailPanes[4]='" + divUploadDocument.ClientID + "';");
            jsScript.Append("</script>");
            JavaScript = jsScript;
        }

        private void SetupUICallbacks()
        {
            // Lets the iframe placeholder be re-rendered after each callback, so the new src
            // attribute reaches the browser.
            plhIFrame.AutoUpdateAfterCallBack = true;
        }

        private void SetupUI()
        {
            lblTitleFileUpload.Text = Localization.GetString("lblTitleFileUpload", this.LocalResourceFile);
            lblTitleModerate.Visible = false;
            // The moderation title is shown only for moderated folders, and it is hidden again on
            // each call.
            if (IsFolderModerated == true)
            {
                lblTitleModerate.Visible = true;
                lblTitleModerate.Text = Localization.GetString("lblTitleModerate", this.LocalResourceFile);
            }
        }

        #endregion
        
        /// <summary>
        /// Callable from client script; BindData runs during a callback, not a full page load.
        /// </summary>
        [Anthem.Method]
		public void BindData(int iDocumentId, int iFolderId)
        {
            DocumentLibraryController objController = new DocumentLibraryController();
            // Must be set before SetupIsCallback, because SetupUI reads it to choose whether to
            // show the moderation title.
            IsFolderModerated = objController.SelectFolderModerate(iFolderId, PortalId);
            SetupIsCallback();

            if (DocumentID != iDocumentId)
            {
                DocumentID = iDocumentId;
            }            

            string sCulture = Thread.CurrentThread.CurrentCulture.ToString();
            // Each value takes the default string form of its type: bools appear as "True" or
            // "False", and the culture appears as a name such as "en-US". Only mid, mcs and ufn
            // are URL-encoded. hfp holds the portal root folder as Base64 of its UTF-8 bytes.
            ifFileUpload.Attributes.Add("src", ResolveUrl("Components\\FileUploader\\FileUploaderPage.aspx?tabid=") +
                ((DotNetNuke.Entities.Modules.PortalModuleBase)Parent.Parent).TabId +
                "&tid=" + ((DotNetNuke.Entities.Modules.PortalModuleBase)Parent.Parent).TabId +
                "&mid=" + Server.UrlEncode(((DotNetNuke.Entities.Modules.PortalModuleBase)Parent.Parent).ModuleId.ToString()) +
                "&mcs=" + Server.UrlEncode(((DotNetNuke.Entities.Modules.PortalModuleBase)Parent.Parent).ControlPath) +
                "&pid=" + ((DotNetNuke.Entities.Modules.PortalModuleBase)Parent.Parent).PortalId +
                "&ifv=" + IsFlatView +
                "&did=" + iDocumentId +
                "&fid=" + iFolderId +
                "&cl=" + sCulture +
                "&sbid=" + StatusID +
                "&hfp=" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Security.PortalRootFolder)) +
                "&add=" + Security.SecureFiles +
                "&uid=" + Security.UserId +
                "&un=" + Security.UserName +
                "&ufn=" + Server.UrlEncode(Security.UserFullName) +
                "&bu=" + BigUploads);

            // After the callback, tells client script which iframe to use and which element to
            // take its width from.
            Manager.AddScriptForClientSideEval("g_sIFrameId='" + ifFileUpload.ClientID + "';g_sWidthElementId='tbFileUplaod';");
        }

        private void HideDetailPane()
        {
            // Passing -1 to the client function asks it to hide the detail panes.
            Manager.AddScriptForClientSideEval("displayDetailPanes(-1);");
        }

    }
}
