/*
 * Shows the version history of one document in a paged, sortable grid and lets the user restore an
 * older version over the active file or destroy a version, working through Anthem callbacks
 * instead of full postbacks. All state (document, folder, paging, sort, portal and user context)
 * lives in ViewState-backed properties so it survives between callbacks. Page_Load registers the
 * control with Anthem, binds on the first plain request when DocumentId is set, and builds a
 * startup script that Page_PreRender emits. BindData(int) is the entry point client script can
 * invoke; it resolves the folder and calls BindData(), which makes the panel refreshable, counts
 * versions, clamps the page index, fetches one page and redraws the pager and statistics. Paging,
 * sorting and row commands each change grid state and rebind, while Cancel hides the pane and asks
 * the document grid to rebind its folder.
 */
namespace DotNetNuke.Professional.DocumentLibrary
{
    #region
    using System;
    using System.Collections;
    using System.IO;
    using System.Text;
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using DotNetNuke.Entities.Users;
    using DotNetNuke.Professional.Anthem;
    using DotNetNuke.Services.Exceptions;
    using DotNetNuke.Services.Localization;
    using DataGrid = DotNetNuke.Professional.Anthem.DataGrid;
    using DropDownList = DotNetNuke.Professional.Anthem.DropDownList;
    using Image = DotNetNuke.Professional.Anthem.Image;
    using ImageButton = DotNetNuke.Professional.Anthem.ImageButton;
    using Label = DotNetNuke.Professional.Anthem.Label;
    using LinkButton = DotNetNuke.Professional.Anthem.LinkButton;
    using Panel = DotNetNuke.Professional.Anthem.Panel;
    #endregion

    /// <summary>
    /// Summary description for EditDocumentVersion UserControl.
    /// </summary>
    public class EditDocumentVersion : UserControl
      {
      #region >> Controls <<
      protected DropDownList cboJumpToPage;
      protected DropDownList cboJumpToPageTop;
      protected DropDownList cboPageSize;
      protected LinkButton cmdCancel;
      protected System.Web.UI.WebControls.ImageButton cmdEdit;
      protected DataGrid dgDocument;
      protected System.Web.UI.HtmlControls.HtmlGenericControl divEditDocumentVersion;
      protected ImageButton imgFirst;
      protected ImageButton imgFirstTop;
      protected ImageButton imgLast;
      protected ImageButton imgLastTop;
      protected ImageButton imgNext;
      protected ImageButton imgNextTop;
      protected ImageButton imgPrevious;
      protected ImageButton imgPreviousTop;
      protected System.Web.UI.WebControls.Label lblDocumentGrid;
      protected System.Web.UI.WebControls.Label lblPageCount;
      protected System.Web.UI.WebControls.Label lblPageSize;
      protected System.Web.UI.WebControls.Label lblRecordCount;
      protected System.Web.UI.WebControls.Label lblTotalRecords;
      protected HyperLink lnkDownload;
      protected Panel pnlDL;
      protected System.Web.UI.HtmlControls.HtmlTable tbNav1;
      protected System.Web.UI.HtmlControls.HtmlTable tbNav2;
      #endregion

      #region >> Properties <<
      /// <summary>
      /// Defaults to true when unset, so the first SetupUI call localizes the grid headers; SetupUI
      /// then clears it, and BindData(int) sets it back when the "." footer marker on column 0 is
      /// missing.
      /// </summary>
      protected bool LocalizeDataGrid
        {
        get
          {
          if ((ViewState["LDG"] == null))
            {
            return true;
            }
          else
            {
            return ((bool) (ViewState["LDG"]));
            }
          }
        set
          {
          ViewState["LDG"] = value;
          }
        }
      /// <summary>
      /// Kept in ViewState so callbacks still know which resource file to pass to every
      /// Localization.GetString call; null when never set.
      /// </summary>
      public string LocalResourceFile
        {
        get
          {
          if ((ViewState["LRF"] != null))
            {
            return (string) ViewState["LRF"];
            }
          else
            {
            return null;
            }
          }
        set
          {
          ViewState["LRF"] = value;
          }
        }

      /// <summary>
      /// Filled by SetupUIJavascript on requests that are not callbacks and written out in
      /// Page_PreRender; stays null otherwise.
      /// </summary>
      protected StringBuilder JavaScript { get; set; }

