/*
 * Backs the edit page for an HTML module. On the first GET it loads the module's latest saved
 * version, or a blank placeholder item when none exists, and fills the text editor with it;
 * localized copies also get a read-only rendering of the default-language module's content. A
 * non-empty action query value skips that setup and only runs a review-permission check. The close
 * link is bound to OnSaveClick, which turns absolute portal URLs into relative ones, saves through
 * HtmlTextController and redirects to ReturnURL. Protected properties expose the editors' client
 * IDs to the page markup.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Content;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Framework;
using DotNetNuke.Framework.JavaScriptLibraries;
using DotNetNuke.Professional.Entities.Modules;
using DotNetNuke.Professional.HtmlPro;
using DotNetNuke.Professional.HtmlPro.Components;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.FileSystem;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.UI.UserControls;
using DotNetNuke.Web.Client.ClientResourceManagement;
using DotNetNuke.Web.UI.WebControls;

namespace DotNetNuke.Modules.HtmlPro
{
    /// -----------------------------------------------------------------------------
    /// <summary>
    /// The EditHtml PortalModuleBase is used to edit the HTML content of a module
    /// </summary>
    /// -----------------------------------------------------------------------------
    public partial class EditHtml : LicensedModuleBase
    {
        #region Private Variables

        /// <summary>
        /// Resolved once per control instance in the constructor through the service locator, and
        /// used to read the latest stored version of the module's content.
        /// </summary>
        private readonly IVersionController _versionController;
        private readonly IModuleController _moduleController;

        /// <summary>
        /// Used here to persist the edited content in OnSaveClick.
        /// </summary>
        private readonly HtmlTextController _htmlTextController = new HtmlTextController();

        #endregion

        #region Constructors

        public EditHtml()
        {
            _versionController = ServiceLocator<IVersionController, VersionController>.Instance;
            _moduleController = ServiceLocator<IModuleController, ModuleController>.Instance;
        }

        #endregion

        #region Protected Properties

        protected string ReturnURL
        {
            get
            {
                // Falls back to the default navigation URL whenever ValidReturnUrl yields null for
                // the ReturnURL request parameter.
                return UrlUtils.ValidReturnUrl(Request.Params["ReturnURL"]) ??
                       Globals.NavigateURL();
            }
        }

        private int ActiveTabId
        {
            get
            {
                return PortalSettings.ActiveTab.TabID;
            }
        }

        protected bool ShowMasterContent
        {
            get
            {
                var module = ServiceLocator<IModuleController, ModuleController>.Instance.GetModule(ModuleId, TabId, false);
                // True only for a translated copy that points at a default-language module, the
                // same test DisplayMasterLanguageContent uses before rendering master content.
                return module.DefaultLanguageModule != null;
            }
        }

        protected string WarningUnSavedChangesText
        {
            get
            {
                return GetLocalizedString("WarningUnSavedChanges.Text");
            }
        }

        protected string ContentEditorId
        {
            get
            {
                string id = "";

                // Searches only the direct children of the rich editor's HTML control for one
                // whose client ID ends with this control's server ID, and gives an empty string
                // when none matches.
                Control txtControl = ((TextEditor)txtContent).RichText.HtmlEditorControl.Controls.Cast<Control>()
                                         .FirstOrDefault(c => c.ClientID.EndsWith(txtContent.ID));

                if (txtControl != null)
                {
                    id = txtControl.ClientID;
                }

                return id;
            }
        }

        protected string BasicContentEditorId
        {
            get
            {
                string id = "";

                var basicTextEditor = ((TextEditor)txtContent).BasicTextEditor;

                // Gives an empty string when the TextEditor has no basic editor instance.
                if (basicTextEditor != null)
                {
                    id = basicTextEditor.ClientID;
                }

                return id;
            }
        }

        protected string RichContentEditorId
        {
            get
            {
                string id = "";

                var richTextEditor = ((TextEditor)txtContent).RichText;

                // Both the rich editor and its inner HTML control are null-checked, so a missing
                // one yields an empty string rather than an exception.
                if (richTextEditor != null && richTextEditor.HtmlEditorControl != null)
                {
                    id = richTextEditor.HtmlEditorControl.ClientID;
                }

                return id;
            }
        }

        #endregion

        #region Event Handlers

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            JavaScript.RequestRegistration("DorvatorPlugins");

            ehContent.Style.Add("margin-top", "20px");

            // Binding close to the save handler means a close postback saves the content and then
            // redirects.
            cmdClose.Click += OnSaveClick;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            try
            {               
                // Keeps the session alive while the editor stays open.
                jQuery.KeepAlive(Page);
                // Editors are filled only on the first request; on postbacks the posted editor
                // text is kept, so OnSaveClick reads what the user typed.
                if (!Page.IsPostBack)
                {
                    HtmlTextInfo htmlTextInfo = GetLatestHTMLContent();

                    var action = Request.QueryString["action"];
                    // Any non-empty action value skips editor setup: an action the user may not
                    // perform redirects to the access-denied page, and otherwise the method simply
                    // returns.
                    if (!string.IsNullOrEmpty(action))
                    {
                        if (!IsValidAction(action, htmlTextInfo))
                        {
                            Response.Redirect(Globals.AccessDeniedURL(), true);
                        }
                        return;
                    }

                    InitializeTextEditors(htmlTextInfo);
                    PrepareClientActionsInLinkButtons();
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }
        #endregion
        #region Private methods
        private void InitializeTextEditors(HtmlTextInfo htmlContent)
        {
            // An ItemID of Null.NullInteger marks the placeholder built by GetLatestHTMLContent,
            // meaning nothing is saved yet, so the localized "AddContent" text is shown instead.
            if (htmlContent.ItemID != Null.NullInteger)
            {
                DisplayContent(htmlContent);
                return;
            }
            DisplayInitialContent();
        }
        private bool IsValidAction(string action, HtmlTextInfo htmlContent)
        {
            // Upper-casing makes the compare case-insensitive, so "submit" in any casing is
            // rejected; every other action also needs REVIEW permission on the item's workflow
            // state.
            var validActions = action.ToUpper();
            return validActions != "SUBMIT" && UserCanReview(htmlContent);
        }
        private void PrepareClientActionsInLinkButtons()
        {
            // With no existing client script the handler ends with "return true" so the postback
            // still happens; otherwise the close hook is prepended and the existing script decides
            // the outcome.
            if (string.IsNullOrEmpty(cmdClose.OnClientClick))
            {
                cmdClose.OnClientClick = "window.dorvator.editHtml.onCloseButtonClick(); return true;";
                return;
            }
            cmdClose.OnClientClick = "window.dorvator.editHtml.onCloseButtonClick();" + cmdClose.OnClientClick;
        }
        /// <summary>
        /// saves the modified content or creates the new content in the database
        /// </summary>
        protected void OnSaveClick(object sender, EventArgs e)
        {
            try
            {
                ModuleInfo module = _moduleController.GetModule(ModuleId, ActiveTabId, true);
                // A module the controller reports as shared is refused before anything is read or
                // written; the exception lands in the catch below and is shown as a red module
                // message.
                if (_moduleController.IsSharedModule(module))
                {
                    throw new InvalidOperationException(Localization.GetExceptionMessage("ModuleDoesNotBelongToPage",
                                                 "This module does not belong to the page. Please, move to its master page to change the module"));
                }

                // Reuses the latest version object, or a fresh item with ItemID Null.NullInteger
                // for first-time content, and replaces only its Content.
                HtmlTextInfo htmlContent = GetLatestHTMLContent();

                // Every HTTP alias of the current portal is passed, so links pointing at any of
                // them can be made relative.
                IEnumerable<string> from = PortalAliasController.Instance.GetPortalAliasesByPortalId(PortalSettings.PortalId).Cast<PortalAliasInfo>().Select(pa => pa.HTTPAlias);

                var htmlText = ((TextEditor)txtContent).Text;
                // The mere presence of the nuru query parameter, with any value, turns off the
                // absolute-to-relative URL rewrite.
                if (Request.QueryString["nuru"] == null)
                {
                    htmlText = HtmlUtils.AbsoluteToRelativeUrls(htmlText, from);
                }
                htmlContent.Content = htmlText;
                _htmlTextController.SaveHtmlContent(htmlContent, module);

            }
            catch (Exception exc)
            {
                // On any failure the error is logged and shown on the page, and the method returns
                // without redirecting, leaving the editor open.
                Exceptions.LogException(exc);

                Skin.AddModuleMessage(Page, "Error occurred: ", exc.Message, ModuleMessage.ModuleMessageType.RedError);
                    return;
            }

            // The redirect sits outside the try so the thread abort raised by ending the response
            // is not caught and reported as an error.
            Response.Redirect(ReturnURL, true);
        }

        #endregion

        #region Private Methods

        private void DisplayMasterLanguageContent()
        {
            ModuleInfo module = ServiceLocator<IModuleController, ModuleController>.Instance.GetModule(ModuleId, TabId, false);
            // Only localized copies have a DefaultLanguageModule; for others the master-content
            // placeholder stays empty.
            if (module.DefaultLanguageModule != null)
            {
                HtmlTextInfo htmlTextInfo = _versionController.GetLatestVersion(module.DefaultLanguageModule.ModuleID);
                if (htmlTextInfo != null)
                {
                    // The master module's latest version is prepared like editor content,
                    // formatted with view mode false, and added as raw markup.
                    placeMasterContent.Controls.Add(new LiteralControl(HtmlTextController.FormatHtmlText(module.DefaultLanguageModule.ModuleID, FormatContent(htmlTextInfo.Content), Settings, false)));
                }
            }
        }

        private void DisplayContent(HtmlTextInfo htmlContent)
        {
            ((TextEditor)txtContent).Text = FormatContent(htmlContent.Content);
            // The master-language preview is shown only when saved content exists, since this is
            // reached only for a real ItemID.
            DisplayMasterLanguageContent();
        }

        private void DisplayInitialContent()
        {
            ((TextEditor)txtContent).Text = GetLocalizedString("AddContent");
        }

        

        /// <summary>
        /// prepares the content for editing
        /// </summary>
        private string FormatContent(string htmlContent)
        {
            // Decoding first lets the path rewrite see real attribute markup; the result is
            // encoded again at the end, so the returned string is HTML-encoded.
            string formattedText = HttpUtility.HtmlDecode(htmlContent);

            // Rewrites relative URLs in src attributes against the portal home directory; the next
            // call does the same for background attributes.
            formattedText = HtmlTextController.ManageRelativePaths(formattedText,
                                                                   PortalSettings.HomeDirectory,
                                                                   "src",
                                                                   PortalId);
            formattedText = HtmlTextController.ManageRelativePaths(formattedText,
                                                                   PortalSettings.HomeDirectory,
                                                                   "background",
                                                                   PortalId);

            return HttpUtility.HtmlEncode(formattedText);
        }


        private string GetLocalizedString(string str)
        {
            string localized = Localization.GetString(str, LocalResourceFile);
            // Falls back to the key itself, so a missing "AddContent" entry shows the literal text
            // AddContent.
            return !string.IsNullOrEmpty(localized) ? localized : str;
        }

        private HtmlTextInfo GetLatestHTMLContent()
        {
            HtmlTextInfo htmlContent = _versionController.GetLatestVersion(ModuleId);
            // No stored version means first-time content: the placeholder carries ItemID
            // Null.NullInteger and this module's ID so a save creates it.
            if (htmlContent == null)
            {
                // Create New Content
                htmlContent = new HtmlTextInfo { ItemID = Null.NullInteger, ModuleID = ModuleId };
            }
            return htmlContent;
        }

        private static bool UserCanReview(HtmlTextInfo htmlContent)
        {
            // Unsaved placeholders are never reviewable; otherwise the user needs REVIEW in the
            // permission set of the item's StateID.
            return htmlContent.ItemID != Null.NullInteger && WorkflowStatePermissionController.HasWorkflowStatePermission(
                WorkflowStatePermissionController.GetWorkflowStatePermissions(htmlContent.StateID), "REVIEW");
        }

        #endregion
    }
}
