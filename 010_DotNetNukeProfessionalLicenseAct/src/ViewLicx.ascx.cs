/*
 * Manages product licenses for a super user through one module control. A grid lists stored
 * licenses with renew and deactivate buttons, and tabbed panels let the user do four things:
 * activate a license online; generate a server key and paste back an activation key; request a
 * trial extension by mail; or install a trial key into the configuration file. Online operations
 * go through LicenseServerRequest, which encrypts the license, calls the activation web service
 * and parses the returned key back into the same License object before it is saved. The page
 * instance lazily caches the current license, the server list, the alias string and a flag
 * recording a failed server call, so these last for one request. Successful actions store a
 * resource key in the user's personalization profile and redirect with ShowMsg=true, and the next
 * non-postback render reads, expires and clears that key and shows it as a success message.
 */
#region

using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Net;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using DotNetNuke.Application;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Host;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Framework;
using DotNetNuke.Professional.Application;
using DotNetNuke.Professional.LicenseActivation.Licensing;
using DotNetNuke.Security;
using DotNetNuke.Services.Cache;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Services.Mail;
using DotNetNuke.Services.Personalization;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.Web.UI;
using Telerik.Web.UI;

#endregion

namespace DotNetNuke.Professional.LicenseActivation
{
    /// <summary>
    /// The ViewLicx PortalModuleBase is used to manage the product licenses.
    /// </summary>
    public class ViewLicx : PortalModuleBase
    {
        #region - Controls

        /// <summary>
        /// Server controls of the module's user interface; which panel is visible and what the form
        /// fields hold is decided by DisplayTab, BindLicenseGrid and InitLicenseForm.
        /// </summary>
        protected HtmlGenericControl dorvatorLicenseList;
        protected DotNetNuke.Web.UI.WebControls.DorvatorGrid dgLicense;
        protected LinkButton cmdAddLicense;
        protected LinkButton cmdExtendTrial;
        protected LinkButton cmdActivateTrial;
        protected HtmlGenericControl licxTabs;
        protected HtmlGenericControl onlinetab;
        protected UserControl plTrialLicense;
        protected CheckBox chkTrialLicense;
        protected HtmlGenericControl divAccount;
        protected UserControl plSelectLicenseType;
        protected DropDownList lstLicenseType;
        protected UserControl plMachine;
        protected DropDownList lstServers;
        protected HtmlGenericControl LblSelectedServerAppName;
        protected DropDownList lstServerAppNames;
        protected UserControl plAccount;
        protected TextBox txtAccount;
        protected RequiredFieldValidator valAccount;
        protected UserControl plInvoice;
        protected TextBox txtInvoice;
        protected RequiredFieldValidator valInvoice;
        protected Label lblCheckLicense;
        protected LinkButton cmdAutoActivation;
        protected LinkButton cmdGenLicenseKey;
        protected LinkButton cmdGoBackOnline;
        protected HtmlGenericControl manualtab;
        protected UserControl plServerId;
        protected TextBox txtServerId;
        protected UserControl plActivationKey;
        protected TextBox txtActivationKey;
        protected RequiredFieldValidator valActivationKey;
        protected LinkButton cmdUpload;
        protected LinkButton cmdCancel;
        protected HtmlGenericControl extendtab;
        protected Label lblExtendTrial;
        protected UserControl plEmail;
        protected TextBox txtEmail;
        protected RequiredFieldValidator valEmail;
        protected UserControl plCompany;
        protected TextBox txtCompany;
        protected UserControl plFirstName;
        protected TextBox txtFirstName;
        protected RequiredFieldValidator valFirstname;
        protected UserControl plLastName;
        protected TextBox txtLastName;
        protected RequiredFieldValidator valLastname;
        protected LinkButton cmdRequestExtension;
        protected LinkButton cmdGoBackExtend;
        protected HtmlGenericControl activatetab;
        protected Label Label1;
        protected UserControl plLicenseKey;
        protected TextBox txtLicenseKey;
        protected RequiredFieldValidator valLicenseKey;
        protected LinkButton cmdActivateExtension;
        protected LinkButton cmdGoBackActivate;

        #endregion

        #region - Properties

        /// <summary>
        /// Personalization container and keys under which RedirectWithMessage stores a resource key
        /// and a UTC time stamp; ShowMessageAfterRedirect reads them back after the redirect and
        /// GetStatusMsgAfterRedirect removes both entries.
        /// </summary>
        private const string PersonalizeNamingContainer = "DrameTra.Modules.LicenseActivation";
        private const string PersonalizeStatusMessage = "ActionStatusMessage";
        private const string PersonalizeStatusMessageDateTime = "ActionStatusMessageDateTime";
        /// <summary>
        /// Cache for AliasString; an empty value means it is rebuilt on the next read, so a site
        /// whose aliases all contain localhost rebuilds it on every access.
        /// </summary>
        private string _aliasString = "";
        /// <summary>
        /// Static, so one value is shared by every instance and every request; InWebFarm overwrites
        /// it from the application settings on each call.
        /// </summary>
        private static bool _webfarm;
        
        /// <summary>
        /// Filled once per page instance by the Servers property, keyed by ServerID.
        /// </summary>
        private IDictionary<int, ServerInfo> _Servers;
        /// <summary>
        /// Holds the finished JavaScript confirm snippet built by DeleteWarning, not just the
        /// warning text.
        /// </summary>
        private string _DeleteWarning = "";
        /// <summary>
        /// Backing field for CurrentLicense; a new page instance serves each request, so the
        /// license is fetched again on every postback and form values have to be copied back onto
        /// it before it is used.
        /// </summary>
        private License _currentLicense;
        /// <summary>
        /// Set when a web service call throws; from then on every further LicenseServerRequest in
        /// the same request returns false at once, and OnGridItemCommand reads it to choose the
        /// deactivation message.
        /// </summary>
        private bool _contactServerError;

        #endregion

        #region - Event Handlers

        /// <summary>
        /// OnInit runs when the Module Control is created.
        /// Use this event to wire up any additional events. 
        /// This only gets called once, only when the Module Control is first created.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            //wire events
            dgLicense.NeedDataSource += OnGridNeedsDataSource;
            // Rebind in BindLicenseGrid raises NeedDataSource; ItemCommand receives the renew and
            // deactivate buttons of each grid row.
            dgLicense.ItemCommand += OnGridItemCommand;

