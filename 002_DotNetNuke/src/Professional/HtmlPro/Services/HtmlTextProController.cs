/*
 * Web API controller for editing HTML modules. Save stores posted HTML for the requesting module
 * through HtmlTextController, and MakeMaster moves the module's content item to the current tab.
 * CreateNewModule adds an HTML Pro module to the active page and saves its first content, while
 * UpdateModuleContent appends HTML to a module's latest version. All four actions are POST with an
 * anti-forgery token and turn any exception into a 500 response; Save and MakeMaster require
 * module edit access, and the other two use the content-editor attribute.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Content;
using DotNetNuke.Entities.Content.Workflow;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Definitions;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Framework;
using DotNetNuke.Instrumentation;
using DotNetNuke.Modules.HtmlPro;
using DotNetNuke.Professional.HtmlPro.Components;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Web.Api;
using Evoq.Content.Library.Services.Attributes;

namespace DotNetNuke.Professional.HtmlPro.Services
{
    public class HtmlTextProController : DorvatorApiController
    {
        /// <summary>
        /// CreateNewModule uses this friendly name to find the desktop module definition.
        /// </summary>
        public const string DesktopModuleFriendlyName = "HTML Pro";

        /// <summary>
        /// Log entries are written under HtmlTextController's type, not this class.
        /// </summary>
        private static readonly ILog Logger = LoggerSource.Instance.GetLogger(typeof(HtmlTextController));

        [HttpPost]
        [ValidateAntiForgeryToken]
        [SupportedModules("DORVATOR_HTML")]
        [DorvatorModuleAuthorize(AccessLevel = SecurityAccessLevel.Edit)]
        public HttpResponseMessage Save(HtmlTextDto postData)
        {
            try
            {
                // Normalizing here means HasChangedContent and SaveHtmlContent never receive null.
                if (postData.HtmlText == null)
                {
                    postData.HtmlText = string.Empty; // We allow empty html editors.
                }

                var controller = new HtmlTextController();
                int portalId = PortalSettings.PortalId;
                int tabId = Request.FindTabId();
                int moduleId = Request.FindModuleId();
                // Unchanged HTML skips the save and answers with success = false, so the client
                // can tell that nothing was stored.
                if (!controller.HasChangedContent(moduleId, postData.HtmlText))
                {
                    return Request.CreateResponse(HttpStatusCode.OK, new { success = false });
                }

                ModuleInfo moduleRow = ModuleController.Instance.GetModule(moduleId, tabId, true);

                // This is read before saving because it decides what the client is told below.
                bool isPageUnderChangeControl = TabChangeSettings.Instance.IsChangeControlEnabled(portalId, tabId);

                // Latest content before the save; its ItemID is compared with the saved record's
                // ItemID.
                HtmlTextInfo beforeChangeHtmlTextInfo = controller.GetLatestHTMLContent(moduleId);
                HtmlTextInfo newHtmlTextInfo = controller.SaveHtmlContent(CreateHtmlTextFromData(moduleId, postData), moduleRow);
                // Without change control the result is always true. Under change control it is
                // true only when the save produced a different ItemID: before 12 and after 13
                // gives true, while 12 and 12 gives false.
                var showMessage = !isPageUnderChangeControl || (beforeChangeHtmlTextInfo.ItemID != newHtmlTextInfo.ItemID);
                return Request.CreateResponse(HttpStatusCode.OK, new { success = showMessage });
            }
            catch (Exception exc)
            {
                // The error is logged, then returned as a 500 response that carries the exception.
                Logger.Error(exc);
                return Request.CreateErrorResponse(HttpStatusCode.InternalServerError, exc);
            }
        }

        [HttpPost]
        [ValidateAntiForgeryToken]
        [SupportedModules("DORVATOR_HTML")]
        [DorvatorModuleAuthorize(AccessLevel = SecurityAccessLevel.Edit)]
        public HttpResponseMessage MakeMaster()
        {
            try
            {
                // Loads the content item behind this module and sets its TabID to the tab the
                // request came from.
                var contentController = new ContentController();
                int tabId = Request.FindTabId();
                var tabmodule = Request.FindModuleInfo();
                var contentItem = contentController.GetContentItem(tabmodule.ContentItemId);
                contentItem.TabID = tabId;
                contentController.UpdateContentItem(contentItem);

                return Request.CreateResponse(HttpStatusCode.OK, new { success = "success" });
            }
            catch (Exception exc)
            {
                // The exception is returned as a 500 response.
                return Request.CreateErrorResponse(HttpStatusCode.InternalServerError, exc);
            }
        }

        [HttpPost]
        [ValidateAntiForgeryToken]
        [DorvatorContentEditor]
        public HttpResponseMessage CreateNewModule(UpdateModuleDto moduleDto)
        {
            try
            {

                // Starts as Null.NullInteger and is filled from the added module's ID after
                // AddModule.
                var newModuleId = Null.NullInteger;
                // Resolves HTML Pro and takes the first of its module definitions for the new
                // module.
                var htmlModule = DesktopModuleController.GetDesktopModuleByFriendlyName(DesktopModuleFriendlyName);
                var htmlModuleId = htmlModule.DesktopModuleID;
                var htmlModuleDefId = ModuleDefinitionController.GetModuleDefinitionsByDesktopModuleID(htmlModuleId).Values.First();

                var newModule = new ModuleInfo();
                newModule.Initialize(this.PortalSettings.PortalId);
                newModule.PortalID = this.PortalSettings.PortalId;

                newModule.TabID = this.PortalSettings.ActiveTab.TabID;
                newModule.ModuleOrder = Null.NullInteger;
                newModule.ModuleTitle = string.Empty;
                newModule.PaneName = moduleDto.PaneName;
                newModule.ModuleDefID = htmlModuleDefId.ModuleDefID;

                // The definition's default cache time is used only when it is positive. A default
                // module on the portal's default tab overrides it when that module can be loaded:
                // a definition value of 1200 with a default module at 60 gives 60. A definition
                // value of 0 leaves whatever Initialize set.
                if (htmlModuleDefId.DefaultCacheTime > 0)
                {
                    newModule.CacheTime = htmlModuleDefId.DefaultCacheTime;
                    if (PortalSettings.DefaultModuleId > Null.NullInteger && PortalSettings.DefaultTabId > Null.NullInteger)
                    {
                        ModuleInfo defaultModule = ModuleController.Instance.GetModule(PortalSettings.DefaultModuleId, PortalSettings.DefaultTabId, true);
                        if (defaultModule != null)
                        {
                            newModule.CacheTime = defaultModule.CacheTime;
                        }
                    }
                }

                // Initial permissions for the target tab are set before the module is added.
                ModuleController.Instance.InitialModulePermission(newModule, newModule.TabID, 0);

                // With content localization on, the module takes its tab's culture code, or the
                // portal's default locale when the tab can't be loaded; otherwise the culture code
                // is Null.NullString.
                if (this.PortalSettings.ContentLocalizationEnabled)
                {
                    Locale defaultLocale = LocaleController.Instance.GetDefaultLocale(this.PortalSettings.PortalId);
                    TabInfo localizedParentTab = TabController.Instance.GetTab(newModule.TabID, this.PortalSettings.PortalId, false);
                    newModule.CultureCode = localizedParentTab != null ? localizedParentTab.CultureCode : defaultLocale.Code;
                }
                else
                {
                    newModule.CultureCode = Null.NullString;
                }

                newModule.AllTabs = false;
                newModule.Alignment = string.Empty;

                ModuleController.Instance.AddModule(newModule);

                // newModuleId still holds Null.NullInteger here, so it takes the ID that AddModule
                // set on newModule.
                if (newModuleId == Null.NullInteger)
                {
                    newModuleId = newModule.ModuleID;
                }
                // ItemID Null.NullInteger marks a record that is not yet stored.
                var htmlText = new HtmlTextInfo
                {
                    ItemID = Null.NullInteger,
                    ModuleID = newModuleId,
                    Content = moduleDto.Content
                };
                var htmlTextController = new HtmlTextController();
                htmlTextController.SaveHtmlContent(htmlText, newModule);

                // The client gets the new module's ID.
                return Request.CreateResponse(HttpStatusCode.OK, new { moduleId = newModuleId });

            }
            catch (Exception exc)
            {
                Exceptions.LogException(exc);
                // Only the exception message goes back to the client; the full exception is
                // logged.
                return Request.CreateResponse(HttpStatusCode.InternalServerError, new { result = exc.Message });
            }
        }

        [HttpPost]
        [ValidateAntiForgeryToken]
        [DorvatorContentEditor]
        public HttpResponseMessage UpdateModuleContent(UpdateModuleDto moduleDto)
        {
            try
            {
                // Null becomes empty, so the concatenation below appends nothing.
                if (moduleDto.Content == null)
                {
                    moduleDto.Content = string.Empty;
                }

                // Starts from the latest version, published or not. A module with no versions gets
                // a new unsaved record.
                var existingModuleContent = VersionController.Instance.GetLatestVersion(moduleDto.ModuleId) ??
                           new HtmlTextInfo { ItemID = Null.NullInteger, ModuleID = moduleDto.ModuleId };

                var htmlContent = existingModuleContent;
                // The module is looked up on the active tab.
                var module = ModuleController.Instance.GetModule(moduleDto.ModuleId, this.PortalSettings.ActiveTab.TabID, true);

                // Appends instead of replacing: "<p>A</p>" plus "<p>B</p>" gives
                // "<p>A</p><p>B</p>". On a new record Content is null, and C# null concatenation
                // yields just the posted HTML.
                htmlContent.Content = htmlContent.Content + moduleDto.Content;

                var htmlTextController = new HtmlTextController();
                htmlTextController.SaveHtmlContent(htmlContent, module);

                return Request.CreateResponse(HttpStatusCode.OK, new { moduleId = moduleDto.ModuleId });

            }
            catch (Exception exc)
            {
                Exceptions.LogException(exc);
                return Request.CreateResponse(HttpStatusCode.InternalServerError, new { result = exc.Message });
            }
        }

        /// <summary>
        /// Holds only the module ID and the posted HTML; all other fields keep their defaults for
        /// SaveHtmlContent.
        /// </summary>
        private HtmlTextInfo CreateHtmlTextFromData(int moduleId, HtmlTextDto postData)
        {
            var htmlText = new HtmlTextInfo
            {
                ModuleID = moduleId,
                Content = postData.HtmlText
            };
            return htmlText;
        }

        /// <summary>
        /// Request body for Save.
        /// </summary>
        public class HtmlTextDto
        {
            public string HtmlText { get; set; }
        }

        /// <summary>
        /// Request body shared by two actions: CreateNewModule reads PaneName and Content, and
        /// UpdateModuleContent reads ModuleId and Content.
        /// </summary>
        public class UpdateModuleDto
        {
            public int ModuleId {get; set; }

            public string PaneName { get; set; }

            public string Content { get; set; }
        }
    }
}
