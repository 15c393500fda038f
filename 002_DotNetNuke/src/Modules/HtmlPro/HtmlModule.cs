/*
 * Renders an HTML module on a page: OnLoad picks which stored version to show and writes it,
 * formatted by HtmlTextController, into lblContent as literal markup. The version chosen depends
 * on whether change control is on for the tab, whether the user is in edit mode, whether the
 * request is a print or pop-up view, and on any version number set through SetModuleVersion before
 * load. In licensed edit-in-place mode it registers the inline editor's scripts, styles and
 * drop-down options; shared modules instead get a warning linking to their master page, or a
 * make-master panel when that page or module is gone. PreRender adds a licence warning for
 * superusers.
 */
using System;
using System.Linq;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;

using DotNetNuke.Application;
using DotNetNuke.Common;
using DotNetNuke.Common.Internal;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Framework;
using DotNetNuke.Instrumentation;
using DotNetNuke.Professional.Application;
using DotNetNuke.Professional.Entities.Modules;
using DotNetNuke.Professional.HtmlPro;
using DotNetNuke.Professional.HtmlPro.Components;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.FileSystem;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using DotNetNuke.Web.Client.ClientResourceManagement;
using DotNetNuke.Web.UI.WebControls;
using Evoq.Common;
using Evoq.Components.InlineEditing;
using System.Web;
using DotNetNuke.Entities.Tabs.TabVersions;


namespace DotNetNuke.Modules.HtmlPro
{
    /// <summary>
    /// This is  the main User Control that renders the HTML/Text Module
    /// </summary>
    public partial class HtmlModule : PortalModuleBase, IActionable, IVersionableControl
    {
        #region Private Variables

        private readonly IVersionController _versionController;
        private readonly IModuleController _moduleController;
        private readonly ITabChangeSettings _tabChangeSettings;
        private readonly IInlineEditor _inlineImageEditor;
        private readonly ITabController _tabController;
        /// <summary>
        /// Null.NullInteger means no specific version was requested; SetModuleVersion overwrites it
        /// and GetHtmlContent then loads that exact version.
        /// </summary>
        private int _version = Null.NullInteger;
        #endregion

        #region Constructors

        /// <summary>
        /// Constructs a new Instance of <see cref="HtmlModule"/>
        /// </summary>
        public HtmlModule()
        {
            // All services are resolved once per control instance through the service locator.
            _versionController = ServiceLocator<IVersionController, VersionController>.Instance;
            _moduleController = ServiceLocator<IModuleController, ModuleController>.Instance;
            _tabChangeSettings = ServiceLocator<ITabChangeSettings, TabChangeSettings>.Instance;
            _inlineImageEditor = ServiceLocator<IInlineEditor, InlineEditor>.Instance;
            _tabController = ServiceLocator<ITabController, TabController>.Instance;
        }

        #endregion

        #region Protected Properties
        protected int MaxFileSize
        {
            get
            {
                // Read from the inline image editor on each access.
                return _inlineImageEditor.GetMaxUploadFileSize();
            }
        }
        protected bool CanUpload
        {
            get
            {
                // True if the user may upload to the module's folders, with no specific folder
                // given, or else to their own user folder.
                return _inlineImageEditor.CanUploadImages(PortalId, TabId, ModuleId, (IFolderInfo)null) ||
                       _inlineImageEditor.CanUploadToUsersFolder(PortalId, TabId, ModuleId, UserInfo);
            }
        }

        protected bool HasValidLicense
        {
            get
            {
                // Only a ProApplication can be licensed, and a trial counts as licensed.
                var proApp = DotNetNukeContext.Current.Application as ProApplication;
                return proApp != null && (proApp.IsTrial || proApp.HasValidLicense);
            }
        }

        #endregion

