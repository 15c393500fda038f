/*
 * Builds and saves the crawler's settings page. On the first request it reads the scheduled crawl
 * task's settings into the controls, and on postbacks its handlers edit them. Directory,
 * excluded-extension and general settings stay in the controls' view state until the main update
 * handler writes each one back to the schedule item through AddScheduleItemSettings. Crawl URLs
 * are written through SearchSpiderSettingsController on each save or delete. Duplicate patterns
 * are read from and written to an XML file next to the control. Two view-state properties carry
 * the URL and portal being edited from the postback that opens the edit panel to the one that
 * saves it.
 */
using System.Xml;
using System;
using System.Linq;
using System.Data;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Framework;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Cache;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Services.Scheduling;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Common.Lists;
using Telerik.Web.UI;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    public partial class SearchSpiderSettings : PortalModuleBase
    {
        #region Constants

        /// <summary>
        /// These extensions are matched when IndexMSExtensions is read back into the checkbox list.
        /// Saving writes both these and the newer forms, such as .doc and .docx.
        /// </summary>
        const String _sMSWord = ".doc";
        const String _sMSExcel = ".xls";
        const String _sMSPowerpoint = ".ppt";
        const String _sPdf = ".pdf";
        /// <summary>
        /// This friendly name is looked up on load to decide whether the document library fieldset
        /// is shown, and on update to decide whether IndexEnableDL is written.
        /// </summary>
        const String SDocumentLibraryFriendlyName = "Document Library";
        /// <summary>
        /// Used with Regex.IsMatch and no anchors, so it accepts any text holding a dot followed by
        /// at least one letter or digit: ".pdf" and "a.b" pass, "pdf" fails.
        /// </summary>
        const String _sExcludedDocumentsFormat = "\\.[a-zA-Z0-9]+";

        #endregion

        #region Private Properties
        /// <summary>
        /// Created on first use by SettingsController and then reused for the rest of the request.
        /// </summary>
        private SearchSpiderSettingsController _settingsController;

        #endregion

        #region Public Properties
        /// <summary>
        /// Portal of the URL being edited, kept in view state across postbacks, where int.MinValue
        /// means unset. BindUrlEdit sets it, saving reads it to resolve roles, and cancel or a
        /// completed save resets it.
        /// </summary>
        private int PortalIdCustom
        {
            get
            {
                if (ViewState["PIdC"] == null)
                    return int.MinValue;

                return Int32.Parse(ViewState["PIdC"].ToString());
            }
            set { ViewState.Add("PIdC", value); }
        }

        /// <summary>
        /// Key of the URL being edited. int.MinValue means the panel is adding a new URL, and that
        /// decides between an add followed by an update and a plain update on save.
        /// </summary>
        private int UrlIdCustom
        {
            get
            {
                if (ViewState["UIdC"] == null)
                    return int.MinValue;

                return Int32.Parse(ViewState["UIdC"].ToString());
            }
            set { ViewState.Add("UIdC", value); }
        }
        #endregion

        #region Custom Properties
        private SearchSpiderSettingsController SettingsController
        {
            get
            {
                return _settingsController ?? (_settingsController = new SearchSpiderSettingsController());
            }
        }
        #endregion

        #region Overrides
        /// <summary>
        /// Handlers are wired on every request, before postback events are raised, because event
        /// subscriptions are not kept between requests.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            this.cmdExcludedDocumentsAdd.Click += OnAddExcludedDocClick;
            this.cmdExcludedDocumentsDelete.Click += OnExcludedDocumentsDeleteClick;
            this.cmdDirectoryAdd.Click += OnAddDirectoryClick;
            this.dgUrls.NeedDataSource += OnUrlGridNeedDataSource;
            this.dgUrls.ItemDataBound += OnUrlGridItemDataBound;
            this.dgUrls.ItemCommand += OnUrlGridItemCommand;
            this.dgDuplicates.ItemDataBound += OnDuplicatesGridItemDataBound;
            this.dgDuplicates.ItemCommand += OnDuplicatesGridItemCommand;
            this.cmdUrlAdd.Click += OnAddUrlClick;
            this.cmdCancelUrlConfig.Click += OnCancelUrlEditClick;
            this.cmdUpdateUrlConfig.Click += OnUpdateUrlConfigClick;
            this.cmdDupAdd.Click += OnAddPatternClick;
            this.cmdCancelDupConfig.Click += OnCancelEditDuplicateClick;
            this.cmdSaveDupConfig.Click += OnDuplicateSaveClick;
            this.cmdUpdateDupConfig.Click += OnUpdateDuplicateClick;
            this.cmdDirectoryDelete.Click += OnDirectoryDeleteClick;
            this.cmdUpdate.Click += OnMainUpdateClick;
        }

        #endregion

        #region Page
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                // Called on every request, postbacks included. Everything after it runs only on
                // the first request, and later requests rely on view state to keep the controls
                // filled.
                jQuery.RequestDorvatorPluginsRegistration();
                if (!Page.IsPostBack)
                {
                    // Must run before the IndexMSExtensions loop below, which selects checkbox
                    // items by index 0, 1 and 2 in the order bound here.
                    BindMsDocuments();

                    var scheduleItem = GetScheduleItem();

                    // Without the schedule item there is nowhere to read settings from. Loading
                    // stops here and the catch passes the exception to the module's load error
                    // display.
                    if (scheduleItem == null)
                        throw new Exception("SearchCrawler - No Scheduled Item Settings found.  If you enabled \"Run on Servers\" scheduler attribute, make sure that the server name is the same as the one reported in the \"Host Name\" of the Host Settings section");

                    phPathContent.Visible = true;
                    divEditPathContent.Visible = false;

                    // Create directory dropdown inc subfolders
                    SetupDirectoryDropDown();

                    // Stored as one escaped string. EscapedString.Seperate splits it back into the
                    // paths that OnMainUpdateClick joined with EscapedString.Combine.
                    var indexDirectories = scheduleItem.GetSetting("IndexBaseDirectories");
                    if (!string.IsNullOrEmpty(indexDirectories))
                        foreach (var directoryPath in EscapedString.Seperate(indexDirectories))
                            lstDirectory.Items.Add(directoryPath);

                    // Adds the alias choices and selects the stored root URL, if it is still among
                    // them.
                    SetupDirectoryRootUrlDropDown();

                    var moduleInfo = DesktopModuleController.GetDesktopModuleByFriendlyName(SDocumentLibraryFriendlyName);
                    if (moduleInfo != null)
                    {
                        // Only the first part of the version is compared: "3.1.0" gives 3, which
                        // is above 2, so the fieldset is shown, while "2.9.0" leaves it hidden.
                        var versionArray = moduleInfo.Version.Split('.');
                        if (int.Parse(versionArray[0]) > 2)
                        {
                            fsDocumentLibrary.Visible = true;
                            // An empty setting leaves the box unchecked. Otherwise the stored text
                            // is parsed as a boolean, the form that ToString writes on update.
                            chkEnableDL.Checked =  !string.IsNullOrEmpty(scheduleItem.GetSetting("IndexEnableDL")) && bool.Parse(scheduleItem.GetSetting("IndexEnableDL"));
                        }
                    }

                    // Windows Authentication javascript, using this so that it doesn't need to be postback
                    chxWindowsAuthentication.Attributes.Add("onclick", "document.getElementById('" + txtWindowsDomain.ClientID + "').disabled=!checked;document.getElementById('" + txtWindowsUser.ClientID + "').disabled=!checked;document.getElementById('" + txtWindowsPassword.ClientID + "').disabled=!checked;");

                    // Only the exact value "Y" checks the box; any other non-null value unchecks
                    // it.
                    if (scheduleItem.GetSetting("IndexWindowsAuthentication") != null)
                        chxWindowsAuthentication.Checked = (scheduleItem.GetSetting("IndexWindowsAuthentication") == "Y");

                    #region Office Document Index Extensions
                    var indexMSExtensions = scheduleItem.GetSetting("IndexMSExtensions");
                    // Saved values look like ".doc,.docx,.xls,.xlsx,". Splitting yields the newer
                    // extensions and a trailing empty entry, which fall through the switch, so
                    // only .doc, .xls and .ppt select items.
                    foreach (string sExtension in indexMSExtensions.Split(','))
                    {
                        switch (sExtension)
                        {
                            case _sMSWord:
                                chkList.Items[0].Selected = true;
                                break;
                            case _sMSExcel:
                                chkList.Items[1].Selected = true;
                                break;
                            case _sMSPowerpoint:
                                chkList.Items[2].Selected = true;
                                break;
                        }
                    }
                    #endregion

                    //check for PDF indexing
                    if (!File.Exists(Path.Combine(Server.MapPath(Globals.ApplicationPath), "bin\\PDFBox-0.7.3.dll")))
                    {
                        // When the PDF library assembly is missing from the application's bin
                        // folder, PDF indexing cannot be chosen and divPdfMsg stays visible.
                        this.chxPdf.Checked = false;
                        this.chxPdf.Enabled = false;
                    }
                    else
                    {
                        // Any stored value other than an empty string checks the box. Save writes
                        // either ".pdf" or an empty string.
                        this.chxPdf.Checked = (scheduleItem.GetSetting("IndexPdfExtension") != "");
                        this.divPdfMsg.Visible = false;
                    }

                    #region Excluded Document Extensions
                    string[] arrExcludedIndexExtensions;
                    var indexExcludedExtensions = scheduleItem.GetSetting("IndexExcludedExtensions");
                    if (!string.IsNullOrEmpty(indexExcludedExtensions))
                    {
                        // Split on commas to match the comma-joined form written by
                        // OnMainUpdateClick.
                        arrExcludedIndexExtensions = indexExcludedExtensions.Split(',');
                        foreach (string sExtension in arrExcludedIndexExtensions)
                            lstExcludedDocumentsList.Items.Add(sExtension);
                    }
                    #endregion

                    this.txtSearchSpiderIndexPath.Text = scheduleItem.GetSetting("IndexPath");
                    this.txtSearchSpiderThreads.Text = scheduleItem.GetSetting("IndexThreads");

                    #region Encoding Mode
                    var indexEncodingMode = scheduleItem.GetSetting("IndexEncodingMode");
                    // Items are added on the first request only and then kept in view state, so
                    // postbacks do not add them again.
                    var liEncQ = new ListItem(Localization.GetString("ddlEncodingMode.Quick.Text", LocalResourceFile), "Q");
                    this.ddlEncodingMode.Items.Add(liEncQ);
                    var liEncD = new ListItem(Localization.GetString("ddlEncodingMode.Deep.Text", LocalResourceFile), "D");
                    this.ddlEncodingMode.Items.Add(liEncD);

                    // The stored value is selected only when it is Q or D; otherwise the first
                    // item, Quick, stays selected.
                    if (!string.IsNullOrEmpty(indexEncodingMode) && ddlEncodingMode.Items.FindByValue(indexEncodingMode) != null)
                        try
                        {
                            ddlEncodingMode.SelectedValue = indexEncodingMode;
                        }
                        catch
                        {
                        }
                    #endregion

                    // auto alias, empty for current settings -> default value = true
                    // auto alias, not empty, so (string).ToBool can be called
                    this.chkAutoAddAlias.Checked = string.IsNullOrEmpty(scheduleItem.GetSetting("AutoAddAlias")) || bool.Parse(scheduleItem.GetSetting("AutoAddAlias"));

                    // Starts in list mode: the add and action areas are shown, and the pattern
                    // edit fieldset stays hidden until add or edit is clicked.
                    this.fsDupeAdd.Visible = true;
                    this.ulActions.Visible = true;

                    BindDuplicateGrid();
                    this.fsDupeConfig.Visible = false;
                }
            }
            catch (Exception exc)
            {
                // Load errors, including a missing schedule item, go through the platform's module
                // load exception handling instead of failing the page.
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }
        #endregion

        #region Event Handlers

        #region Url Handlers
        /// <summary>
        /// Raised by the grid whenever it needs rows, including after Rebind. Each time, it reloads
        /// all URLs from a new controller.
        /// </summary>
        protected void OnUrlGridNeedDataSource(object sender, GridNeedDataSourceEventArgs e)
        {
            dgUrls.DataSource = GetUrls();
        }

        protected void OnUrlGridItemDataBound(object source, GridItemEventArgs e)
        {
            // Header, footer and other non-data rows have no key or edit buttons to set up.
            if (!(e.Item is GridDataItem))
            {
                return;
            }
            //
            // Get primary key value using DataKeyValue.
            //
            var iUrlID = (int)e.Item.OwnerTableView.DataKeyValues[e.Item.ItemIndex]["UrlId"];
            // The UrlId key is copied into the CommandArgument of the edit and delete buttons.
            // OnUrlGridItemCommand reads the key from DataKeyValues instead.
            var item = (GridDataItem)e.Item;
            var oEdit = (ImageButton)((GridEditableItem)item)["imgEdit"].Controls[0];
            oEdit.AlternateText = Localization.GetString("cmdUrlEdit.Text", LocalResourceFile);
            oEdit.ToolTip = Localization.GetString("cmdUrlEdit.Text", LocalResourceFile);
            oEdit.CommandArgument = iUrlID.ToString();

            var oDel = (ImageButton)((GridEditableItem)item)["imgDelete"].Controls[0];
            oDel.AlternateText = Localization.GetString("cmdUrlDelete.Text", LocalResourceFile);
            oDel.ToolTip = Localization.GetString("cmdUrlDelete.Text", LocalResourceFile);
            oDel.CommandArgument = iUrlID.ToString();

            // DataItem is only set while binding from the data source. When it is not a
            // SearchSpiderSettingsInfoUrl, the checkbox is left unchanged.
            var getDataItem = e.Item.DataItem as SearchSpiderSettingsInfoUrl;
            if (getDataItem == null)
                return;

            var chkDORVATORImp = (CheckBox)((GridEditableItem)item)["DORVATORImp"].Controls[0];
            // The box is checked whenever a role name is stored for the URL and is cleared only
            // for an empty string.
            chkDORVATORImp.Checked = getDataItem.UrlDORVATORRole != "";
        }

        protected void OnUrlGridItemCommand(object source, GridCommandEventArgs e)
        {

            // The single bar evaluates both tests. Only plain and alternating data rows carry a
            // UrlId key to act on.
            if (!(e.Item.ItemType == GridItemType.AlternatingItem | e.Item.ItemType == GridItemType.Item))
            {
                return;
            }

            //
            // Get primary key value using DataKeyValue.
            //
            var iUrlID = (int)e.Item.OwnerTableView.DataKeyValues[e.Item.ItemIndex]["UrlId"];
            // EditItem opens the edit panel filled for this URL. DeleteItem removes the URL at
            // once, and Rebind raises NeedDataSource to reload the list.
            switch (e.CommandName)
            {
                case "EditItem":
                    BindUrlEdit(iUrlID);
                    break;
                case "DeleteItem":
                    SettingsController.DeleteUrl(iUrlID);
                    dgUrls.Rebind();
                    break;
            }
        }

        #endregion

        #region Duplicate Pattern Handlers
        /// <summary>
        /// Sets localized button text only. OnDuplicatesGridItemCommand finds the row by its Descr
        /// key, so no CommandArgument is set here.
        /// </summary>
        protected void OnDuplicatesGridItemDataBound(object source, GridItemEventArgs e)
        {
            if (!(e.Item is GridDataItem))
            {
                return;
            }

            var item = (GridDataItem)e.Item;

            var oEdit = (ImageButton)((GridEditableItem)item)["imgEdit"].Controls[0];
            oEdit.AlternateText = Localization.GetString("cmdUrlEdit.Text", LocalResourceFile);
            oEdit.ToolTip = Localization.GetString("cmdUrlEdit.Text", LocalResourceFile);

            var oDel = (ImageButton)((GridEditableItem)item)["imgDelete"].Controls[0];
            oDel.AlternateText = Localization.GetString("cmdUrlDelete.Text", LocalResourceFile);
            oDel.ToolTip = Localization.GetString("cmdUrlDelete.Text", LocalResourceFile);
        }

        protected void OnDuplicatesGridItemCommand(object source, GridCommandEventArgs e)
        {
            if (!(e.Item.ItemType == GridItemType.AlternatingItem | e.Item.ItemType == GridItemType.Item))
            {
                return;
            }

            //
            // Get primary key value using DataKeyValue.
            //
            var sDup = e.Item.OwnerTableView.DataKeyValues[e.Item.ItemIndex]["Descr"];

            // The pattern's description is its only key, taken from the grid's DataKeyValues.
            switch (e.CommandName)
            {
                case "EditItem":
                    liSaveDupe.Visible = false;
                    liUpdateDupe.Visible = true;
                    fsDupeAdd.Visible = false;
                    ulActions.Visible = false;
                    fsDupeConfig.Visible = true;
                    // Reading the file into a DataSet turns each duplicatePattern element into a
                    // row with a Descr column and a DuplicatePattern_Text column holding its inner
                    // text.
                    var dsDup = new DataSet();
                    dsDup.ReadXml(Server.MapPath(ResolveUrl("SearchSpiderDuplicatePatterns.xml")));
                    // Single quotes are doubled for the DataTable filter syntax, so a description
                    // it's is matched as 'it''s'.
                    var rows = dsDup.Tables[0].Select("Descr='" + Convert.ToString(sDup).Replace("'", "''") + "'");
                    if (rows.Length <= 0)
                        break;
                        
                    // The original description goes into the hidden field, so
                    // OnUpdateDuplicateClick can still find the node after the description box is
                    // changed.
                    hidDupDescr.Value = rows[0]["Descr"].ToString();
                    txtDupDescr.Text = rows[0]["Descr"].ToString();
                    txtDupRegex.Text = rows[0]["DuplicatePattern_Text"].ToString();
                    break;
                case "DeleteItem":
                    var dupName = Server.MapPath(ResolveUrl("SearchSpiderDuplicatePatterns.xml"));
                    // With XmlResolver set to null, loading does not fetch external resources
                    // named in the file.
                    var dupXmlDoc = new System.Xml.XmlDocument { XmlResolver = null };
                    dupXmlDoc.Load(dupName);

                    // Delete node from XML
                    XmlNode dupNode = dupXmlDoc.SelectSingleNode("duplicatePatterns/duplicatePattern[@descr = " + XPathLiteral(Convert.ToString(sDup)) + "]");
                    // When no node matches, the file is left untouched; the grid is rebound either
                    // way.
                    if (dupNode != null)
                    {
                        if (dupXmlDoc.DocumentElement != null)
                            dupXmlDoc.DocumentElement.RemoveChild(dupNode);

                        dupXmlDoc.Save(Server.MapPath(ResolveUrl("SearchSpiderDuplicatePatterns.xml")));
                    }

                    BindDuplicateGrid();
                    break;
            }
        }
        #endregion

        #region Url Buttons
        protected void OnAddUrlClick(object sender, EventArgs e)
        {
            // Passing -1 takes the new-URL branch of BindUrlEdit, which only fills the role list
            // for the current portal. UrlIdCustom keeps its unset value.
            BindUrlEdit(-1);
        }

        protected void OnCancelUrlEditClick(object sender, EventArgs e)
        {
            // Returns to the list view and clears the edit state, so the next save is not applied
            // to the URL that was being edited.
            phPathContent.Visible = true;
            divEditPathContent.Visible = false;
            ulActions.Visible = true;
            txtUrl.Text = string.Empty;
            dgUrls.Rebind();
            UrlIdCustom = int.MinValue;
            PortalIdCustom = int.MinValue;
        }

        protected void OnUpdateUrlConfigClick(object sender, EventArgs e)
        {
            try
            {
                // Validate URL
                string url = txtUrl.Text.Trim();
                // The URL must be valid and must not belong to another entry. Passing UrlIdCustom
                // lets the duplicate check ignore the entry being edited.
                var validationStatus = IndexUrlHelper.ValidateUrl(url);
                if (validationStatus != IndexUrlHelper.IndexUrlValidationStatus.Valid)
                {
                    valUrl.IsValid = false;
                    valUrl.ErrorMessage = Localization.GetString("valUrl.ErrorMessage", LocalResourceFile);
                    return;
                }

                if (IndexUrlHelper.ExistsOtherIndexWithSameUrl(url, UrlIdCustom))
                {
                    valUrl.IsValid = false;
                    valUrl.ErrorMessage = Localization.GetString("UrlAlreadyExists.ErrorMessage", LocalResourceFile);
                    return;
                }

                // Validate Sitemap URL
                string sitemapUrl = txtSitemapUrl.Text.Trim();
                validationStatus = IndexUrlHelper.ValidateUrl(sitemapUrl);

                // A Valid sitemap URL must also point to a file that parses as a sitemap. Invalid
                // stops the save, and any other status falls through with no sitemap error.
                switch (validationStatus)
                {
                    case IndexUrlHelper.IndexUrlValidationStatus.Valid:
                        SitemapHelper sitemap = new SitemapHelper(sitemapUrl);
                        if (!sitemap.IsValid)
                        {
                            valSitemapUrl.IsValid = false;
                            // Get resource string: Sitemap Url is valid URL, but the file is not a valid sitemap
                            valSitemapUrl.ErrorMessage = Localization.GetString("SitemapFileInvalid", LocalResourceFile);
                            return;
                        }
                        break;
                    case IndexUrlHelper.IndexUrlValidationStatus.Invalid:
                        valSitemapUrl.IsValid = false;
                        // Get resource string: Sitemap Url is invalid. Please enter valid Sitemap Url or leave this field empty
                        valSitemapUrl.ErrorMessage = Localization.GetString("SitemapUrlInvalid", LocalResourceFile);
                        return;
                }

                // Both values are computed from the current view-state ids, before a new URL
                // receives its key.
                var sDORVATORRole = IndexUrlHelper.GetUserNameForSelectedRoles(PortalIdCustom, rblDORVATORRoles.SelectedValue);
                var sWinPass = IndexUrlHelper.EncryptWindowsPassword(txtWindowsPassword.Text, UrlIdCustom);

                int iUrlId = UrlIdCustom;

                // A new URL is inserted first, and its key is then found by reloading every URL
                // and matching the exact text. If nothing matches, iUrlId stays int.MinValue for
                // the update call.
                if (UrlIdCustom == int.MinValue)
                {
                    SettingsController.AddUrl(url);
                    IEnumerable<SearchSpiderSettingsInfoUrl> urls = GetUrls().Cast<SearchSpiderSettingsInfoUrl>();
                    SearchSpiderSettingsInfoUrl item = urls.Where(u => u.Url == url).FirstOrDefault();
                    if (item != null)
                        iUrlId = item.UrlId;
                }

                // All edited fields, including the role choice and the encrypted password, are
                // written in this one update for both new and existing entries.
                SettingsController.UpdateUrl(iUrlId, url, chxUrlActive.Checked, rblDORVATORRoles.SelectedValue, sDORVATORRole, chxWindowsAuthentication.Checked, txtWindowsDomain.Text.Trim(), txtWindowsUser.Text.Trim(), sWinPass, sitemapUrl);
                
                // These steps run only when the save gets this far. The validation returns above
                // leave the edit panel open, so the finally block keeps the ids.
                phPathContent.Visible = true;
                divEditPathContent.Visible = false;
                ulActions.Visible = true;

                txtUrl.Text = string.Empty;
                dgUrls.Rebind();
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
            finally
            {
                // Clears the edit state once the save has succeeded and the edit panel is closed,
                // so the next add is not treated as an edit.
                if (!divEditPathContent.Visible)
                {
                    UrlIdCustom = int.MinValue;
                    PortalIdCustom = int.MinValue;
                }
            }
        }
        #endregion

        #region Directory Buttons
        protected void OnAddDirectoryClick(object sender, EventArgs e)
        {
            // The placeholder item has an empty value and is skipped, and a path already in the
            // list is not added twice. The list reaches the schedule only through
            // OnMainUpdateClick.
            if (ddlDirectoryAdd.SelectedValue != "")
            {
                if (lstDirectory.Items.FindByValue(ddlDirectoryAdd.SelectedValue) == null)
                {
                    var li = new ListItem(ddlDirectoryAdd.SelectedValue, ddlDirectoryAdd.SelectedValue);
                    lstDirectory.Items.Add(li);
                }
            }

            // Resets the drop-down to its first item, the placeholder, after every click.
            ddlDirectoryAdd.ClearSelection();
        }

        protected void OnDirectoryDeleteClick(object sender, EventArgs e)
        {
            // Removes only the first selected entry and does nothing when no entry is selected.
            if (lstDirectory.SelectedIndex >= 0)
                lstDirectory.Items.RemoveAt(lstDirectory.SelectedIndex);
        }
        #endregion

        #region Duplicate Pattern Buttons

        protected void OnAddPatternClick(object sender, EventArgs e)
        {
            // The save button replaces the update button, so this form adds a new node instead of
            // replacing one.
            liSaveDupe.Visible = true;
            liUpdateDupe.Visible = false;
            fsDupeAdd.Visible = false;
            ulActions.Visible = false;
            fsDupeConfig.Visible = true;
        }

        protected void OnCancelEditDuplicateClick(object sender, EventArgs e)
        {
            // Clears the form so a later add does not start with the cancelled values. hidDupDescr
            // is left as it is and is set again on the next edit.
            txtDupDescr.Text = string.Empty;
            txtDupRegex.Text = string.Empty;
            fsDupeAdd.Visible = true;
            ulActions.Visible = true;
            fsDupeConfig.Visible = false;
        }

        protected void OnUpdateDuplicateClick(object sender, EventArgs e)
        {
            // Both fields must be non-blank; otherwise the click does nothing and the form stays
            // open.
            if (txtDupDescr.Text.Trim() != "" && txtDupRegex.Text.Trim() != "")
            {
                // The hidden field holds the description the node had when edit was opened, which
                // is the key used to find the node.
                var descr = hidDupDescr.Value;
                var txtBoxDescr = txtDupDescr.Text.Trim();
                var txtBoxRegex = txtDupRegex.Text.Trim();

                string dupName = Server.MapPath(ResolveUrl("SearchSpiderDuplicatePatterns.xml"));
                var dupXmlDoc = new System.Xml.XmlDocument { XmlResolver = null };
                dupXmlDoc.Load(dupName);

                // Update node in XML
                XmlNode dupNode = dupXmlDoc.SelectSingleNode("duplicatePatterns/duplicatePattern[@descr = " + XPathLiteral(descr) + "]");
                // If no node has that description, nothing is saved and the form stays open.
                if (dupNode != null)
                {
                    // Assign Description
                    if(dupNode.Attributes!=null)
                        dupNode.Attributes["descr"].Value = txtBoxDescr;

                    // regex pattern needs to be saved as CData
                    dupNode.InnerXml = "";
                    // Wrapping the pattern in CDATA keeps characters such as < and & as written,
                    // without escaping them in the XML.
                    dupNode.InnerXml = "<![CDATA[" + txtBoxRegex + "]]>";
                    // The whole document is written back to the file it was loaded from.
                    dupXmlDoc.Save(Server.MapPath(ResolveUrl("SearchSpiderDuplicatePatterns.xml")));

                    BindDuplicateGrid();
                    fsDupeAdd.Visible = true;
                    ulActions.Visible = true;
                    fsDupeConfig.Visible = false;
                    txtDupDescr.Text = string.Empty;
                    txtDupRegex.Text = string.Empty;
                }
            }
        }

        protected void OnDuplicateSaveClick(object sender, EventArgs e)
        {
            // The description is lowercased here, so new patterns are stored and checked for
            // duplicates in lowercase.
            var txtBoxDescr = txtDupDescr.Text.Trim().ToLower();
            var txtBoxRegex = txtDupRegex.Text.Trim();
            if (txtBoxDescr == "" || txtBoxRegex == "")
                return;

            // try whether pattern can be converted to Regex
            // if not => error message and pattern is not saved
            try
            {
                // Constructing a Regex only checks that the pattern parses; the object is then
                // discarded.
                new Regex(txtBoxRegex);
            }
            catch
            {
                valDup.IsValid = false;
                valDup.ErrorMessage = Localization.GetString("valDup.ErrorMessage", LocalResourceFile);
                return;
            }

            // if the user wants to add a new duplicate pattern, search for already existing xml file
            // if file doesn't exist => create file + write entry
            var dupName = Server.MapPath(ResolveUrl("SearchSpiderDuplicatePatterns.xml"));

            // The file must already exist. A missing file produces an error message instead of a
            // new file.
            if (File.Exists(dupName))
            {
                // user wants to add a new pattern and the patterns file is already existing => load file + append node
                var dupXmlDoc = new System.Xml.XmlDocument { XmlResolver = null };
                dupXmlDoc.Load(dupName);
                var duplicatePatterns = dupXmlDoc.DocumentElement;
                // XPathLiteral quotes the lowercased description, so a duplicate is found only
                // when a stored description is already lowercase.
                if (duplicatePatterns != null && duplicatePatterns.SelectSingleNode("duplicatePattern[@descr=" + XPathLiteral(txtBoxDescr) + "]") != null)
                {
                    // user wants to add a pattern that already exists => throw error
                    valDup.IsValid = false;
                    valDup.ErrorMessage = Localization.GetString("DupPatternAlreadyExists",LocalResourceFile);
                    return;
                }

                // Add new node 
                XmlElement dupXmlNode = dupXmlDoc.CreateElement("duplicatePattern");

                // Description
                XmlAttribute dupXmlDescrAttr = dupXmlDoc.CreateAttribute("descr");
                dupXmlDescrAttr.Value = txtBoxDescr;
                dupXmlNode.Attributes.Append(dupXmlDescrAttr);

                // Regex, regex pattern needs to be saved as CData
                dupXmlNode.InnerXml = "<![CDATA[" + txtBoxRegex + "]]>";


                if (duplicatePatterns != null)
                    duplicatePatterns.AppendChild(dupXmlNode);
                // Saves the document with the new element appended as the last child of the root.
                dupXmlDoc.Save(dupName);

                // After the append is saved, the grid is refreshed from the file, and the code
                // below shows a success message and clears the form.
                BindDuplicateGrid();
            }
            else
            {
                // user wants to add a pattern although the pattens file doesn't even exists?!
                // should be listed in the pattern grid in any case
                // => throw error and solve it by updating the SearchSpiderDuplicatePatterns.xml file
                valDup.IsValid = false;
                valDup.ErrorMessage = Localization.GetString("DupFileNotExists",LocalResourceFile);
                return;
            }

            // User feedback: "Changes saved"
            Skin.AddModuleMessage(this, Localization.GetString("SuccessPatternSave"), ModuleMessage.ModuleMessageType.GreenSuccess);

            // delete values from textbox
            txtDupDescr.Text = string.Empty;
            txtDupRegex.Text = string.Empty;
        }

        #endregion

        #region Excluded Documents
        protected void OnAddExcludedDocClick(object sender, EventArgs e)
        {
            // Extensions are trimmed and lowercased, so .PDF and .pdf count as the same entry.
            var txtBoxExcludedDocExt = txtExcludedDocumentsAdd.Text.Trim().ToLower();

            // initially hide invalid document format div (necessary because the message is always visible but sometimes with different error messages)
            divInvalidFormat.Visible = false;
            if (txtBoxExcludedDocExt != "")
            {
                // Blank input does nothing. Input that passes the format check and is not yet
                // listed is added, while a repeat or a bad format shows its own message in the
                // same div.
                if (Regex.IsMatch(txtBoxExcludedDocExt, _sExcludedDocumentsFormat))
                {
                    if (lstExcludedDocumentsList.Items.FindByValue(txtBoxExcludedDocExt) == null)
                    {
                        var li = new ListItem(txtBoxExcludedDocExt, txtBoxExcludedDocExt);
                        lstExcludedDocumentsList.Items.Add(li);
                    }
                    else
                    {
                        ExcludedDocumentsInvalidFormat.Text = Localization.GetString("ExcludedDocumentAlreadyExcluded", LocalResourceFile);
                        divInvalidFormat.Visible = true;
                    }
                }
                else
                {
                    ExcludedDocumentsInvalidFormat.Text = Localization.GetString("ExcludedDocumentInvalidFormat", LocalResourceFile);
                    divInvalidFormat.Visible = true;
                }

            }
            // The box is cleared on every click, whether the entry was added or rejected.
            txtExcludedDocumentsAdd.Text = string.Empty;
        }

        protected void OnExcludedDocumentsDeleteClick(object sender, EventArgs e)
        {
            // Like the directory list, removal only changes the list in view state until the main
            // update saves it.
            if (lstExcludedDocumentsList.SelectedIndex >= 0)
                lstExcludedDocumentsList.Items.RemoveAt(lstExcludedDocumentsList.SelectedIndex);
        }
        #endregion

        #region Update Handler

        /// <summary>
        /// Validates the form in a fixed order and stops at the first failure, showing a message
        /// before any setting is written. After that, each setting is stored by its own
        /// AddScheduleItemSettings call under the schedule item's id.
        /// </summary>
        protected void OnMainUpdateClick(object sender, EventArgs e)
        {
            try
            {
                var errorMessage = string.Empty;

                // A root URL is required only when at least one directory will be indexed.
                if (lstDirectory.Items.Count > 0 && string.IsNullOrEmpty(ddlDirectoryRootUrl.SelectedValue))
                {
                    errorMessage = Localization.GetString("valDirectoryRootUrl.ErrorMessage", LocalResourceFile);
                    Skin.AddModuleMessage(this, errorMessage, ModuleMessage.ModuleMessageType.RedError);
                    return;
                }

                if (string.IsNullOrEmpty(txtSearchSpiderIndexPath.Text))
                {
                    errorMessage = Localization.GetString("valSpiderIndexPath.ErrorMessage", LocalResourceFile);
                    Skin.AddModuleMessage(this, errorMessage, ModuleMessage.ModuleMessageType.RedError);
                    return;
                }

                // Office or PDF indexing is refused when SecurityPolicy.HasAspNetHostingPermission
                // returns false.
                if (chkList.Items[0].Selected || chkList.Items[1].Selected || chkList.Items[2].Selected || chxPdf.Checked)
                {
                    if (!SecurityPolicy.HasAspNetHostingPermission())
                    {
                        errorMessage = Localization.GetString("valDocumentsRequireFullTrust.ErrorMessage", LocalResourceFile);
                        Skin.AddModuleMessage(this, errorMessage, ModuleMessage.ModuleMessageType.RedError);
                        return;
                    }
                }

                // Shown as a warning, but it still stops the save.
                if (!ValidateIndexThreads())
                {
                    errorMessage = Localization.GetString("valIndexThread.ErrorMessage", LocalResourceFile);
                    Skin.AddModuleMessage(this, errorMessage, ModuleMessage.ModuleMessageType.YellowWarning);
                    return;
                }

                var scheduleItem = GetScheduleItem();

                if (scheduleItem == null)
                    throw new Exception("SearchCrawler - No Scheduled Item Settings found.  If you enabled \"Run on Servers\" scheduler attribute, make sure that the server name is the same as the one reported in the \"Host Name\" of the Host Settings section");

                // settings are saved in the scheduleItem
                var dirs = lstDirectory.Items.Cast<ListItem>().Select(i => i.Value);
                // Joined with EscapedString.Combine so Page_Load can split the paths apart again
                // with EscapedString.Seperate. An empty list is still written.
                string sDirs = EscapedString.Combine(dirs);
                                
                SettingsController.AddScheduleItemSettings(scheduleItem.ScheduleID, "IndexBaseDirectories", sDirs);
                // With no directories listed, the stored root URL is left as it was.
                if (lstDirectory.Items.Count > 0)
                {
                    SettingsController.AddScheduleItemSettings(scheduleItem.ScheduleID, "IndexBaseDirectoriesRootUrl",
                                                               ddlDirectoryRootUrl.SelectedValue);
                }

                // Written whenever the document library module is installed, even when the version
                // check in Page_Load kept its fieldset hidden.
                if (DesktopModuleController.GetDesktopModuleByFriendlyName(SDocumentLibraryFriendlyName) != null)
                {
                    SettingsController.AddScheduleItemSettings(scheduleItem.ScheduleID, "IndexEnableDL", chkEnableDL.Checked.ToString());
                }

                // Each checked type adds its old and new extension followed by a comma, so Word
                // and PowerPoint give ".doc,.docx,.ppt,.pptx,", with the trailing comma kept.
                var sMSExtInd = string.Empty;
                if (chkList.Items[0].Selected)
                    sMSExtInd += ".doc,.docx,";
                if (chkList.Items[1].Selected)
                    sMSExtInd += ".xls,.xlsx,";
                if (chkList.Items[2].Selected)
                    sMSExtInd += ".ppt,.pptx,";

                SettingsController.AddScheduleItemSettings(scheduleItem.ScheduleID, "IndexMSExtensions", sMSExtInd);

                var sPdfExtInd = string.Empty;

                if (chxPdf.Checked)
                    sPdfExtInd = _sPdf;

                SettingsController.AddScheduleItemSettings(scheduleItem.ScheduleID, "IndexPdfExtension", sPdfExtInd);

                // Three items a, b and c build "a,b,c," and the trim leaves "a,b,c"; an empty list
                // stores an empty string.
                var sExcludedExtInd = string.Empty;
                foreach (ListItem liItem in lstExcludedDocumentsList.Items)
                    sExcludedExtInd = sExcludedExtInd + liItem.Value + ",";
                sExcludedExtInd = sExcludedExtInd.Trim(',');

                SettingsController.AddScheduleItemSettings(scheduleItem.ScheduleID, "IndexExcludedExtensions", sExcludedExtInd);

                // The index path was checked for emptiness and the thread count for range above,
                // so these values are stored as typed.
                SettingsController.AddScheduleItemSettings(scheduleItem.ScheduleID, "IndexPath", txtSearchSpiderIndexPath.Text);
                SettingsController.AddScheduleItemSettings(scheduleItem.ScheduleID, "IndexThreads", txtSearchSpiderThreads.Text);
                SettingsController.AddScheduleItemSettings(scheduleItem.ScheduleID, "IndexEncodingMode", ddlEncodingMode.SelectedValue);
                SettingsController.AddScheduleItemSettings(scheduleItem.ScheduleID, "AutoAddAlias", chkAutoAddAlias.Checked.ToString());

                // errorMessage is reused to hold the success text.
                errorMessage = Localization.GetString("UpdateSuccess.Text", LocalResourceFile);

                Skin.AddModuleMessage(this, errorMessage, ModuleMessage.ModuleMessageType.GreenSuccess);
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }
        #endregion

        #endregion

        #region Private Methods

        /// <summary>
        /// Leaves the grid unbound when the file is missing or yields no tables; otherwise it binds
        /// the DataSet read from the file.
        /// </summary>
        private void BindDuplicateGrid()
        {
            var dupName = Server.MapPath(ResolveUrl("SearchSpiderDuplicatePatterns.xml"));
            if (!File.Exists(dupName))
                return;

            var dsDup = new DataSet();
            dsDup.ReadXml(Server.MapPath(ResolveUrl("SearchSpiderDuplicatePatterns.xml")));

            if (dsDup.Tables.Count <= 0)
                return;

            dgDuplicates.DataSource = dsDup;
            dgDuplicates.DataBind();
        }

        private void BindUrlEdit(int keyID)
        {
            // Switches to the edit panel and hides the action list before any field is filled.
            phPathContent.Visible = false;
            divEditPathContent.Visible = true;
            ulActions.Visible = false;

            // A zero or negative key means a new URL. Only the role list is filled, for the
            // current portal, and the view-state ids are left unchanged.
            if (keyID <= 0)
            {
                var ps = PortalController.GetCurrentPortalSettings();
                if (ps != null)
                    GetDORVATORPortalRoles(ps.PortalId);
                return;
            }

            // Loads the stored entry, whose fields fill the form directly.
            var info = SettingsController.SelectUrlById(keyID);

            txtUrl.Text = info.Url;
            txtSitemapUrl.Text = info.UrlSitemap;
            chxUrlActive.Checked = info.UrlActive;

            // Need to retrieve the portalID based on the url
            var pac = new PortalAliasController();
            var coll = pac.GetPortalAliases();
            var url = info.Url;
            var alias = int.MinValue;
            var portalid = int.MinValue;
            // Picks the portal whose alias is the longest one found in the URL at a position after
            // the start. If aliases of length 9 and 15 are both found, the portal of the
            // 15-character alias wins. When none match, portalid stays int.MinValue.
            foreach (DictionaryEntry p in coll)
            {
                var pa = (PortalAliasInfo)p.Value;
                var a = pa.HTTPAlias;
                if (url.ToLower().IndexOf(a.ToLower()) <= 0 || !(a.Length > alias))
                    continue;
                alias = a.Length;
                portalid = pa.PortalID;
            }

            // Both ids are kept in view state for OnUpdateUrlConfigClick on the next postback.
            PortalIdCustom = portalid;
            UrlIdCustom = keyID;

            // A stored role is preselected in the list; otherwise None stays selected.
            if (info.UrlDORVATORRole != "")
                GetDORVATORPortalRoles(info.UrlDORVATORRole, portalid);
            else
                GetDORVATORPortalRoles(portalid);

            // The text boxes are enabled on the server to match the checkbox, and the client
            // script from Page_Load toggles them afterwards without a postback.
            chxWindowsAuthentication.Checked = info.UrlWinAuthentication;

            txtWindowsDomain.Text = info.UrlWinDomain;
            txtWindowsDomain.Enabled = chxWindowsAuthentication.Checked;

            txtWindowsUser.Text = info.UrlWinUser;
            txtWindowsUser.Enabled = chxWindowsAuthentication.Checked;

            // The stored password value goes into the box exactly as SelectUrlById returns it.
            txtWindowsPassword.Text = info.UrlWinPassword;
            txtWindowsPassword.Enabled = chxWindowsAuthentication.Checked;

        }

        /// <summary>
        /// Creates its own controller because a static method cannot use the SettingsController
        /// property.
        /// </summary>
        private static ArrayList GetUrls()
        {
            var ctl = new SearchSpiderSettingsController();
            return ctl.SelectUrl();
        }

        /// <summary>
        /// Fills the role list with only None preselected.
        /// </summary>
        private void GetDORVATORPortalRoles(int iPortalId)
        {
            GetDORVATORPortalRoles(null, iPortalId);
        }
        /// <summary>
        /// "None", with an empty value, is always the first entry and starts selected. A role whose
        /// name equals sDORVATORRole replaces that selection.
        /// </summary>
        private void GetDORVATORPortalRoles(string sDORVATORRole, int iPortalId)
        {
            // Clearing first means each call rebuilds the list for the given portal without
            // keeping roles from an earlier call.
            rblDORVATORRoles.Items.Clear();

            var li = new ListItem { Text = Localization.GetString("None.Text", LocalResourceFile), Value = "" };
            rblDORVATORRoles.Items.Add(li);
            li.Selected = true;

            var rc = new RoleController();

            ArrayList arrPortalRoles = rc.GetPortalRoles(iPortalId);

            for (int i = 0; i < arrPortalRoles.Count; i++)
            {
                var ri = (RoleInfo)arrPortalRoles[i];
                var liItem = new ListItem { Text = ri.RoleName, Value = ri.RoleName };
                if (sDORVATORRole != null && sDORVATORRole == liItem.Value)
                {
                    // Clears the None selection before marking the match, so only one radio item
                    // ends up selected.
                    rblDORVATORRoles.ClearSelection();
                    liItem.Selected = true;
                }
                rblDORVATORRoles.Items.Add(liItem);
            }
        }

        private void SetupDirectoryDropDown()
        {
            // The scan starts at the Portals folder under the application root.
            var portalPath = HttpRuntime.AppDomainAppPath + "Portals/";

            // The placeholder has an empty value, which OnAddDirectoryClick ignores.
            var rootLi = new ListItem { Text = Localization.GetString("ddlDirectory.Text", LocalResourceFile), Value = string.Empty };
            ddlDirectoryAdd.Items.Add(rootLi);

            var dir = new DirectoryInfo(portalPath);

            GetDirectoryList(dir, "");

        }

        /// <summary>
        /// Adds every subfolder depth-first, with its full path as the value and a text prefix that
        /// grows by "... " per level. A folder Images inside folder 0 is listed as "0" and then
        /// "... Images".
        /// </summary>
        private void GetDirectoryList(DirectoryInfo oDirectory, string sDirectoryLevel)
        {
            var oDirectories = oDirectory.GetDirectories();

            foreach (var childDir in oDirectories)
            {
                // Paths are compared after lowercasing, turning backslashes into slashes and
                // trimming slashes. The host folder is skipped together with all of its
                // subfolders.
                if (childDir.FullName.ToLower().Replace("\\", "/").Trim('/') == Globals.HostMapPath.ToLower().Replace("\\", "/").Trim('/'))
                    continue;

                var portalLi = new ListItem { Text = sDirectoryLevel + childDir.Name, Value = childDir.FullName };

                ddlDirectoryAdd.Items.Add(portalLi);

                if (childDir.GetDirectories().Length > 0)
                    GetDirectoryList(childDir, sDirectoryLevel + "... ");
            }
        }

        private void SetupDirectoryRootUrlDropDown()
        {
            // This empty-valued placeholder is what OnMainUpdateClick rejects when directories are
            // listed.
            var rootLi = new ListItem { Text = Localization.GetString("ddlDirectoryRootUrl.Text", LocalResourceFile), Value = string.Empty };
            ddlDirectoryRootUrl.Items.Add(rootLi);

            // Each portal alias becomes an item whose text and value are both the alias.
            var pac = new PortalAliasController();
            var coll = pac.GetPortalAliases();

            foreach (DictionaryEntry p in coll)
            {
                var pa = (PortalAliasInfo)p.Value;

                var portalLi = new ListItem { Text = pa.HTTPAlias, Value = pa.HTTPAlias };
                ddlDirectoryRootUrl.Items.Add(portalLi);
            }

            // Any error while reading the stored value, including a missing schedule item, is
            // swallowed and leaves the placeholder selected.
            try
            {
                var scheduleItem = GetScheduleItem();

                if (scheduleItem == null)
                    throw new Exception("SearchCrawler - No Scheduled Item Settings found.  If you enabled \"Run on Servers\" scheduler attribute, make sure that the server name is the same as the one reported in the \"Host Name\" of the Host Settings section");

                var item = scheduleItem.GetSetting("IndexBaseDirectoriesRootUrl");

                if(string.IsNullOrEmpty(item))
                    return;

                // A stored alias that is no longer listed is ignored.
                if(ddlDirectoryRootUrl.Items.FindByValue(item) != null)
                    ddlDirectoryRootUrl.Items.FindByValue(item).Selected = true;
            }
            catch
            {
            }
        }

        private bool ValidateIndexThreads()
        {
            int outValue;
            // Accepts whole numbers from 0 through 10: "4" passes, while "11", "-1" and "abc"
            // fail.
            return int.TryParse(this.txtSearchSpiderThreads.Text, out outValue) && outValue >= 0 && outValue <= 10;
        }

        private static ScheduleItem GetScheduleItem()
        {
            // First asks the scheduler by type name with an empty server name. If that returns
            // null, it scans every schedule for the same TypeFullName.
            var scheduleItem = SchedulingProvider.Instance().GetSchedule("DotNetNuke.Professional.SearchCrawler.SearchSpider.SearchSpider, DotNetNuke.Professional.SearchCrawler", "");
            if (scheduleItem == null)
            {
                var arSchedule = SchedulingProvider.Instance().GetSchedule();
                // In case that no type full name could be found, try to find it based on the crawler type full name.
                scheduleItem = arSchedule.Cast<ScheduleItem>().FirstOrDefault(s => s.TypeFullName == "DotNetNuke.Professional.SearchCrawler.SearchSpider.SearchSpider, DotNetNuke.Professional.SearchCrawler");
            }

            return scheduleItem;
        }

        private void BindMsDocuments()
        {
            // Item order Word, Excel, PowerPoint matches the indexes used in Page_Load and
            // OnMainUpdateClick. The item values are not read anywhere in this control.
            var arrMsDocuments = new ArrayList { new ListItem(LocalizeString("chkMSWord"), ",.docx,"), new ListItem(LocalizeString("chkMSExcel"), ",.xlsx,"), new ListItem(LocalizeString("chkMSPowerpoint"), ",.pptx,") };
            chkList.DataSource = arrMsDocuments;
            chkList.DataBind();
        }

        /// <summary>
        /// Builds an XPath string literal for any text. Text without a single quote is wrapped in
        /// single quotes, and a'b becomes concat('a',"'",'b'). Null is treated as empty, giving ''.
        /// </summary>
        private static string XPathLiteral(string value)
        {
            value = value ?? string.Empty;
            if (!value.Contains("'"))
                return "'" + value + "'";

            return "concat('" + value.Replace("'", "',\"'\",'") + "')";
        }
        #endregion
    }
}