            //online
            cmdAddLicense.Click += OnAddLicenseClick;
            cmdExtendTrial.Click += OnExtendTrialButtonClick;
            cmdActivateTrial.Click += OnActivateTrialButtonClick;
            cmdGoBackActivate.Click += OnGoBackClick;
            // All three go-back buttons share one handler that rebuilds and shows the grid and
            // hides every tab.
            cmdGoBackExtend.Click += OnGoBackClick;
            cmdGoBackOnline.Click += OnGoBackClick;
            cmdAutoActivation.Click += OnAutoActivationClick;
            cmdRequestExtension.Click += OnRequestExtensionClick;
            cmdActivateExtension.Click += OnActivateExtensionClick;
            // Toggling the trial checkbox switches the online form between a trial request and a
            // paid license, see chkTrialLicense_CheckedChanged.
            chkTrialLicense.CheckedChanged += chkTrialLicense_CheckedChanged;

            //manual
            cmdCancel.Click += OnCancelClick;
            cmdGenLicenseKey.Click += OnGenLicenseKeyClick;
            cmdUpload.Click += OnUploadClick;
        }

        /// <summary>
        /// OnLoad runs each time the Module Controls loads.
        /// Use this event to apply viewstate and postback data to the form controls.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Check user access permissions
            if (UserInfo.IsSuperUser == false)
                Response.Redirect(Globals.NavigateURL("Access Denied"), true);

            // The grid is bound only on the first load; on postbacks the click handlers decide
            // whether to rebind it.
            if (!IsPostBack)
            {
                BindLicenseGrid();
            }

            //add error messages
            valAccount.ErrorMessage = GetString("Account.Required");
            // Validator messages are assigned on every load; a missing resource shows the key name
            // itself, because GetString falls back to it.
            valInvoice.ErrorMessage = GetString("Invoice.Required");
            valEmail.ErrorMessage = GetString("Email.Required");
            valFirstname.ErrorMessage = GetString("FirstName.Required");
            valLastname.ErrorMessage = GetString("LastName.Required");

            // The localized text is expected to hold a {0} placeholder for the license list URL;
            // if its placeholders do not match, TryStringFormat leaves the text unformatted.
            lblCheckLicense.Text = TryStringFormat(GetString("lblCheckLicense.Text"), GetLicxListUrl());