        #region Event Handlers

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
		    // The platform migration check runs only while the page is in edit mode.
		    if (Globals.IsEditMode())
		        new HtmlTextController().CheckPlatformMigration();
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            try
            {
                // Editor scripts and shared-module warnings are set up before content is loaded,
                // so they still apply when the module has no content and the method returns early.
                bool editInPlace = GetEditInPlace();
                InjectInLineEditorScript(editInPlace);
                InjectSharedModulesMessage();

                HtmlTextInfo htmlContent = GetHtmlContent();  
                // Null or empty content leaves lblContent empty.
                bool emptyContent = htmlContent == null || string.IsNullOrEmpty(htmlContent.Content);
                if (emptyContent)
                {
                    return;
                }

                // Print and pop-up requests are formatted as view mode even for editors.
                bool isViewMode = IsViewMode || IsSpecialPageMode;
                var htmlText = HtmlTextController.FormatHtmlText(ModuleId, htmlContent.Content, Settings, isViewMode);
                lblContent.Controls.Add(new LiteralControl(htmlText));
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            // Only superusers who would edit in place see this, with the application's description
            // filled into the localized text.
            if (!HasValidLicense && GetEditInPlace() && UserInfo.IsSuperUser)
            {
                Skin.AddModuleMessage(
                    this,
                    string.Format(LocalizeString("NotEditableForNoLicense"), DotNetNukeContext.Current.Application.Description),
                    ModuleMessage.ModuleMessageType.RedError);
            }
        }

        #endregion
        #region Private methods
        private bool IsSpecialPageMode
        {
            get
            {
                // Exact, case-sensitive match on "true": for example popUp=True does not count.
                return Request.QueryString["dnnprintmode"] == "true" || Request.QueryString["popUp"] == "true";
            }
        }
        private bool IsViewMode
        {
            get
            {
                // A user with neither view-permission nor edit access to the module is treated as
                // a viewer, as is anyone while the portal is in View mode.
                bool isViewModule = !ModulePermissionController.HasModuleAccess(SecurityAccessLevel.ViewPermissions, Null.NullString, ModuleConfiguration)
                                   && !ModulePermissionController.HasModuleAccess(SecurityAccessLevel.Edit, Null.NullString, ModuleConfiguration);
                return isViewModule || PortalSettings.UserMode == PortalSettings.Mode.View;
            }
        }
        private bool IsEditMode
        {
            get
            {
                // Needs both the portal's Edit user mode and module rights, per IsViewMode.
                return PortalSettings.UserMode == PortalSettings.Mode.Edit && !IsViewMode;
            }
        }
        /// <summary>
        /// injects the warning message for shared module if it does not belong ot the current page
        /// </summary>
        private void InjectSharedModulesMessage()
        {
            // Warnings appear only for shared modules, outside print and pop-up views, in edit
            // mode.
            if (!_moduleController.IsSharedModule(ModuleConfiguration) || IsSpecialPageMode || !IsEditMode)
                return;
            int masterTabId = _moduleController.GetMasterTabId(ModuleConfiguration);
            TabInfo masterTab = _tabController.GetTab(masterTabId, ModuleConfiguration.PortalID);
            // When the master page or the module on it is gone, the make-master panel and its
            // script are offered; otherwise a warning links to the master page.
            if (IsOrphanedModule(masterTab))
            {
                InjectMakeMasterPageResources();
                ShowMakeMasterMessage();
                return;
            }
            ShowModuleDoesNotBelongToPageMessage(masterTabId);
        }

        private bool IsOrphanedModule(TabInfo masterTab)
        {
            // A missing or deleted master tab makes the module orphaned.
            if (masterTab == null || masterTab.IsDeleted)
            {
                return true;
            }

            // Looks up this module among the master tab's modules; a missing or deleted entry also
            // makes it orphaned.
            ModuleInfo masterTabModule = ServiceLocator<ITabModulesController, TabModulesController>.Instance.GetTabModules(masterTab).Cast<ModuleInfo>().SingleOrDefault(m => m.ModuleID == ModuleId);

            if (masterTabModule == null || masterTabModule.IsDeleted)
            {
                return true;
            }

            return false;
        }

        private void InjectMakeMasterPageResources()
        {
            ClientResourceManager.RegisterScript(Page, "~/DesktopModules/HTML/ClientScripts/MakeMasterPage.js");
        }