      /// <summary>
      /// -1 means no document is loaded; SetupUIFirstLoad does not bind when it is -1.
      /// </summary>
      public int DocumentId
        {
        get
          {
          if ((ViewState["DId"] != null))
            {
            return ((int) (ViewState["DId"]));
            }
          else
            {
            return -1;
            }
          }
        set
          {
          ViewState["DId"] = value;
          }
        }
      /// <summary>
      /// Set by BindData(int) from the document's FolderId and sent back by HideDetailPane unless
      /// the flat-view root applies.
      /// </summary>
      protected int FolderID
        {
        //this is the actual folder, different than FolderIDRelativeRoot
        get
          {
          if ((ViewState["FId"] != null))
            {
            return ((int) (ViewState["FId"]));
            }
          else
            {
            return -1;
            }
          }
        set
          {
          ViewState["FId"] = value;
          }
        }
      /// <summary>
      /// Together with FolderIDRelativeRoot decides which folder id HideDetailPane hands to the
      /// document grid.
      /// </summary>
      public bool IsFlatView
        {
        get
          {
          if ((ViewState["IsFV"] == null))
            {
            return false;
            }
          else
            {
            return ((bool) (ViewState["IsFV"]));
            }
          }
        set
          {
          ViewState["IsFV"] = value;
          }
        }
      public int FolderIDRelativeRoot
        {
        get
          {
          if ((ViewState["FIdRR"] != null))
            {
            return ((int) (ViewState["FIdRR"]));
            }
          else
            {
            return -1;
            }
          }
        set
          {
          ViewState["FIdRR"] = value;
          }
        }
      /// <summary>
      /// Null until the first sort; BindData then passes a null sort expression, otherwise it sends
      /// this name followed by the direction, e.g. "DocumentName DESC".
      /// </summary>
      private string SortFieldName
        {
        get
          {
          if ((ViewState["SFN"] != null))
            {
            return ViewState["SFN"].ToString();
            }
          else
            {
            return null;
            }
          }
        set
          {
          ViewState["SFN"] = value;
          }
        }
      /// <summary>
      /// Holds "ASC" or "DESC", defaulting to "ASC"; dgDocument_SortCommand toggles it and
      /// SetupDatagridSort picks the arrow image from it.
      /// </summary>
      private string SortFieldDirection
        {
        get
          {
          if ((ViewState["SFD"] != null))
            {
            return ViewState["SFD"].ToString();
            }
          else
            {
            return "ASC";
            }
          }
        set
          {
          ViewState["SFD"] = value;
          }
        }
      /// <summary>
      /// Set from the grid's page index before a restore or destroy command runs.
      /// </summary>
      protected int CurrentPageIndex
        {
        get
          {
          if ((ViewState["CPI"] != null))
            {
            return (int) ViewState["CPI"];
            }
          else
            {
            return 0;
            }
          }
        set
          {
          ViewState["CPI"] = value;
          }
        }

      /// <summary>
      /// Defaults to 0 when unset; sent as the pid parameter of each download link.
      /// </summary>
      public int PortalId
        {
        get
          {
          if ((ViewState["PId"] != null))
            {
            return (int) (ViewState["PId"]);
            }
          else
            {
            return 0;
            }
          }
        set
          {
          ViewState["PId"] = value;
          }
        }
      /// <summary>
      /// Defaults to int.MinValue when unset; sent as the tmid parameter of each download link.
      /// </summary>
      public int TabModuleId
        {
        get
          {
          if ((ViewState["TMId"] != null))
            {
            return ((int) (ViewState["TMId"]));
            }
          else
            {
            return int.MinValue;
            }
          }
        set
          {
          ViewState["TMId"] = value;
          }
        }
      public int ModuleId
        {
        get
          {
          if ((ViewState["MId"] != null))
            {
            return ((int) (ViewState["MId"]));
            }
          else
            {
            return -1;
            }
          }
        set
          {
          ViewState["MId"] = value;
          }
        }
      /// <summary>
      /// Passed to SelectDocument and SelectFolder; int.MinValue when unset.
      /// </summary>
      public int UserId
        {
        get
          {
          if ((ViewState["UId"] != null))
            {
            return ((int) (ViewState["UId"]));
            }
          else
            {
            return int.MinValue;
            }
          }
        set
          {
          ViewState["UId"] = value;
          }
        }
      public string UserFullName
        {
        get
          {
          if ((ViewState["UFN"] != null))
            {
            return ViewState["UFN"].ToString();
            }
          else
            {
            return "";
            }
          }
        set
          {
          ViewState["UFN"] = value;
          }
        }
      public string UserRoles
        {
        get
          {
          if ((ViewState["UR"] != null))
            {
            return ViewState["UR"].ToString();
            }
          else
            {
            return "";
            }
          }
        set
          {
          ViewState["UR"] = value;
          }
        }
      /// <summary>
      /// Sent unchanged as the uarn parameter of each download link.
      /// </summary>
      public string UserAdministratorRoleName
        {
        get
          {
          if ((ViewState["UARN"] != null))
            {
            return ViewState["UARN"].ToString();
            }
          else
            {
            return "";
            }
          }
        set
          {
          ViewState["UARN"] = value;
          }
        }
      #endregion

      /// <summary>
      /// The startup script is registered only on full requests; during an Anthem callback, or when
      /// SetupUIJavascript did not run, nothing is emitted.
      /// </summary>
      protected void Page_PreRender(object sender, EventArgs e)
      {
        if (!Manager.IsCallBack && JavaScript != null)
        {
          Page.ClientScript.RegisterStartupScript(GetType(), "EditDocumentVersion", JavaScript.ToString());
        }
      }