            // Register client side scripts
            jQuery.RequestRegistration();
            //Register Boxy library
            RegisterScript("jquery.boxy.js");
            // Both scripts are added as literal tags to the page head on every load, after jQuery
            // registration has been requested.
            RegisterScript("jquery.licx.js");
            
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // A pending status message is looked for only on a plain GET, which is what the
            // redirect in RedirectWithMessage produces.
            if (!IsPostBack)
            {
                //Check if has a message after a redirect
                ShowMessageAfterRedirect();
            }
            // Added on every render so that changing the selected server calls the client function
            // setServerAppName.
            lstServers.Attributes.Add("onchange", "setServerAppName();");
        }
        #endregion

        #region - Properties

        /// <summary>
        /// Gets or sets the current license.
        /// </summary>
        /// <remarks></remarks>
        public License CurrentLicense
        {
            get
            {
                // Loaded lazily from LicenseManager on first read in each request; the setter, as
                // used in OnAddLicenseClick, replaces it.
                if ((_currentLicense == null))
                {
                    _currentLicense = LicenseManager.Instance.GetLicense();
                }
                return _currentLicense;
            }
            set
            {
                _currentLicense = value;
            }
        }

        /// <summary>
        /// Gets the servers.
        /// </summary>
        /// <value>The servers.</value>
        /// <remarks></remarks>
        protected IDictionary<int, ServerInfo> Servers
        {
            get
            {
                //Only load the servers once
                if (_Servers == null)
                {
                    _Servers = new Dictionary<int, ServerInfo>();
                    // Dictionary.Add throws if two servers share a ServerID, and the exception
                    // propagates to the caller.
                    foreach (ServerInfo server in ServerController.GetServers())
                    {
                        _Servers.Add(server.ServerID, server);
                    }
                }
                return _Servers;
            }
        }
        
        protected string DeleteWarning 
        {
            get
            {
                if (string.IsNullOrEmpty(_DeleteWarning))
                {
                    _DeleteWarning = GetSharedString("Warning.DeleteLicense");
                    if (string.IsNullOrEmpty(_DeleteWarning))
                    {
                        _DeleteWarning = "Are you sure you want to delete this license?";
                    }
                    // Quotes are removed because the text is embedded in a single-quoted
                    // JavaScript string literal below.
                    _DeleteWarning = _DeleteWarning.Replace("'", "");
                    _DeleteWarning = _DeleteWarning.Replace("\"", "");
                    // The snippet cancels the click when the user declines, e.g. the text Delete
                    // it? becomes if(!confirm('Delete it?')){return false};.
                    _DeleteWarning = "if(!confirm('" + _DeleteWarning + "')){return false};";
                }
                return _DeleteWarning;
            }
        }

        #endregion

        #region - Rebinding event handlers

        /// <summary>
        /// Fired when the underlying RadGrid has needs its DataSource rebinding.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// <remarks>
        /// The handler will bind the View to the Model (data) and update the 
        /// values of the controls. All the bits and pieces that were once 
        /// contained in the Page_Load event are here.
        /// </remarks>
        protected void OnGridNeedsDataSource(object sender, GridNeedDataSourceEventArgs e)
        {
            // Reads the list from the LicenseManager singleton; BindLicenseGrid clears that list
            // before calling Rebind, so the grid does not show a stale list.
            dgLicense.DataSource = LicenseManager.Instance.Licenses;
        }

        #endregion

        #region - Other event handlers

        /// <summary>
        /// Fired when the user wishes to add a new license
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void OnAddLicenseClick(object sender, EventArgs e)
        {
            // Shows the online tab, replaces the cached license with a fresh one from
            // LicenseManager and fills the form from it.
            DisplayTab(onlinetab);
            CurrentLicense = LicenseManager.Instance.GetLicense();
            InitLicenseForm();
        }

        protected void OnActivateTrialButtonClick(object sender, EventArgs e)
        {
            // Only switches panels; the work is done by the buttons inside the shown tab.
            DisplayTab(activatetab);
        }

        protected void OnExtendTrialButtonClick(object sender, EventArgs e)
        {
            DisplayTab(extendtab);
        }

        protected void OnGoBackClick(object sender, EventArgs e)
        {
            BindLicenseGrid();
        }

        /// <summary>
        /// Occurs when user wish to save and activate by posting to the Activation Server.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
        protected void OnAutoActivationClick(object sender, EventArgs e)
        {
            try
            {
                // The license object is new for this request, so every field is copied from the
                // form before it is sent.
                CurrentLicense.Email = txtAccount.Text.Trim();
                CurrentLicense.Invoice = txtInvoice.Text.Trim();

                //determine if this is a development or production license
                if (lstServers.SelectedItem != null)
                {
                    // The host name comes from the visible text of the selected server item, not
                    // its ServerID value; with no selection it is empty.
                    CurrentLicense.HostName = lstServers.SelectedItem.Text;
                }
                else
                {
                    CurrentLicense.HostName = "";
                }                   
                
                // The list items are the localized type names themselves (see BindLicenseTypes),
                // so the selection is compared with the localized development text.
                if (lstLicenseType.SelectedValue == GetString("LicenseType.Development"))
                {
                    CurrentLicense.DevLicense = true;
                }
                else
                {
                    CurrentLicense.DevLicense = false;
                }

                //validate if it already exists.
                if (!ValidateDuplicateMachineLicenseType(CurrentLicense.HostName, "", CurrentLicense.DevLicense))
                {
                    string msg = GetSharedString("Error.LicenseAlreadyExists");
                    msg = TryStringFormat(msg, CurrentLicense.HostName, CurrentLicense.Environment.ToString().ToLower());
                    SetMessage(msg);
                }
                else
                {
                    //get the key from Activation Web Service
                    if (LicenseServerRequest(CurrentLicense, "Activate"))
                    {
                        CurrentLicense.Save();                                              
                        string resourceKey = "Success.LicenseActivated";
                        // Development licenses get their own success resource key.
                        if (CurrentLicense.DevLicense) resourceKey = "Success.DevLicenseActivated";

                        Config.Touch();
                        // Stores the key for display after the redirect; nothing further in this
                        // handler runs after it.
                        RedirectWithMessage(resourceKey);
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions not handled inside LicenseServerRequest, for example from Save, are
                // logged here and shown with their message appended.
                string msg = GetSharedString("Error.Unknown.Activation");
                SetMessage(msg, ex);
            }
        }


        /// <summary>
        /// Occurs when the Licence Grid Button are pressed.
        /// </summary>
        /// <param name="source">The source of the event.</param>
        /// <param name="e">The <see cref="Telerik.Web.UI.GridCommandEventArgs" /> instance containing the event data.</param>
        /// <remarks></remarks>
        private void OnGridItemCommand(object source, GridCommandEventArgs e)
        {
            try
            {
                //figure out who called the event. only from buttons
                Button btnSource = e.CommandSource as Button;
                // Only clicks from Button controls are handled; LinkButton and ImageButton are not
                // Button subclasses, so their commands are ignored here.
                if (btnSource == null)
                {
                    return;
                }
                GridItem grdItem = btnSource.NamingContainer as GridItem;
                if (grdItem == null)
                {
                    return;
                }
                //if the grid row doesn't have the correct LicenseID
                //we aren't working on a license, so exit
                int licenseID = Convert.ToInt32(e.Item.OwnerTableView.DataKeyValues[e.Item.ItemIndex]["LicenseID"]);
                // The ID is read from the clicked row's data key values; a negative ID means the
                // row holds no license and nothing happens.
                if ((licenseID < 0))
                {
                    return;
                }
                LicenseInfo lic = DotNetNuke.Professional.LicenseActivation.Licensing.LicenseController.GetLicense(licenseID);
                if ((lic == null))
                {
                    return;
                }
                // Wraps the stored record in a License so it can be encrypted, sent and re-parsed
                // like a newly entered one.
                License oLic = new License(lic);

                //which command was called
                switch (e.CommandName.ToLower())
                {
                    // Command names are compared in lower case, so any casing of renew or
                    // deactivate matches; other commands do nothing.
                    case "renew":
                        //renew is being click send message to activation Server                        
                        if (LicenseServerRequest(oLic, "Renew"))
                        {
                            oLic.Save();
                            Config.Touch();
                            RedirectWithMessage("Success.LicenseRenewed");
                        }
                        break;
                    case "deactivate":
                        //deactivate is being click send message to activation Server
                        string deactivateInfo = "";
                        // Holds true when the license is not a development license; it selects the
                        // contact-server variant of the success message below.
                        bool devLicense = oLic.DevLicense == false;
                        // For a saved trial or development license no server call is made and true
                        // is returned, and when the server call throws true is also returned, so
                        // in both cases the local record is deleted.
                        if (LicenseServerRequest(oLic, "Deactivate", ref deactivateInfo))
                        {
                            //That license in the database needs to be deleted                            
                            LicenseController.DeleteLicense(oLic.LicenseID);
                            Config.Touch();
                            // A reply containing DEA5 selects its own success message; the reply
                            // text is not otherwise examined.
                            if (!string.IsNullOrEmpty(deactivateInfo) && deactivateInfo.Contains("DEA5"))
                            {
                                RedirectWithMessage("Success.LicenseDeactivatedNoActivationIncrease");
                            }
                            else
                            {
                                // The contact-server variant is shown only for a non-development
                                // license whose server call failed in this request.
                                if (devLicense && _contactServerError)
                                {
                                    RedirectWithMessage("Success.LicenseDeactivatedContactServerErr");
                                }
                                else
                                {
                                    RedirectWithMessage("Success.LicenseDeactivated");
                                }                                
                            }                           
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                //Display message under the grid
                string msg = GetSharedString("Error.Unknown");
                SetMessage(msg, ex);
            }
        }

        protected void OnRequestExtensionClick(object sender, EventArgs e)
        {
            try
            {
                // The body template receives nine values in this order: first name, last name,
                // email, company, host GUID, machine name, edition description, installation date
                // and trial day count; a template with mismatched placeholders is sent
                // unformatted.
                string sBody = GetString("email.extension.body");
                sBody = TryStringFormat(sBody, txtFirstName.Text, txtLastName.Text, txtEmail.Text, txtCompany.Text,
                                        Host.GUID, GetHostName(), DotNetNukeContext.Current.Application.Description, GetInstallationDate(), GetNumberOfDaysInTrial());
                                        
                // The sender is the address typed by the user and the recipient comes from the
                // resource file; the code treats an empty return as success and any other text as
                // failure.
                string sendmailError = Mail.SendMail(
                    txtEmail.Text, 
                    GetString("email.extension.to"),
                    "",
                    GetString("email.extension.subj"), 
                    sBody,
                    "", "html", "", "", "", "");

                if (string.IsNullOrEmpty(sendmailError))
                {
                    // Hiding the tab container leaves only the message on the module.
                    licxTabs.Visible = false;     
                    string msg = GetSharedString("Success.TrialExtensionRequest");
                    SetMessage(msg);
                }else
                {
                    string msg = GetSharedString("Error.TrialExtensionRequest");
                    SetMessage(msg);
                }
            }
            catch (Exception ex)
            {
                Exceptions.LogException(ex);
                string msg = GetSharedString("Error.TrialExtensionRequest");
                SetMessage(msg);
            }
        }

        protected void OnActivateExtensionClick(object sender, EventArgs e)
        {
            try
            {
                string key = txtLicenseKey.Text.Trim();
                var ins = new PortalSecurity();
                // A key is accepted only if, decrypted with this host's GUID, its first
                // comma-separated field equals the application SKU and its second equals the host
                // GUID.
                string strKey = ins.Decrypt(Host.GUID, key);

                if (strKey.StartsWith(DotNetNukeContext.Current.Application.SKU + ","))
                {
                    // The StartsWith check guarantees at least two fields, so arrKey[1] exists;
                    // e.g. with SKU P and host GUID G, a decrypted text P,G,... passes.
                    var arrKey = strKey.Split(',');
                    if (arrKey[1] == Host.GUID)
                    {
                        try
                        {
                            // Installing the same key that is already in the TrialLicense app
                            // setting is refused; a failure while reading the setting is only
                            // logged, and installation goes on.
                            string trialKey = Config.GetSetting("TrialLicense");
                            if (!string.IsNullOrEmpty(trialKey))
                            {
                                if (trialKey == key)
                                {
                                    string msg = GetSharedString("Error.TrialActivation.AlreadyInstalled");
                                    SetMessage(msg);
                                    return;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            Exceptions.LogException(ex);
                        }
                        // UpdateLicenseKey backs up and rewrites the configuration file; when it
                        // fails it has already shown an error, and the code below then also adds
                        // the generic trial error.
                        if (UpdateLicenseKey(key))
                        {
                            licxTabs.Visible = false;                     
                            RedirectWithMessage("Success.TrialActivation");
                            return;
                        }
                    }
                }
                // Reached when the key fails the SKU or GUID check or the configuration update
                // fails.
                string error = GetSharedString("Error.TrialActivation");
                SetMessage(error);
            }
            catch (Exception ex)
            {
                string msg = GetSharedString("Error.TrialActivation");
                SetMessage(msg, ex);
            }
        }

        #endregion

        #region - Manual tasks event handlers

        /// <summary>
        /// Fired when the Cancel button on the Config tab is clicked.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
        /// <remarks></remarks>
        protected void OnCancelClick(object sender, EventArgs e)
        {
            try
            {
                //actually just delete the license...
                int licenseID = 0;
                // CurrentLicense loads lazily, so it is null only if LicenseManager returns null,
                // and then ID 0 is passed to DeleteLicense.
                if (CurrentLicense != null)
                {
                    licenseID = CurrentLicense.LicenseID;
                }
                // Cancel discards the license by deleting the record with the current license's
                // ID, then resets the form and returns to the grid.
                LicenseController.DeleteLicense(licenseID);
                InitLicenseForm();
                BindLicenseGrid();                
            }
            catch (Exception ex)
            {
                string msg = GetSharedString("Error.Unknown");
                SetMessage(msg, ex);
            }
        }

        /// <summary>
        /// Manuals the save button call the license server to generate the key.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
        /// <remarks></remarks>
        protected void OnGenLicenseKeyClick(object sender, EventArgs e)
        {
            try
            {
                CurrentLicense.Email = txtAccount.Text.Trim();
                CurrentLicense.Invoice = txtInvoice.Text.Trim();
                CurrentLicense.HostName = lstServers.SelectedItem != null ? lstServers.SelectedItem.Text : "";
                CurrentLicense.DevLicense = lstLicenseType.SelectedValue == GetString("LicenseType.Development");
                //validate if it already exists.
                if (!ValidateDuplicateMachineLicenseType(CurrentLicense.HostName, "", CurrentLicense.DevLicense))
                {
                    string msg = GetSharedString("Error.LicenseAlreadyExists");
                    msg = TryStringFormat(msg, CurrentLicense.HostName, CurrentLicense.Environment.ToString().ToLower());
                    SetMessage(msg);
                }
                else
                {
                    // The encrypted license text is shown so the user can take it to the
                    // activation site; the activation key box is cleared for the key they bring
                    // back.
                    txtServerId.Text = CurrentLicense.ToEncryptedString();
                    txtActivationKey.Text = String.Empty;

                    //we need to save it so we get the LicenseID back
                    CurrentLicense.Save();
                    DisplayTab(manualtab);
                }
            }
            catch (Exception ex)
            {
                string msg = GetSharedString("Error.Unknown");
                SetMessage(msg, ex);                
            }
        }

        protected void OnUploadClick(object sender, EventArgs e)
        {
            try
            {
                // The same form values as in key generation are copied again because the license
                // object is rebuilt for this request; ParseKey then fills it from the pasted key
                // and IsValid decides success.
                string key = txtActivationKey.Text.Trim();

                CurrentLicense.Email = txtAccount.Text.Trim();
                CurrentLicense.Invoice = txtInvoice.Text.Trim();
                CurrentLicense.HostName = lstServers.SelectedItem != null ? lstServers.SelectedItem.Text : "";
                CurrentLicense.DevLicense = lstLicenseType.SelectedValue == GetString("LicenseType.Development");

                CurrentLicense.ParseKey(key);
                if (CurrentLicense.IsValid)
                {                 
                    CurrentLicense.Save();
                             
                    string resourceKey = "Success.LicenseActivated";
                    if (CurrentLicense.DevLicense) resourceKey = "Success.DevLicenseActivated";

                    Config.Touch();
                    RedirectWithMessage(resourceKey);
                    return;
                }

                //display the problem
                BindLicenseGrid();
                // The backing field is passed by ref so GetFriendlyError sees the state that
                // ParseKey left on it, such as Status, Expired and ServiceExceeded.
                string msg = GetFriendlyError(key, ref _currentLicense);
                SetMessage(msg);                                                          
            }
            catch (Exception ex)
            {
                string msg = GetSharedString("Error.Unknown.Activation");
                SetMessage(msg, ex);                
            }
        }

        #endregion

        #region - Form controls event handlers

        private void chkTrialLicense_CheckedChanged(object sender, EventArgs e)
        {
            // A trial request has no account: the account panel is hidden, the invoice is set to
            // TRIAL and the type is forced to production.
            if (chkTrialLicense.Checked)
            {
                divAccount.Visible = false;
                txtAccount.Text = "";
                txtInvoice.Text = "TRIAL";
                lstLicenseType.SelectedValue = GetString("LicenseType.Production");
            }
            else
            {
                // InitLicenseForm refills account and invoice from the current license, replacing
                // the TRIAL value, before the account panel is shown again.
                InitLicenseForm();                
                divAccount.Visible = true;
            }
        }

        #endregion
                                                                                                      

        #region - Utility methods

        /// <summary>
        /// Help text for the module: the ControlHelp resource with [LicenseUrl] and
        /// [DotNetNukeEdition] replaced, where an empty edition description falls back to
        /// DotNetNuke.
        /// </summary>
        public string GetControlHelp()
        {
            string url = this.GetLicxListUrl();
            if (string.IsNullOrEmpty(url))
            {
                url = "";
            }
            string edition = DotNetNukeContext.Current.Application.Description;
            if (string.IsNullOrEmpty(edition))
            {
                edition = "DotNetNuke";
            }
            string str = GetString("ControlHelp");
            str = str.Replace("[LicenseUrl]", url);
            str = str.Replace("[DotNetNukeEdition]", edition);
            return str;
        }

        /// <summary>
        /// Returns the URL for the license list
        /// </summary>
        /// <returns></returns>
        /// <remarks></remarks>
        public string GetLicxListUrl()
        {
                // Like the other URL getters this goes through GetSharedString, so a missing
                // resource yields the key name rather than an empty string.
                return GetSharedString("WebLicenseList.url");                
        }

        public string GetLicxRequestUrl()
        {
            return GetSharedString("WebLicenseRequest.url");
        }

        /// <summary>
        /// Returns the URL for the webservice
        /// </summary>
        /// <returns></returns>
        /// <remarks></remarks>
        public string GetLicxWebServiceUrl()
        {
            return GetSharedString("WebService.url");                
        }

        /// <summary>
        /// Gets the localized string.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns></returns>
        /// <remarks></remarks>
        public string GetString(string key)
        {
            // Looks the key up in this control's local resource file; a missing value or a lookup
            // exception yields the key itself, e.g. GetString("Account.Required") returns
            // "Account.Required" when the resource is absent.
            try
            {
                //get the localized string
             string lstr = Localization.GetString(key, LocalResourceFile);
                //if we didn't get one use the key
             if (string.IsNullOrEmpty(lstr))
                {
                    lstr = key;
                }
             return lstr;
            }
            catch (Exception ex)
            {
                //log the error and return key
                Exceptions.LogException(ex);
                return key;
            }
        }

        public string GetSharedString(string key)
        {
            // Shared strings come from one fixed resource file of the module, separate from the
            // control's local file; the same fallback to the key applies.
            string sharedResourceFile = "DesktopModules/DrameTra/LicenseActivation/App_LocalResources/SharedResources";
            try
            {
                //get the localized string
                string lstr = Localization.GetString(key, sharedResourceFile);
                //if we didn't get one use the key
                if (string.IsNullOrEmpty(lstr))
                {
                    lstr = key;
                }
                return lstr;
            }
            catch (Exception ex)
            {
                //log the error and return key
                Exceptions.LogException(ex);
                return key;
            }
        }

        public string TryStringFormat(string str, params object[] args)
        {
            try
            {
                // Any format error returns the template unchanged, e.g. "{0} of {1}" with one
                // argument throws and the raw text is returned.
                return String.Format(str, args);
            }
            catch (Exception)
            {
                return str;
            }
        }

        private string AliasString
        {
            get
            {
                try
                {
                    //default portal first
                    if (string.IsNullOrEmpty(_aliasString))
                    {
                        string strAlias = "";
                        var objPortalAliasController = new PortalAliasController();
                        PortalAliasCollection aliases = objPortalAliasController.GetPortalAliases();
                        foreach (PortalAliasInfo objPortalAliasInfo in aliases.Values)
                        {
                            // Aliases containing localhost in any casing are left out of the list
                            // sent to the server.
                            if (!objPortalAliasInfo.HTTPAlias.ToLower().Contains("localhost"))
                            {
                                if (!string.IsNullOrEmpty(_aliasString))
                                {
                                    _aliasString += ",";
                                }

                                // Equals signs and commas are stripped because they separate ID
                                // from alias and one pair from the next, e.g. portal 0 with
                                // a.example.com and portal 1 with b.example.com give
                                // 0=a.example.com,1=b.example.com.
                                strAlias = objPortalAliasInfo.HTTPAlias.Replace("=", "");
                                strAlias = strAlias.Replace(",", "");
                                _aliasString += objPortalAliasInfo.PortalID + "=" + strAlias;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An exception part way through leaves whatever pairs were already appended in
                    // the cache.
                    Exceptions.LogException(ex);
                }
                return _aliasString;
            }
        }

        /// <summary>
        /// Binds grid.
        /// </summary>
        /// <remarks></remarks>
        private void BindLicenseGrid()
        {
            //make sure that the license list is fresh
            LicenseManager.Instance.ClearLicenseList();
            // Rebind raises NeedDataSource, which reads the list only after the line above cleared
            // it.
            dgLicense.Rebind();

            // Shows the grid and hides the tab container and the manual panel, the reverse of
            // DisplayTab.
            dorvatorLicenseList.Visible = true;
            licxTabs.Visible = false;
            manualtab.Visible = false;

            //we can't add a new up to one production license can be added, and one per machine
            //butbut if we are hacking the registry then there can be more than one
            cmdAddLicense.Enabled = GetLicenseNeeded();
        }

        /// <summary>
        /// Binds the servers.
        /// </summary>
        /// <remarks></remarks>
        private void BindServers()
        {
            // Both lists are rebuilt in the same order with ServerID as value, so a server in
            // lstServers and its IIS application name in lstServerAppNames share a value;
            // InitLicenseForm relies on that to match them.
            LblSelectedServerAppName.InnerHtml = "";
            lstServerAppNames.ClearSelection();
            lstServerAppNames.Items.Clear();

            lstServers.ClearSelection();
            lstServers.Items.Clear();
            foreach (ServerInfo server in Servers.Values)
            {
                lstServers.Items.Add(new ListItem(server.ServerName, server.ServerID.ToString()));
                lstServerAppNames.Items.Add(new ListItem(server.IISAppName, server.ServerID.ToString()));
            }
            lstServers.ToolTip = GetString("HostServerList.ToolTip");
        }

        /// <summary>
        /// Binds the license types.
        /// </summary>
        private void BindLicenseTypes()
        {
            lstLicenseType.ClearSelection();
            lstLicenseType.Items.Clear();
            // Items use the localized text as both text and value, which is why selection and
            // comparison elsewhere go through GetString.
            lstLicenseType.Items.Add(GetString("LicenseType.Production"));
            lstLicenseType.Items.Add(GetString("LicenseType.Development"));

        }

        /// <summary>
        /// Displays at the correct tab.
        /// </summary>
        /// <param name="tab">The tab.</param>
        /// <remarks></remarks>
        private void DisplayTab(Control tab)
        {
            //show the tabs
            licxTabs.Visible = true;
            // Each panel is compared with the requested one, so at most one stays visible; a
            // control that is none of the four hides them all.
            dorvatorLicenseList.Visible = false;
            onlinetab.Visible = onlinetab.Equals(tab);
            manualtab.Visible = manualtab.Equals(tab);
            extendtab.Visible = extendtab.Equals(tab);
            activatetab.Visible = activatetab.Equals(tab);
        }

        /// <summary>
        /// Gets the name of the host.
        /// </summary>
        /// <returns></returns>
        /// <remarks></remarks>
        private static string GetHostName()
        {
            // Machine name from DNS, used as the default server to select and sent with
            // deactivation and extension requests.
            return Dns.GetHostName();
        }

        /// <summary>
        /// Gets a value indicating whether a license is needed.
        /// </summary>
        /// <returns>
        /// 	<c>true</c> if [license needed]; otherwise, <c>false</c>.
        /// </returns>
        /// <remarks>
        /// </remarks>
        private bool GetLicenseNeeded()
        {
            // Adding is allowed when this server lacks a valid license, when running in a web
            // farm, or when more than one server is registered, e.g. two entries in Servers enable
            // it even if the current server is licensed.
            return (!LicenseManager.Instance.ServerHasValidLicense() || (InWebFarm()) || (Servers.Count > 1));
        }

        /// <summary>
        /// Gets the status of the license.
        /// </summary>
        /// <returns></returns>
        protected string GetLicenseStatus(License licx)
        {
            // Activated licenses show their environment name, others the localized not-active
            // text.
            return
                    Convert.ToString(licx.Activated ? licx.Environment.ToString() : GetString("LicenseNotActive.Text"));
        }

        private string GetInstallationDate()
        {
            // A missing setting gives an empty string in the extension mail.
            var installDateStr = ConfigurationManager.AppSettings["InstallationDate"];
            return installDateStr ?? "";
        }

        private string GetNumberOfDaysInTrial()
        {
            var trialDays = "";
            
            var application = DotNetNukeContext.Current.Application;
            // The trial day count is only available from a ProApplication; other application types
            // give an empty string.
            var proApp = application as ProApplication;
            if (proApp != null)
            {
                trialDays = Convert.ToString(proApp.TrialDays);
            }
            return trialDays;
        }
        /// <summary>
        /// Initializes the license form.
        /// </summary>
        /// <remarks></remarks>
        private void InitLicenseForm()
        {
            //New License

            //first we need to get the Servers
            BindServers();
            //and the license types
            BindLicenseTypes();            

            // Both lists were rebuilt just above, so the selections below apply to fresh items.
            string hostName;

            //see if we have a license to add
            if (CurrentLicense != null)
            {
                txtAccount.Text = CurrentLicense.Email;
                txtInvoice.Text = CurrentLicense.Invoice;

                hostName = CurrentLicense.HostName;

                //if the license has not been saved yet or if its never been saved
                //then its a new license, so auto select. 
                //We also must select the correct license type. hack attack!

                if ((CurrentLicense.LicenseID < 1) && (Request.Url.Host.ToLower() == "localhost") ||
                     CurrentLicense.Environment == LicenseType.Development)
                {
                    // The condition groups as (unsaved and browsed via localhost) or environment
                    // Development: an unsaved license on localhost, or any license already of
                    // development type, selects Development, while e.g. ID 0 on a public host with
                    // production type selects Production.
                    lstLicenseType.SelectedValue = GetString("LicenseType.Development");
                }
                else
                {
                    lstLicenseType.SelectedValue = GetString("LicenseType.Production");
                }
            }
            else
            {
                txtAccount.Text = string.Empty;
                txtInvoice.Text = string.Empty;

                // With no license the machine name is the default server and the request host
                // alone picks the type.
                hostName = GetHostName();
                lstLicenseType.SelectedValue = GetString(Request.Url.Host.ToLower() == "localhost"
                    ? "LicenseType.Development"
                    : "LicenseType.Production");
            }

            // Covers a license whose stored host name is empty.
            if (string.IsNullOrEmpty(hostName))
            {
                hostName = GetHostName();
            }

             // The server is matched by its display text, then the app-name item is found through
             // the shared ServerID value and its text put in the label; if the host name matches
             // no server, the machine name is tried next, and if that fails too nothing is
             // selected.
             var selectedServer = lstServers.Items.FindByText(hostName);
             if (selectedServer != null)
             {
                 lstServers.ClearSelection();
                 selectedServer.Selected = true;

                 selectedServer = lstServerAppNames.Items.FindByValue(selectedServer.Value);
                 if (selectedServer != null)
                 {
                     lstServerAppNames.ClearSelection();
                     selectedServer.Selected = true;
                     LblSelectedServerAppName.InnerText = selectedServer.Text;
                 }
             }
             else
             {
                 selectedServer = lstServers.Items.FindByText(GetHostName());
                 if (selectedServer != null)
                 {
                     lstServers.ClearSelection();
                     selectedServer.Selected = true;

                     selectedServer = lstServerAppNames.Items.FindByValue(selectedServer.Value);
                     if (selectedServer != null)
                     {
                         lstServerAppNames.ClearSelection();
                         selectedServer.Selected = true;
                         LblSelectedServerAppName.InnerText = selectedServer.Text;
                     }
                 }
             }
            
        }

        /// <summary>
        /// Determines whether [is in web farm].
        /// </summary>
        /// <returns></returns>
        /// <remarks></remarks>
        private static bool InWebFarm()
        {
            // TryParse sets the field to false when the setting is missing or not a boolean; the
            // caching provider can still report a farm.
            bool.TryParse(ConfigurationManager.AppSettings["EnableWebFarmSupport"], out _webfarm);
            return (_webfarm || CachingProvider.Instance().IsWebFarm());
        }


        /// <summary>
        /// Registers the script.
        /// </summary>
        /// <param name="scriptName">Name of the script.</param>
        /// <remarks></remarks>
        private void RegisterScript(string scriptName)
        {
            // Builds a script tag with the resolved module path and adds it to Page.Header, which
            // is null unless the page has a server-side head element.
            string strInclude = "<script type=\"text/javascript\" src=\"{0}\" ></script>";
            LiteralControl scriptCtrl = new LiteralControl();
            scriptCtrl.Text = string.Format(strInclude,
                                            ResolveUrl("~/DesktopModules/DrameTra/LicenseActivation/js/" + scriptName));

            this.Page.Header.Controls.Add(scriptCtrl);
        }
       
        private bool UpdateLicenseKey(string key)
        {
            // Starts true and is cleared on any failure; messages are set here, so the caller only
            // decides whether to redirect.
            bool updated = true;

            try
            {
                //Get a copy of the existing config file
                var sBackupDirName = "\\Config\\Backup_" + DateTime.Now.Year + DateTime.Now.Month + DateTime.Now.Day +
                                  DateTime.Now.Hour + DateTime.Now.Minute + "\\";

                // The current configuration is loaded once and saved to a time-stamped backup
                // folder before the trial key is added; a failed backup is only logged and the
                // update continues.
                var objDoc = Config.Load();
                try
                {
                    Config.BackupConfig();                    
                    Config.Save(objDoc, sBackupDirName + "web_.config");
                }
                catch (Exception ex1)
                {
                    Exceptions.LogException(ex1);                    
                }

                 //then add it
                objDoc = Config.AddAppSetting(objDoc, "TrialLicense", key);
                      

                // A non-empty return from Save is treated as failure: it is wrapped in an
                // exception and logged, and the trial error is shown.
                var saveStatus = Config.Save(objDoc);
                if (!string.IsNullOrEmpty(saveStatus))
                {
                    updated = false;
                    string msg = GetSharedString("Error.TrialActivation");
                    SetMessage(msg);
                    var ex = new Exception(saveStatus);
                    Exceptions.LogException(ex);
                }
            }
            catch (Exception ex)
            {
                updated = false;
                string msg = GetSharedString("Error.TrialActivation");
                SetMessage(msg, ex);
            }
            
            return updated;
        }

        #endregion

        #region - Web service controls
        private bool LicenseServerRequest(License lic, string strCall)
        {
            // Overload for calls that do not need the deactivation reply text; the dummy receives
            // it.
            String strDummy = "";
            return LicenseServerRequest(lic, strCall, ref strDummy);
        }

        private bool LicenseServerRequest(License lic, string strCall, ref string deactivateInfo)
        {
            bool bRtn = false;

            string strReturn = "";

            // Saved trial and development licenses are not sent to the server: deactivation
            // reports success so the local record can be removed, and every other call returns
            // false, which also disables renewal for them in EnableRenew.
            if (lic.LicenseID > 0)
            {
                if (lic.Environment == LicenseType.Trial || lic.Environment == LicenseType.Development)
                {
                    if (strCall.ToLower() == "deactivate")
                    {
                        //return true so we can delete the local record.
                        return true;
                    }

                    return false;
                }
            }

            // Once a call in this request has failed, no further call is attempted, deactivation
            // included.
            if (_contactServerError)
            {
                return false;
            }
            
            string aliasString = "";
            // Portal aliases are sent only for activation and renewability checks; other calls
            // pass an empty string.
            if (strCall.ToUpper() == "ACTIVATE" || strCall.ToUpper() == "CANRENEW")
            {
                aliasString = AliasString;
            }
            // A new proxy is created for each call and pointed at the URL from the shared
            // resources.
            var objASPServices = new LicenseQuery.LicenseQuery();
            objASPServices.Url = GetLicxWebServiceUrl();
            if (string.IsNullOrEmpty(objASPServices.Url))
            {                
                string msg = GetSharedString("Error.ServerUrl");
                SetMessage(msg);
                return false;
            }

            // The whole license is sent encrypted, together with a fixed product code and the
            // application SKU.
            String stringKey = lic.ToEncryptedString();
            string sku = DotNetNukeContext.Current.Application.SKU;

            try
            {
                switch (strCall.ToLower())
                {
                    case "activate":
                        strReturn = objASPServices.ActivateNewLicence(stringKey, "DRAMETRA", sku, aliasString);
                        break;
                    case "canrenew":
                        // canrenew is the only call answered with a boolean; strReturn stays
                        // empty.
                        bRtn = objASPServices.CanRenewLicense(stringKey, "DRAMETRA", sku, lic.ServiceEndDate, aliasString);
                        strReturn = "";
                        break;
                    case "renew":
                        strReturn = objASPServices.RenewExistingLicence(stringKey, "DRAMETRA", sku);
                        break;
                    case "deactivate":
                        strReturn = objASPServices.DeactivateExistingLicence(stringKey, "DRAMETRA", sku, GetHostName());
                        break;
                }
            }
            catch (Exception)
            {
                //soap execption. Allow for server to be deactivated
                _contactServerError = true;                
                // The error resource key is built from the call name, e.g. Renew gives
                // Error.ContactServer.renew.
                string msg = GetSharedString("Error.ContactServer."+strCall.ToLower());
                SetMessage(msg);
                bRtn = false;
            }

            // After a failed call only deactivation reports success, so the local record can still
            // be removed while the server is unreachable.
            if (_contactServerError)
            {
                if (strCall.ToLower() == "deactivate")
                {
                    return true;
                }
                return false;
            }


            if (strCall.ToLower() == "canrenew")
            {
                return bRtn;
            }

            // The deactivation reply is passed back raw for the caller to inspect, and the call
            // counts as a success whatever its content.
            if (strCall.ToLower() == "deactivate")
            {
                deactivateInfo = strReturn;
                bRtn = true;
            }
            else
            {
                //parse the result
                lic.ParseKey(strReturn);
                // Activate and renew replies are parsed into the caller's License object, so a
                // valid reply leaves it ready to save; an invalid one becomes a message from its
                // error code or the license status.
                bRtn = lic.IsValid;

                if (!lic.IsValid)
                {
                    //write error status for customer
                    var friendlyError = GetFriendlyError(strReturn, ref lic);
                    SetMessage(friendlyError);
                }
            }
            return bRtn;
            
        }
        #endregion

        /// <summary>
        /// Takes a bound data item: anything that is not a License disables renewal, otherwise the
        /// server's canrenew answer is returned; after one failed server call in the request, later
        /// items return false without a call.
        /// </summary>
        protected bool EnableRenew(Object dataItem)
        {
            try
            {
                License oLic = dataItem as License;
                if (oLic == null)
                {
                    return false;
                }
                return LicenseServerRequest(oLic, "canrenew");                
            }
            catch (Exception ex)
            {
                var msg = GetSharedString("Error.Unknown");
                SetMessage(msg, ex);
                return false;
            }
        }
        
        /// <summary>
        /// Shows a red error message on the module; empty text is ignored.
        /// </summary>
        private void SetMessage(string msg)
        {
            if (!string.IsNullOrEmpty(msg))
            {
                DotNetNuke.UI.Skins.Skin.AddModuleMessage(this, msg, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
            }
        }
        /// <summary>
        /// Logs the exception and appends its message to the shown text.
        /// </summary>
        private void SetMessage(string msg, Exception exceptionToLog)
        {
            if (exceptionToLog != null)
            {
                Exceptions.LogException(exceptionToLog);
                msg += " Error: " + exceptionToLog.Message;
            }
            SetMessage(msg);                  
        }
        private void RedirectWithMessage(string resourceKey)
        {           
            // The key, not the text, is stored so the message is localized when shown;
            // Response.Redirect is called with endResponse false, so execution returns to the
            // caller, and callers do no further work after it.
            SetShowStatusAfterRedirect(resourceKey);
            //The Url with a querystring so it flags the ASCX run this logic, and show the message
            Response.Redirect(Globals.NavigateURL(TabId, "", "ShowMsg=true"), false);
        }

        private void ShowMessageAfterRedirect()
        {
            // Only a request carrying ShowMsg, as produced by RedirectWithMessage, looks for a
            // stored key; reading removes it, so a reload of the same URL shows nothing.
            var showMsg = Request.QueryString["ShowMsg"];
            if (!string.IsNullOrEmpty(showMsg))
            {
                //Check if the current message is still valid or its been more than 5 min
                var msgKey = GetStatusMsgAfterRedirect();
                if (!string.IsNullOrEmpty(msgKey))
                {
                    var msg = GetSharedString(msgKey);
                    if (!string.IsNullOrEmpty(msg))
                    {
                        DotNetNuke.UI.Skins.Skin.AddModuleMessage(this, msg, DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.GreenSuccess);
                    }
                }
            }
        }
        private string GetFriendlyError(string results, ref License lic)
        {
            string msg;
            //parse the license arguments
            bool isError = results.StartsWith("[ERROR]");
            // Example: "[ERROR][ACT2][x]" is trimmed to "ERROR][ACT2][x", loses its remaining open
            // brackets to give "ERROR]ACT2]x", and splits into ERROR, ACT2 and x, so args[1]
            // selects the resource Error.ACT2.Text; any other part count falls through to the
            // status checks.
            if (isError)
            {
                var strData = results.Trim(' ', '[', ']').Replace("[", "");
                var args = strData.Split(']');
                DateTime dateResult;
                if (args.Length == 3)
                {
                    msg = GetSharedString(string.Format("Error.{0}.Text", args[1]));
                    switch (args[1])
                    {
                        case "ACT1":
                            msg = TryStringFormat(msg, GetLicxListUrl());
                            break;
                        case "ACT2":
                            msg = TryStringFormat(msg, lic.Invoice);
                            break;
                        case "ACT4":
                            msg = TryStringFormat(msg, lic.Invoice);
                            break;
                        case "ACT6":
                            // An unparseable date leaves MinValue, which is shown as unknown.
                            DateTime.TryParse(args[2], out dateResult);
                            if (dateResult == DateTime.MinValue)
                            {
                                msg = TryStringFormat(msg, "unknown");
                            }
                            else
                            {
                                msg = TryStringFormat(msg, dateResult);
                            }
                            break;
                    }
                    if (string.IsNullOrEmpty(msg))
                    {
                        msg = GetSharedString("Error.Unknown") + args[2];
                    }
                    return msg;
                }
            }
            // Without a three-part error reply the message follows the license state: the two
            // known parse failures are appended to the unknown-error text; otherwise an expired
            // license names the service end date and list URL, and an exceeded service period
            // reuses the ACT6 text with the end date.
            if (lic.Status == "Expiry date could not be parsed")
            {
                msg = GetSharedString("Error.Unknown") + lic.Status;
            }
            else if (lic.Status == "Service date could not be parsed")
            {
                msg = GetSharedString("Error.Unknown") + lic.Status;
            }
            else
            {
                if (lic.Expired)
                {
                    msg = GetSharedString("Error.ExpiredLicense");
                    if (!string.IsNullOrEmpty(msg))
                    {
                        msg = TryStringFormat(msg, lic.ServiceEndDate, GetLicxListUrl());
                    }
                    return msg;
                }
                if (lic.ServiceExceeded)
                {
                    msg = GetSharedString("Error.ACT6.Text");
                    if (!string.IsNullOrEmpty(msg))
                    {
                        msg = TryStringFormat(msg, lic.ServiceEndDate);
                    }
                    return msg;
                }
                msg = GetSharedString("Error.Unknown");
            }

            return msg;
        }

        /// <summary>
        /// Set the message in the user's profile that will be used after the resdirect (done after a save/updated)
        /// </summary>
        /// <param name="key"></param>
        private static void SetShowStatusAfterRedirect(string key)
        {
            try
            {                                
                // Stores the resource key and the UTC time; any failure is swallowed so the
                // redirect still happens.
                Personalization.SetProfile(PersonalizeNamingContainer, PersonalizeStatusMessage, key);
                Personalization.SetProfile(PersonalizeNamingContainer, PersonalizeStatusMessageDateTime, DateTime.Now.ToUniversalTime());
            }
            catch (Exception)
            {           
            }
        }
        /// <summary>
        /// Get the message from the profile set in SetShowStatusAfterRedirect
        /// </summary>
        /// <returns></returns>
        private static string GetStatusMsgAfterRedirect()
        {
            string msg = "";
            try
            {
                // The stored key is returned only if it is at most five minutes old, e.g. stored
                // at 10:00 UTC and read at 10:06 UTC gives an empty string.
                msg =  Personalization.GetProfile(PersonalizeNamingContainer, PersonalizeStatusMessage) as string;
                if (msg != null)
                {
                    var msgDateTime = Personalization.GetProfile(PersonalizeNamingContainer, PersonalizeStatusMessageDateTime);
                    var savedTime = DateTime.Parse(msgDateTime.ToString());
                    //If the message is more than 5 Min old it expires.
                    if (DateTime.Now.ToUniversalTime() > savedTime.AddMinutes(5))
                    {
                        msg = "";
                    }
                }
            }
            catch (Exception)            
            {                
            }
            try
            {
                // Both entries are removed on every read, expired or not, so a message is shown at
                // most once.
                Personalization.RemoveProfile(PersonalizeNamingContainer, PersonalizeStatusMessage);
                Personalization.RemoveProfile(PersonalizeNamingContainer, PersonalizeStatusMessageDateTime);
            }
            catch (Exception)
            {                
            }
            return msg;
            
        }


        private bool ValidateDuplicateMachineLicenseType(string hostName, string iisAppName, bool isDevLicense)
        {
            //We don't want to do it for now
            //Always returns true.
            return true;
        }

    }
}