        private void ShowModuleDoesNotBelongToPageMessage(int masterTabId)
        {
            // This path links to the master page, so the make-master panel is hidden.
            MakeMasterPagePanel.Visible = false;

            // This English text is kept when the master tab cannot be loaded.
            string message = "This module does not belong to the page. Please, move to its master page to change the module";
            TabInfo masterTab = ServiceLocator<ITabController, TabController>.Instance.GetTab(masterTabId, PortalId);

            if (masterTab != null)
            {
                string navigateUrl = string.Empty;
                // Same-portal master pages use the current portal's URL rules; others need that
                // portal's own settings.
                if (masterTab.PortalID == PortalId)
                {
                    navigateUrl = Globals.NavigateURL(masterTabId);
                }
                else
                {
                    int portalId = masterTab.PortalID;
                    // Sorting on IsPrimary descending puts primary aliases first, so a primary
                    // alias is preferred and any other is used when none is primary; with no alias
                    // the link stays empty.
                    PortalAliasInfo portalAlias =
                        ServiceLocator<IPortalAliasController, PortalAliasController>.Instance.GetPortalAliasesByPortalId(portalId).OrderByDescending(a => a.IsPrimary).FirstOrDefault();

                    if (portalAlias != null)
                    {
                        var portalSettings = new PortalSettings(portalId, portalAlias);
                        navigateUrl = Globals.NavigateURL(masterTabId, portalSettings, string.Empty);
                    }
                }

                // The master page URL, possibly empty, is formatted into the localized warning.
                message = string.Format(Localization.GetString("ModuleDoesNotBelongToPageWarning.Text", LocalResourceFile), navigateUrl);
            }

            Skin.AddModuleMessage(this, message, ModuleMessage.ModuleMessageType.YellowWarning);
        }

        private void ShowMakeMasterMessage()
        {
            MakeMasterPagePanel.Visible = true;
            // The module ID is formatted into the localized message.
            var message = string.Format(Localization.GetString("MasterPageNotFound.Text", LocalResourceFile), ModuleId);
            Skin.AddModuleMessage(this, message, ModuleMessage.ModuleMessageType.YellowWarning);
        }
        /// <summary>
        /// adds the editor script into the html
        /// </summary>
            private void InjectInLineEditorScript(bool editInPlace)
        {
            // Visible doubles as the switch for loading editor assets: licensed, edit-in-place,
            // not print or pop-up, and not shared; when hidden, nothing below is registered.
            InLineEditorScript.Visible = HasValidLicense && editInPlace && !IsSpecialPageMode && !_moduleController.IsSharedModule(ModuleConfiguration);
            if (!InLineEditorScript.Visible)
            {
                return;
            }
            
            // Drop-down assets and their startup options are registered before the editor scripts.
            RegisterDropDownResources();

            ClientResourceManager.RegisterStyleSheet(Page, "~/DesktopModules/HTML/Css/editMode.css");

            // register shared javascript resources
            ClientResourceManager.RegisterScript(Page, "~/DesktopModules/DrameTra/EvoqContentLibrary/SharedAssets/Javascripts/dorvator.jquery.notify.js");

            // register module javascript resources
            ClientResourceManager.RegisterScript(Page, "~/DesktopModules/HTML/ClientScripts/advancedmode.js");

            // register third party resources
            ClientScriptsHelper.RegisterRedactorResources(Page);
            ClientScriptsHelper.RegisterInlineEditingResources(Page);

        }