      #region >> Utility Methods <<
      /// <summary>
      /// Registration comes first so Anthem can route callbacks to this control;
      /// SetupUIFirstLoad(false) then either binds the grid or hides the panel.
      /// </summary>
      protected void Page_Load(object sender, System.EventArgs e)
        {
        /* REGISTER ANTHEM */
        try
          {
          Anthem.Manager.Register(this);

          SetupUIFirstLoad(false);
          if (!Manager.IsCallBack)
            {
            SetupUIJavascript();
            }
          }
        catch (Exception exc)
          {
          Exceptions.ProcessModuleLoadException(this, exc);
          }
        }
      /// <summary>
      /// Shows the panel and marks it for refresh, stops the grid and Cancel button from refreshing
      /// on their own, then localizes labels and resets the pager images; BindData and
      /// cmdCancel_Click both start here.
      /// </summary>
      private void SetupIsCallback()
        {
        /* UI */
        SetupUIFirstLoad(true);
        SetupUICallbacks();
        SetupUI();
        }
      /// <summary>
      /// With bStatus false on a first, non-postback request and a known document it binds and
      /// shows the detail div; in every other case the panel's visibility, ViewState and callback
      /// refresh all follow bStatus. BindData reaches here with bStatus true, which keeps it out of
      /// the binding branch and so avoids calling BindData again.
      /// </summary>
      private void SetupUIFirstLoad(bool bStatus)
        {
        if (Page.IsPostBack == false && bStatus == false && DocumentId != -1)
          {
          BindData(DocumentId);
          divEditDocumentVersion.Style.Add("display", "block");
          }
        else
          {
          pnlDL.Visible = bStatus;
          pnlDL.EnableViewState = bStatus;
          pnlDL.UpdateAfterCallBack = bStatus;
          }
        }
      /// <summary>
      /// Publishes this control's client id in a global and stores the detail div's client id in
      /// slot 6 of g_oDetailPanes, which the page's client script must already have declared as an
      /// array.
      /// </summary>
      private void SetupUIJavascript()
        {
        StringBuilder oSB = new StringBuilder();

        /* DORVATOR JAVA SCRIPT FUNCTION THAT MUST BE CALL FROM ALL MODULES */
        oSB.Append("<script language=\"javascript\">");
        oSB.Append("var g_sEditDocumentVersionClientId = '" + ClientID + "';");
        oSB.Append("g_oDetailPanes[6]='" + divEditDocumentVersion.ClientID + "';");
        oSB.Append("</script>");


        JavaScript = oSB;
        }
      /// <summary>
      /// Only the flags of the grid and the Cancel button are set here; the panel's own refresh
      /// flag is set in SetupUIFirstLoad.
      /// </summary>
      private void SetupUICallbacks()
        {
        dgDocument.UpdateAfterCallBack = false;
        cmdCancel.UpdateAfterCallBack = false;
        }
      /// <summary>
      /// Runs on every bind: sets the no-items text, localizes the grid headers once, and puts
      /// every pager button back to its "Off" image, which SetupNavigationPager later switches on
      /// where moving is possible.
      /// </summary>
      private void SetupUI()
        {
        lblDocumentGrid.Visible = false;
        lblDocumentGrid.Text = Localization.GetString("lblDocumentGrid.Text", LocalResourceFile);

        if ((LocalizeDataGrid == true))
          {
          // The "." footer text on column 0 marks the grid as already localized; BindData(int)
          // checks for it to decide whether to localize again.
          dgDocument.Columns[0].FooterText = ".";
          // A ref argument must be a variable of the parameter's exact type, so the Anthem grid is
          // first assigned to a local typed as the standard DataGrid.
          System.Web.UI.WebControls.DataGrid oDG = dgDocument;
          Localization.LocalizeDataGrid(ref oDG, LocalResourceFile);
          LocalizeDataGrid = false;
          }
        lblPageSize.Text = Localization.GetString("lblPageSize.Text", LocalResourceFile);
        lblTotalRecords.Text = Localization.GetString("lblTotalRecords.Text", LocalResourceFile);

        string sImgURL;
        string sImgToolTip;
        //******************* FirstPage ******************
        sImgURL = Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
        sImgToolTip = Localization.GetString("imgFirst.Text", LocalResourceFile);

        imgFirst.ImageUrl = sImgURL;
        imgFirst.ToolTip = sImgToolTip;
        // Only the two First buttons get this onclick; SetupNavigationPager later replaces or
        // removes it because it runs after this method within BindData.
        imgFirst.Attributes.Add("onclick", "processRequest('');");
        // Disabling the buttons while a callback is in flight keeps a second paging request from
        // starting before the first finishes.
        imgFirst.EnabledDuringCallBack = false;

        imgFirstTop.ImageUrl = sImgURL;
        imgFirstTop.ToolTip = sImgToolTip;
        imgFirstTop.Attributes.Add("onclick", "processRequest('');");
        imgFirstTop.EnabledDuringCallBack = false;

        //******************* LastPage ******************
        sImgURL = Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
        sImgToolTip = Localization.GetString("imgLast.Text", LocalResourceFile);

        imgLast.ImageUrl = sImgURL;
        imgLast.ToolTip = sImgToolTip;
        imgLast.EnabledDuringCallBack = false;

        imgLastTop.ImageUrl = sImgURL;
        imgLastTop.ToolTip = sImgToolTip;
        imgLastTop.EnabledDuringCallBack = false;

        //******************* Next ******************
        sImgURL = Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
        sImgToolTip = Localization.GetString("imgNext.Text", LocalResourceFile);

        imgNext.ImageUrl = sImgURL;
        imgNext.ToolTip = sImgToolTip;
        imgNext.EnabledDuringCallBack = false;

        imgNextTop.ImageUrl = sImgURL;
        imgNextTop.ToolTip = sImgToolTip;
        imgNextTop.EnabledDuringCallBack = false;

        //******************* Previous ******************
        sImgURL = Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
        sImgToolTip = Localization.GetString("imgPrevious.Text", LocalResourceFile);

        imgPrevious.ImageUrl = sImgURL;
        imgPrevious.ToolTip = sImgToolTip;
        imgPrevious.EnabledDuringCallBack = false;

        imgPreviousTop.ImageUrl = sImgURL;
        imgPreviousTop.ToolTip = sImgToolTip;
        imgPreviousTop.EnabledDuringCallBack = false;
        }
      #endregion
      #region >> Event Handlers <<
      /// <summary>
      /// Queues the client script that closes the pane and refreshes the document list, then makes
      /// this panel refreshable through SetupIsCallback.
      /// </summary>
      protected void cmdCancel_Click(object sender, EventArgs e)
        {
        HideDetailPane();
        SetupIsCallback();
        }
      /// <summary>
      /// Picks the folder to refresh: in flat view with a known root the root is sent, otherwise
      /// the document's own folder. Example: IsFlatView true, FolderIDRelativeRoot 12, FolderID 40
      /// sends 12; if the root is -1 it sends 40.
      /// </summary>
      private void HideDetailPane()
        {
        int folderIdToSend = int.MinValue;
        if (IsFlatView == true && FolderIDRelativeRoot != -1)
          {
          folderIdToSend = FolderIDRelativeRoot;
          }
        else
          {
          folderIdToSend = FolderID;
          }
        // The script switches to detail pane 0 and calls BindDataAfterEdit on the control whose
        // client id is in g_sGridDocumentClientId, passing the folder id and true, with
        // processCallback handling the reply.
        Manager.AddScriptForClientSideEval("displayDetailPanes(0);"
            + "Anthem_InvokeControlMethod(g_sGridDocumentClientId, 'BindDataAfterEdit',["
            + folderIdToSend + ",true], processCallback);");
        }
      /// <summary>
      /// Header rows get the sort arrow; data rows get confirm prompts on the restore and destroy
      /// buttons and a download link. The FindControl null checks let a column template leave any
      /// of these controls out.
      /// </summary>
      protected void dgDocument_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
        if (e.Item.ItemType == ListItemType.Header)
          {
          SetupDatagridSort(e);
          }
        if ((e.Item.ItemType == ListItemType.Item || e.Item.ItemType == ListItemType.AlternatingItem || e.Item.ItemType == ListItemType.SelectedItem))
          {
          if (e.Item.FindControl("cmdRestore") != null)
            {
            System.Web.UI.WebControls.ImageButton cmdRestore = ((System.Web.UI.WebControls.ImageButton) (e.Item.FindControl("cmdRestore")));
            cmdRestore.ImageUrl = Localization.GetString("cmdRestore.ImageUrl", LocalResourceFile);
            cmdRestore.ToolTip = Localization.GetString("cmdRestore.AlternateText", LocalResourceFile);
            string confirmMsg = Localization.GetString("cmdRestore.Text", LocalResourceFile);
            // Returning false from the onclick cancels the button's postback when the user
            // declines the confirm dialog.
            cmdRestore.Attributes.Add("onclick", "if (!confirm('" + confirmMsg + "'))return false;");
            }

          if (e.Item.FindControl("cmdDestroy") != null)
            {
            System.Web.UI.WebControls.ImageButton cmdDestroy = ((System.Web.UI.WebControls.ImageButton) (e.Item.FindControl("cmdDestroy")));
            cmdDestroy.ImageUrl = Localization.GetString("cmdDestroy.ImageUrl", LocalResourceFile);
            cmdDestroy.ToolTip = Localization.GetString("cmdDestroy.AlternateText", LocalResourceFile);
            string confirmMsg = Localization.GetString("cmdDestroy.Text", LocalResourceFile);
            cmdDestroy.Attributes.Add("onclick", "if (!confirm('" + confirmMsg + "'))return false;");
            }
          if (e.Item.FindControl("lnkDownload") != null)
            {
            HyperLink lnkDownload = ((HyperLink) (e.Item.FindControl("lnkDownload")));
            lnkDownload.ImageUrl = Localization.GetString("imgDownloadDocument.ImageUrl", LocalResourceFile);
            lnkDownload.ToolTip = Localization.GetString("imgDownloadDocument.Text", LocalResourceFile);
            // The current thread culture name, for example "en-US", is sent as the cl parameter.
            string sCultureKey = System.Threading.Thread.CurrentThread.CurrentCulture.ToString();

            // The link is absolute, built by GetFullUrl; did is this row's DataKey, the
            // DocumentVersionID set in BindData, and hfp is the portal root folder path as Base64
            // of its UTF-8 bytes. The casts require this control's grandparent to be a
            // PortalModuleBase, otherwise they throw InvalidCastException.
            string sHrefLink = GetFullUrl(this.ResolveUrl("/DesktopModules/DrameTra/DocumentLibrary/Components/FileDownloader/FileDownloaderPage.aspx?tabid="))
                                + ((DotNetNuke.Entities.Modules.PortalModuleBase) (Parent.Parent)).TabId
                                + "&did=" + this.dgDocument.DataKeys[e.Item.ItemIndex]
                                + "&pid=" + PortalId
                                + "&lrf=" + LocalResourceFile
                                + "&cl=" + sCultureKey
                                + "&mcs=" + Server.UrlEncode(((DotNetNuke.Entities.Modules.PortalModuleBase) (Parent.Parent)).ControlPath)
                                + "&uarn=" + UserAdministratorRoleName
                                + "&cd=" + Security.ConfirmDownload
                                + "&tmid=" + TabModuleId
                                + "&hfp=" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Security.PortalRootFolder))
                                + "&iv=1";