        private void RegisterDropDownResources()
        {
            ClientResourceManager.RegisterStyleSheet(Page, "~/Resources/Shared/Components/DropDownList/dorvator.DropDownList.css");
            ClientResourceManager.RegisterStyleSheet(Page, "~/Resources/Shared/scripts/jquery/dorvator.jScrollBar.css");

            ClientResourceManager.RegisterScript(Page, "~/Resources/Shared/scripts/dorvator.extensions.js");
            ClientResourceManager.RegisterScript(Page, "~/Resources/Shared/scripts/dorvator.jquery.extensions.js");
            ClientResourceManager.RegisterScript(Page, "~/Resources/Shared/scripts/dorvator.DataStructures.js");
            ClientResourceManager.RegisterScript(Page, "~/Resources/Shared/scripts/jquery/jquery.mousewheel.js");
            ClientResourceManager.RegisterScript(Page, "~/Resources/Shared/scripts/jquery/dorvator.jScrollBar.js");
            ClientResourceManager.RegisterScript(Page, "~/Resources/Shared/scripts/TreeView/dorvator.TreeView.js");
            ClientResourceManager.RegisterScript(Page, "~/Resources/Shared/scripts/TreeView/dorvator.DynamicTreeView.js");
            ClientResourceManager.RegisterScript(Page, "~/Resources/Shared/Components/DropDownList/dorvator.DropDownList.js");

            // set gallery dropdown options
            var dorvatorDropDownOpts = new DorvatorDropDownListOptions
            {
                SelectItemDefaultText = Localization.GetString("DropDownList.SelectFolderDefaultText", LocalResourceFile),
                Services = { GetTreeMethod = "ItemListService/GetFolders", GetNodeDescendantsMethod = "ItemListService/GetFolderDescendants", SearchTreeMethod = "ItemListService/SearchFolders", GetTreeWithNodeMethod = "ItemListService/GetTreePathForFolder", SortTreeMethod = "ItemListService/SortFolders", ServiceRoot = "InternalServices" }
            };

            // The folder services receive a permission parameter of READ,ADD.
            dorvatorDropDownOpts.Services.Parameters.Add("permission", "READ,ADD");
            // The first entry uses Null.NullInteger as its key with the localized default text,
            // and the initial selection points at it, so no folder is chosen at start.
            dorvatorDropDownOpts.ItemList.FirstItem =
                new SerializableKeyValuePair<string, string>(Null.NullInteger.ToString(), dorvatorDropDownOpts.SelectItemDefaultText);
            dorvatorDropDownOpts.InitialState = new DorvatorDropDownListState
            {
                SelectedItem = dorvatorDropDownOpts.ItemList.FirstItem
            };

            var jsonDorvatorDropDownOpts = Json.Serialize(dorvatorDropDownOpts);
            // The serialized options become a global redactorDropDownOptions variable in a startup
            // script.
            var registerStartupScript = string.Format("var redactorDropDownOptions = {0};", jsonDorvatorDropDownOpts);

            // With a ScriptManager on the page its API is used, so the script also registers on
            // partial postbacks; otherwise the classic ClientScript API. The fixed key registers
            // it once per control type.
            if (ScriptManager.GetCurrent(Page) != null)
            {
                ScriptManager.RegisterStartupScript(Page, GetType(), "RedactorDropDownOptions",
                                                    registerStartupScript, true);
            }
            else
            {
                Page.ClientScript.RegisterStartupScript(GetType(), "RedactorDropDownOptions",
                                                        registerStartupScript, true);
            }
        }
		

        private HtmlTextInfo GetHtmlContent()
        {
            bool isChangeControlEnabled = _tabChangeSettings.IsChangeControlEnabled(PortalId, TabId);
            
            // With change control off, or when editing outside print and pop-up views, the latest
            // version is shown, drafts included.
            if (!isChangeControlEnabled || (IsEditMode && !IsSpecialPageMode))
            {
                return _versionController.GetLatestVersion(ModuleId);
            }

            ModuleInfo currentModule = _moduleController.GetModule(ModuleId, PortalSettings.ActiveTab.TabID, true);
            // A print or pop-up request with no version set, by a non-viewer on a non-shared
            // module, returns null, so nothing is rendered.
            if (_version == Null.NullInteger && IsSpecialPageMode && !_moduleController.IsSharedModule(currentModule) && !IsViewMode)
            {
                return null;
            }

            // Otherwise a version set via SetModuleVersion wins, else the published one; for
            // example change control on, a plain viewer and _version unset leads to
            // GetPublishedVersion.
            return _version == Null.NullInteger
                           ? _versionController.GetPublishedVersion(ModuleId)
                           : _versionController.GetVersion(ModuleId, _version);
        }

        private bool GetEditInPlace()
        {
            // Edit-in-place needs both an editable module and edit mode.
            if (IsEditable && IsEditMode)
            {
                return true;
            }

            return false;
        }

        #endregion
        #region IActionable Members

        public ModuleActionCollection ModuleActions
        {
            // A new empty collection on each access: the module adds no actions of its own.
            get { return new ModuleActionCollection(); }
        }
        #endregion

        #region IVersionableControl Members

        public void SetModuleVersion(int version)
        {
            // Only stored here; GetHtmlContent reads it in OnLoad, so it must be set before load
            // to change the rendered version.
            _version = version;
        }

        #endregion
    }
}