            // Set through Attributes so the computed href is written directly into the anchor's
            // markup.
            lnkDownload.Attributes.Add("href", sHrefLink);
            }
          }
        }

      public string GetFullUrl(string sRelativeUrl)
        {
        HttpRequest req = HttpContext.Current.Request;
        Uri url = req.Url;

        string port = url.IsDefaultPort ? string.Empty : $":{req.Url.Port}";

        string sResult = string.Format("{0}://{1}{2}{3}" + sRelativeUrl, url.Scheme, url.Host, port, req.ApplicationPath);
        return sResult;
        }

      /// <summary>
      /// Handles the Restore and Destroy row commands; each one reads the version id from the row's
      /// DataKey, shows a localized error and returns without rebinding on any failure, and rebinds
      /// after success.
      /// </summary>
      protected void dgDocument_ItemCommand(object source, DataGridCommandEventArgs e)
        {
        if (e.CommandName == "Restore")
          {
          // Remembers the page the user was on before the data changes.
          CurrentPageIndex = dgDocument.CurrentPageIndex;
          DocumentLibraryController oCont = new DocumentLibraryController();

          // int.Parse of the DataKey throws if the key is not numeric; a null result means the
          // version record no longer exists.
          DocumentLibraryInfoDocument oInfo = oCont.SelectDocumentVersion(int.Parse(dgDocument.DataKeys[e.Item.ItemIndex].ToString()));
          if ((oInfo != null))
            {
            // The active document is fetched by the version's DocumentId so its stored file and
            // folder become the copy target.
            DocumentLibraryInfoDocument oInfoActiveDoc = oCont.SelectDocument(oInfo.DocumentId, UserId);
            if ((oInfoActiveDoc != null))
              {
              string sVersioningFolderPath = Security.VersioningFolderPath;
              // Version files sit flat in the versioning folder under their internal name, joined
              // with a backslash.
              string sRestoreSource = sVersioningFolderPath + "\\" + oInfo.DocumentNameInternal;

              DocumentLibraryInfoFolder oInfoFolder = oCont.SelectFolder(oInfoActiveDoc.FolderId, UserId);
              string sFolderPath = oInfoFolder.FolderPath;
              string sRestoreDestination = sFolderPath + "\\" + oInfoActiveDoc.DocumentNameInternal;

              try
                {
                // Overwrites the active file with the version's file; the database is touched only
                // after this copy succeeds, so a failed copy leaves the records unchanged.
                File.Copy(sRestoreSource, sRestoreDestination, true);
                }
              catch (Exception exc)
                {
                Manager.AddScriptForClientSideEval("showErrorStatus('" + Security.GetHtmlSafeText((string) Localization.GetString("errorRestoreFailure", LocalResourceFile)) + " " + exc.Message + "');");
                return;
                }

              // Runs only once the restored file is in place, with the folder, document name and
              // destination path of the active document.
              Security.SaveVersion(oInfoActiveDoc.FolderId, oInfoActiveDoc.DocumentName, sRestoreDestination, ModuleId);

              /* UPDATE THE ACTIVE DOC WITH VALUES FROM THE RESTORE */
              oCont.UpdateDocumentFromVersion(
                  oInfo.DocumentId, oInfo.DocumentName,
                  oInfo.DocumentDescription, oInfo.DocumentSize, 
                  oInfo.DocumentDate_Uploaded, oInfo.DORVATORUserId_Uploaded, oInfo.DORVATORUserName_Uploaded, oInfo.DORVATORUserFullName_Uploaded, 
                  oInfo.DocumentDate_Modified, oInfo.DORVATORUserId_Modified, oInfo.DORVATORUserName_Modified, oInfo.DORVATORUserFullName_Modified, 
                  oInfo.DocumentDate_Expiration);

              }
            else
              {
              Manager.AddScriptForClientSideEval("showErrorStatus('" + Security.GetHtmlSafeText((string) Localization.GetString("errorRestoreNoActiveDoc", LocalResourceFile)) + "');");
              return;
              }
            }
          else
            {
            Manager.AddScriptForClientSideEval("showErrorStatus('" + Security.GetHtmlSafeText((string) Localization.GetString("errorRestoreNoVersionDoc", LocalResourceFile)) + "');");
            return;
            }
          // The success alert is queued before rebinding so it shows when the callback returns.
          Manager.AddScriptForClientSideEval("alert('" + Security.GetHtmlSafeText((string) Localization.GetString("alertRestoreSuccess", LocalResourceFile)) + "');");
          BindData();
          }
        else
          {
          if (e.CommandName == "Destroy")
            {
            CurrentPageIndex = dgDocument.CurrentPageIndex;

            DocumentLibraryController oCont = new DocumentLibraryController();

            // Same lookup as Restore: the row's DataKey is the version id.
            DocumentLibraryInfoDocument oInfo = oCont.SelectDocumentVersion(int.Parse(dgDocument.DataKeys[e.Item.ItemIndex].ToString()));
            if ((oInfo != null))
              {
              try
                {
                // The database row goes first; if this throws, the outer catch reports it and the
                // file stays on disk.
                oCont.DeleteDocumentVersion(oInfo.DocumentVersionId);

                string sVersioningFolderPath = Security.VersioningFolderPath;
                string sDestroySource = sVersioningFolderPath + "\\" + oInfo.DocumentNameInternal;

                try
                  {
                  File.Delete(sDestroySource);
                  }
                catch (Exception exc)
                  {
                  // If the file cannot be deleted, the version row is inserted again with its
                  // stored values so the list still matches what is on disk.
                  oCont.InsertDocumentVersion(
                      oInfo.DocumentId, oInfo.DocumentName,
                      oInfo.DocumentNameInternal, oInfo.DocumentDescription, oInfo.DocumentSize,
                      oInfo.DocumentDate_Uploaded, oInfo.DORVATORUserId_Uploaded, oInfo.DORVATORUserName_Uploaded, oInfo.DORVATORUserFullName_Uploaded,
                      oInfo.DocumentDate_Modified, oInfo.DORVATORUserId_Modified, oInfo.DORVATORUserName_Modified, oInfo.DORVATORUserFullName_Modified,
                      oInfo.DocumentDate_Expiration);
                  Manager.AddScriptForClientSideEval("showErrorStatus('" + Security.GetHtmlSafeText((string) Localization.GetString("errorDestroyFailure", LocalResourceFile)) + " " + exc.Message + "');");
                  return;
                  }
                }
              catch (Exception exc)
                {
                Manager.AddScriptForClientSideEval("showErrorStatus('" + Security.GetHtmlSafeText((string) Localization.GetString("errorDestroyFailure", LocalResourceFile)) + " " + exc.Message + "');");
                return;
                }
              }
            else
              {
              Manager.AddScriptForClientSideEval("showErrorStatus('" + Security.GetHtmlSafeText((string) Localization.GetString("errorDestroyNoVersionDoc", LocalResourceFile)) + "');");
              return;
              }
            BindData();
            }
          }
        }
      /// <summary>
      /// Ceiling division of the total item count by page size. Example: 23 items at 10 per page
      /// gives 2 remainder 3, so 3 pages; 0 items gives 0.
      /// </summary>
      private int TotalPages(DataGrid dg)
        {
        if ((dg.VirtualItemCount % dg.PageSize == 0))
          {
          return dg.VirtualItemCount / dg.PageSize;
          }
        else
          {
          return dg.VirtualItemCount / dg.PageSize + 1;
          }
        }
      /// <summary>
      /// Zero-based index of the last page. Example: 20 items at 10 per page gives 1, 23 items
      /// gives 2, and 0 items gives -1.
      /// </summary>
      private int LastPage(DataGrid dg)
        {
        if ((dg.VirtualItemCount % dg.PageSize == 0))
          {
          return dg.VirtualItemCount / dg.PageSize - 1;
          }
        else
          {
          return dg.VirtualItemCount / dg.PageSize;
          }
        }
      /// <summary>
      /// lblRecordCount keeps the total that cboPageSize_SelectedIndexChanged parses later. The
      /// page label fills {0} with the one-based current page, or "0" when there are no pages, and
      /// {1} with the page count.
      /// </summary>
      private void SetupNavigationStatistics()
        {
        lblRecordCount.Text = dgDocument.VirtualItemCount.ToString();
        lblPageCount.Text = Localization.GetString("lblPageCount.Text", LocalResourceFile).Replace("{0}", (TotalPages(dgDocument) == 0 ? "0" : (dgDocument.CurrentPageIndex + 1).ToString())).Replace("{1}", TotalPages(dgDocument).ToString());

        cboPageSize.Items.Clear();
        cboPageSize.Items.Add(new ListItem("10", "10"));
        cboPageSize.Items.Add(new ListItem("25", "25"));
        cboPageSize.Items.Add(new ListItem("50", "50"));
        cboPageSize.Items.Add(new ListItem("100", "100"));
        // If the grid's page size is not one of the four listed values, setting SelectedValue
        // throws; the error is logged and the list keeps its default selection.
        try
        {
          cboPageSize.SelectedValue = dgDocument.PageSize.ToString();
        }
        catch (Exception exc)
        {
          DotNetNuke.Instrumentation.DorvatorLog.Error(exc);
        }

        cboJumpToPageTop.Items.Clear();
        cboJumpToPage.Items.Clear();

        for (int iCounter = 0;
            iCounter < TotalPages(dgDocument);
            iCounter++)
          {
          // Entries show one-based page numbers but carry zero-based indexes as values, which
          // cboJumpToPage_SelectedIndexChanged assigns directly.
          cboJumpToPageTop.Items.Add(new ListItem(Convert.ToString(iCounter + 1), Convert.ToString(iCounter)));
          cboJumpToPage.Items.Add(new ListItem(Convert.ToString(iCounter + 1), Convert.ToString(iCounter)));
          }

        // Valid because both lists hold one entry per page and BindData has already clamped the
        // page index into range.
        cboJumpToPageTop.SelectedIndex = dgDocument.CurrentPageIndex;
        cboJumpToPage.SelectedIndex = dgDocument.CurrentPageIndex;
        }
      /// <summary>
      /// Each button is active only when there is more than one page and moving that way is
      /// possible; disabled buttons get the "Off" image and an onclick of "return false;" so
      /// clicking them does nothing. Example: 23 items, 10 per page, index 2 (the last) leaves
      /// First and Previous active and Next and Last off.
      /// </summary>
      private void SetupNavigationPager()
        {
        string imageURL = "";

        /* SHOW/HIDE THE FIRST NAVIGATION IMAGE */
        if ((dgDocument.VirtualItemCount > dgDocument.PageSize) && dgDocument.CurrentPageIndex > 0)
          {
          imageURL = Localization.GetString("imgFirst.ImageUrl", LocalResourceFile);
          imgFirst.Attributes.Remove("onclick");
          imgFirstTop.Attributes.Remove("onclick");
          }
        else
          {
          imageURL = Localization.GetString("imgFirst.ImageUrlOff", LocalResourceFile);
          imgFirst.Attributes.Add("onclick", "return false;");
          imgFirstTop.Attributes.Add("onclick", "return false;");
          }
        imgFirst.ImageUrl = imageURL;
        imgFirstTop.ImageUrl = imageURL;
        /* SHOW/HIDE THE LAST NAVIGATION IMAGE */
        if ((dgDocument.VirtualItemCount > dgDocument.PageSize)
            && dgDocument.CurrentPageIndex < LastPage(dgDocument))
          {
          imageURL = Localization.GetString("imgLast.ImageUrl", LocalResourceFile);
          imgLast.Attributes.Remove("onclick");
          imgLastTop.Attributes.Remove("onclick");
          }
        else
          {
          imageURL = Localization.GetString("imgLast.ImageUrlOff", LocalResourceFile);
          imgLast.Attributes.Add("onclick", "return false;");
          imgLastTop.Attributes.Add("onclick", "return false;");
          }
        imgLast.ImageUrl = imageURL;
        imgLastTop.ImageUrl = imageURL;
        /* SHOW/HIDE THE NEXT NAVIGATION IMAGE */
        if ((dgDocument.VirtualItemCount > dgDocument.PageSize)
            && (dgDocument.CurrentPageIndex < LastPage(dgDocument)))
          {
          imageURL = Localization.GetString("imgNext.ImageUrl", LocalResourceFile);
          imgNext.Attributes.Remove("onclick");
          imgNextTop.Attributes.Remove("onclick");
          }
        else
          {
          imageURL = Localization.GetString("imgNext.ImageUrlOff", LocalResourceFile);
          imgNext.Attributes.Add("onclick", "return false;");
          imgNextTop.Attributes.Add("onclick", "return false;");
          }
        imgNext.ImageUrl = imageURL;
        imgNextTop.ImageUrl = imageURL;
        /* SHOW/HIDE THE PREV. NAVIGATION IMAGE */
        if ((dgDocument.VirtualItemCount > dgDocument.PageSize)
            && (dgDocument.CurrentPageIndex >= 1))
          {
          imageURL = Localization.GetString("imgPrevious.ImageUrl", LocalResourceFile);
          imgPrevious.Attributes.Remove("onclick");
          imgPreviousTop.Attributes.Remove("onclick");
          }
        else
          {
          imageURL = Localization.GetString("imgPrevious.ImageUrlOff", LocalResourceFile);
          imgPrevious.Attributes.Add("onclick", "return false;");
          imgPreviousTop.Attributes.Add("onclick", "return false;");
          }
        imgPrevious.ImageUrl = imageURL;
        imgPreviousTop.ImageUrl = imageURL;
        }
      /// <summary>
      /// Command arguments F, P, N and L move to the first, previous, next or last page; any other
      /// argument just rebinds. Bounds rely on SetupNavigationPager disabling impossible moves, and
      /// BindData only pulls back an index above the last page.
      /// </summary>
      protected void imgNavigation_Command(object sender, CommandEventArgs e)
        {
        switch (e.CommandArgument.ToString())
          {
          case "F":
            dgDocument.CurrentPageIndex = 0;
            break;

          case "P":
            dgDocument.CurrentPageIndex -= 1;
            break;

          case "N":
            dgDocument.CurrentPageIndex += 1;
            break;

          case "L":
            dgDocument.CurrentPageIndex = LastPage(dgDocument);
            break;
          }
        BindData();
        }
      /// <summary>
      /// Shared by the top and bottom lists; the selected value is already a zero-based page index.
      /// </summary>
      protected void cboJumpToPage_SelectedIndexChanged(object sender, System.EventArgs e)
        {
        dgDocument.CurrentPageIndex = int.Parse(((DropDownList) sender).SelectedItem.Value);
        BindData();
        }
      /// <summary>
      /// Recomputes the page count for the new size from the total shown in lblRecordCount and
      /// moves to the last page if the current one would no longer exist. Example: 23 records on
      /// index 4 at 5 per page, changed to 10, gives 3 pages, so the index becomes 2; with 0
      /// records the guard leaves the index alone.
      /// </summary>
      protected void cboPageSize_SelectedIndexChanged(object sender, System.EventArgs e)
        {
        int iRecordCount = int.Parse(lblRecordCount.Text);
        dgDocument.PageSize = int.Parse(((DropDownList) sender).SelectedItem.Value);

        int iRemainder = iRecordCount % dgDocument.PageSize;
        int iTotalPages = iRecordCount / dgDocument.PageSize;

        if (iRemainder > 0) iTotalPages++;

        if (dgDocument.CurrentPageIndex >= iTotalPages && iTotalPages - 1 >= 0)
          {
          dgDocument.CurrentPageIndex = iTotalPages - 1;
          }

        BindData();
        }
      /// <summary>
      /// Appends an up arrow for ascending or a down arrow for descending after the header of the
      /// first column whose SortExpression matches the current sort field.
      /// </summary>
      private void SetupDatagridSort(DataGridItemEventArgs e)
        {
        int iColumnCount = dgDocument.Columns.Count;
        int iCounter = 0;
        string sebum = "";

        if ((SortFieldName != string.Empty))
          {
          /* SET THE SORT IMAGE */
          if (SortFieldDirection == "ASC")
            {
            sebum = this.ResolveUrl("images/dgArrowU.png");
            }
          else
            {
            sebum = this.ResolveUrl("images/dgArrowD.png");
            }
          /* ADD THE IMAGE TO THE PROPER COLUMN */
          for (iCounter = 0; iCounter <= iColumnCount - 1; iCounter++)
            {
            if (dgDocument.Columns[iCounter].SortExpression == SortFieldName)
              {
              e.Item.Cells[iCounter].Controls.Add(new LiteralControl("&nbsp;<img src='" + sebum + "'>"));
              break;
              }
            }
          }
        }
      /// <summary>
      /// Clicking the sorted column again flips the direction, a different column starts ascending,
      /// and a first sort (name still null) also starts ascending; the grid returns to the first
      /// page because the old index belongs to the old order.
      /// </summary>
      protected void dgDocument_SortCommand(object source, DataGridSortCommandEventArgs e)
        {
        if (SortFieldName != string.Empty)
          {
          if (SortFieldName == e.SortExpression)
            {
            if (SortFieldDirection == "ASC")
              {
              SortFieldDirection = "DESC";
              }
            else
              {
              SortFieldDirection = "ASC";
              }
            }
          else
            {
            SortFieldDirection = "ASC";
            }
          }
        SortFieldName = e.SortExpression;
        dgDocument.CurrentPageIndex = 0;
        BindData();
        }

      /// <summary>
      /// The Anthem method attribute exposes this method to client-side calls, so the page can load
      /// a document's versions into the pane without a postback.
      /// </summary>
      [MethodAttribute()]
      public void BindData(int iDocumentId)
        {
        // A missing "." marker means the headers are not localized yet, so SetupUI is told to
        // localize them again.
        if ((dgDocument.Columns[0].FooterText != "."))
          {
          LocalizeDataGrid = true;
          }

        // Switching to another document starts at the first page; rebinding the same document
        // keeps the current page.
        if ((DocumentId != iDocumentId))
          {
          dgDocument.CurrentPageIndex = 0;
          DocumentId = iDocumentId;
          }

        if ((DocumentId != -1))
          {
          DocumentLibraryController oCont = new DocumentLibraryController();
          DocumentLibraryInfoDocument oInfoDocument = oCont.SelectDocument(DocumentId, UserId);
          // The folder is stored so HideDetailPane can later refresh the right folder in the
          // document grid.
          FolderID = oInfoDocument.FolderId;
          }

        BindData();
        }
      /// <summary>
      /// SetupIsCallback runs first so the panel is visible and refreshed with this callback's
      /// response, then the grid and both pager tables are shown before the data decides whether
      /// they stay.
      /// </summary>
      protected void BindData()
        {
        SetupIsCallback();

        lblDocumentGrid.Visible = false;
        dgDocument.Visible = true;
        tbNav1.Visible = true;
        tbNav2.Visible = true;

        DocumentLibraryController oCont = new DocumentLibraryController();
        // VirtualItemCount holds the total number of versions, not just this page's rows, so the
        // pager math covers every page.
        dgDocument.VirtualItemCount = oCont.SelectDocumentVersionCount(DocumentId);

        if ((dgDocument.VirtualItemCount > 0))
          {
          if ((dgDocument.CurrentPageIndex > 0))
            {
            // Clamps an index beyond the last page, for example after deletes. Example: 23 items
            // at 10 per page gives ceil(2.3) - 1 = 2, so an index of 5 becomes 2.
            double iTotalPagesCalculated = dgDocument.VirtualItemCount / (double) dgDocument.PageSize;
            iTotalPagesCalculated = Math.Ceiling(iTotalPagesCalculated) - 1;

            if ((dgDocument.CurrentPageIndex > iTotalPagesCalculated))
              {
              dgDocument.CurrentPageIndex = (int) iTotalPagesCalculated;
              }
            }

          // The paging query takes a one-based page number, hence the + 1, plus the sort clause or
          // null.
          ArrayList arrResult = oCont.SelectDocumentVersionPaging(
              DocumentId,
              ((SortFieldName != null) ? SortFieldName + " " + SortFieldDirection : null),
              dgDocument.CurrentPageIndex + 1,
              dgDocument.PageSize
              );

          if ((arrResult.Count > 0))
            {
            dgDocument.DataSource = arrResult;
            // Makes DataKeys hold version ids, which dgDocument_ItemCommand and the download links
            // read by row index.
            dgDocument.DataKeyField = "DocumentVersionID";
            dgDocument.DataBind();
            // Both pager helpers read the freshly bound page index and item count, so they must
            // run after DataBind.
            SetupNavigationPager();
            SetupNavigationStatistics();
            }
          else
            {
            DisplayNoItems();
            }
          }
        else
          {
          DisplayNoItems();
          }
        }
      /// <summary>
      /// Replaces the grid and both pager tables with the localized no-items label whose text
      /// SetupUI sets.
      /// </summary>
      private void DisplayNoItems()
        {
        dgDocument.Visible = false;
        tbNav1.Visible = false;
        tbNav2.Visible = false;
        lblDocumentGrid.Visible = true;
        }
      #endregion
      }
}
