/*
 * Manages the HTML module's content: it saves edits as versions through the version controller,
 * formats stored HTML for display, exports and imports it as XML with the portal home path swapped
 * for a token, builds search documents from the published version, and runs upgrade and migration
 * steps. Saving either adds a new version or overwrites the latest one, depending on tab change
 * control and whether the latest version is published. It then notifies every registered authoring
 * hook, and rollback notifies hooks the same way. Export tokenises portal-root links and import
 * detokenises them, so content can move between portals whose home directories differ. Each
 * dependency is resolved in the constructor from the service locator.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.ComponentModel;
using DotNetNuke.Entities.Content;
using DotNetNuke.Entities.Content.Taxonomy;
using DotNetNuke.Entities.Content.Workflow;
using DotNetNuke.Entities.Content.Workflow.Exceptions;
using DotNetNuke.Entities.Controllers;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Definitions;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Entities.Users;
using DotNetNuke.Instrumentation;
using DotNetNuke.Modules.HtmlPro;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Installer;
using DotNetNuke.Services.Installer.Packages;
using DotNetNuke.Services.Localization;
using DotNetNuke.Services.Search.Entities;
using DotNetNuke.Services.Tokens;
using DotNetNuke.Data;
using DotNetNuke.Framework;
using DotNetNuke.Professional.HtmlPro.Components;
using DotNetNuke.Professional.HtmlPro.Components.Integrations;
using Evoq.Common;
using Evoq.Content.Library.Components.Workflow;

namespace DotNetNuke.Professional.HtmlPro
{
    /// <summary>
    /// Versioned HTML content controller that also serves as the module's search, import/export,
    /// upgrade and versioning entry point.
    /// </summary>
    public class HtmlTextController : ModuleSearchBase, IPortable, IUpgradeable, IVersionable

    {
        /// <summary>
        /// Default search description length, used when the module setting
        /// HtmlText_SearchDescLength is missing or does not parse as an integer.
        /// </summary>
        public const int MAX_DESCRIPTION_LENGTH = 100;
        static readonly ILog Logger = LoggerSource.Instance.GetLogger(typeof(HtmlTextController));

        /// <summary>
        /// Placeholder written into exported content in place of the portal home path, and turned
        /// back into a real path on import.
        /// </summary>
        private const string PortalRootToken = "{{PortalRoot}}";
        /// <summary>
        /// Host setting key recording a completed platform migration. UpdateMigrationStatus sets it
        /// to "Y", and once it reads true CheckPlatformMigration skips the migration.
        /// </summary>
        private const string PlatformMigrationKey = "DORVATOR_HTML_PlatformMigrated";

        private readonly IVersionController _versionController;
        private readonly IModuleController _moduleController;
        private readonly ITabChangeSettings _tabChangeSettings;
        private readonly IPortalController _portalController;
        private readonly IPortalAliasController _portalAliasController;
        private readonly IWorkflowMigrationController _workflowMigrationController;
        private readonly IPackageController _packageController;
        private readonly IUserController _userController;

        #region Constructors

        /// <summary>
        /// Each dependency is resolved once per controller instance, so every method of an instance
        /// works against the same implementations.
        /// </summary>
        public HtmlTextController()
        {
            _versionController = ServiceLocator<IVersionController, VersionController>.Instance;
            _moduleController = ServiceLocator<IModuleController, ModuleController>.Instance;
            _tabChangeSettings = ServiceLocator<ITabChangeSettings, TabChangeSettings>.Instance;
            _portalController = ServiceLocator<IPortalController, PortalController>.Instance;
            _portalAliasController = ServiceLocator<IPortalAliasController, PortalAliasController>.Instance;
            _workflowMigrationController = ServiceLocator<IWorkflowMigrationController, WorkflowMigrationController>.Instance;
            _packageController = ServiceLocator<IPackageController, PackageController>.Instance;
            _userController = ServiceLocator<IUserController, UserController>.Instance;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Replaces every token, case-insensitively, together with one optional slash after it, by
        /// the portal root. Consuming that slash keeps "{{PortalRoot}}/img/a.png" from producing a
        /// double slash. If the 2-second regex timeout is exceeded, Regex.Replace throws instead of
        /// returning partial output.
        /// </summary>
        private string DeTokeniseLinks(string content, int portalId)
        {
            var portal = _portalController.GetPortal(portalId);

            // The two checks below normalise the combined path to start and end with "/". For
            // example, "dnn/Portals/0" becomes "/dnn/Portals/0/".
            string strPortalRoot = UrlUtils.Combine(Globals.ApplicationPath, portal.HomeDirectory);
            if (!strPortalRoot.StartsWith("/"))
            {
                strPortalRoot = "/" + strPortalRoot;
            }
            if (!strPortalRoot.EndsWith("/"))
            {
                strPortalRoot = strPortalRoot + "/";
            }

            content = Regex.Replace(content,
                                    PortalRootToken + @"\/{0,1}",
                                    strPortalRoot,
                                    RegexOptions.IgnoreCase,
                                    TimeSpan.FromSeconds(2));

            return content;
        }

        /// <summary>
        /// Inverse of DeTokeniseLinks. The portal root is found with the same normalisation, either
        /// on its own or preceded by a protocol and a host, and each match is handed to
        /// ReplaceWithRootToken.
        /// </summary>
        private string TokeniseLinks(string content, int portalId)
        {
            var portal = _portalController.GetPortal(portalId);

            string strPortalRoot = UrlUtils.Combine(Globals.ApplicationPath, portal.HomeDirectory);
            if (!strPortalRoot.StartsWith("/"))
            {
                strPortalRoot = "/" + strPortalRoot;
            }
            if (!strPortalRoot.EndsWith("/"))
            {
                strPortalRoot = strPortalRoot + "/";
            }

            // IgnorePatternWhitespace on the regex lets this pattern span lines. The optional host
            // group captures the protocol and domain separately so the evaluator can check the
            // domain against portal aliases.
            var regex = @"(?<url>
                        (?<host>
                        (?<protocol>[A-Za-z]{3,9}:(?:\/\/)?)
                        (?<domain>(?:[\-;:&=\+\$,\w]+@)?[A-Za-z0-9\.\-]+|(?:www\.|[\-;:&=\+\$,\w]+@)[A-Za-z0-9\.\-]+))?
                        (?<portalRoot>" + strPortalRoot + "))";

            MatchEvaluator evaluator = ReplaceWithRootToken;
            Regex r = RegexUtils.GetCachedRegex(regex,  RegexOptions.IgnoreCase | RegexOptions.IgnorePatternWhitespace, 2);
            content = r.Replace(content, evaluator);

            return content;
        }

        public string ReplaceWithRootToken(Match m)
        {
            var domain = m.Groups["domain"].Value;
            if (string.IsNullOrEmpty(domain))
            {
                return PortalRootToken;
            }

            var aliases = _portalAliasController.GetPortalAliases();
            if (!aliases.Contains(domain))
            {
                return m.ToString();
            }

            var url = domain + PortalRootToken;
            var protocol = m.Groups["protocol"].Value;
            if (!string.IsNullOrEmpty(protocol))
            {
                return protocol + url;
            }

            return url;
        }
        #endregion

        #region Public Methods


        /// <summary>
        /// Compares with an ordinal string comparison against the latest version, which may be an
        /// unpublished draft. When no version exists, it compares against the placeholder returned
        /// by GetLatestHTMLContent.
        /// </summary>
        public bool HasChangedContent(int moduleId, string content)
        {
            HtmlTextInfo htmlContent = GetLatestHTMLContent(moduleId);

            return htmlContent.Content != content;
        }

        /// <summary>
        /// Convenience overload that formats with the current portal's settings.
        /// </summary>
        public static string FormatHtmlText(int moduleId, string content, Hashtable settings, bool viewWithReplacedTokens = false)
        {
            return FormatHtmlText(moduleId, content, settings, ServiceLocator<IPortalController, PortalController>.Instance.GetCurrentPortalSettings(), viewWithReplacedTokens);
        }

        /// <summary>
        /// The steps run in a fixed order: unescape &amp;quot;, optionally replace tokens,
        /// HTML-decode the content, then rewrite src and background paths. Token replacement
        /// therefore sees text that is still entity-encoded apart from quotes.
        /// </summary>
        public static string FormatHtmlText(int moduleId, string content, Hashtable settings, PortalSettings portalSettings, bool viewWithReplacedTokens = false)
        {
            content = content.Replace("&quot;", "\"");

            bool replaceTokens = false;
            // An empty or missing setting leaves token replacement off. A non-empty value that is
            // not a boolean makes Convert.ToBoolean throw a FormatException.
            if (!String.IsNullOrEmpty(Convert.ToString(settings["HtmlText_ReplaceTokens"])))
            {
                replaceTokens = Convert.ToBoolean(settings["HtmlText_ReplaceTokens"]);
            }
            // Tokens are replaced only when the module setting allows it and the caller explicitly
            // asks for a view with replaced tokens.
            if (replaceTokens && viewWithReplacedTokens)
            {
                var tr = new TokenReplace
                {
                    AccessingUser = ServiceLocator<IUserController, UserController>.Instance.GetCurrentUserInfo(),
                    DebugMessages = portalSettings.UserMode != PortalSettings.Mode.View
                };
                tr.ModuleId = moduleId;
                tr.PortalSettings = portalSettings;
                //Replace Dynamic Content and Environment tokens
				//Do not replace user tokens since there is no user in scope for HTML Module
                content = tr.ReplaceEnvironmentTokens(content);
            }

            // Path rewriting runs on decoded text because ManageRelativePaths searches for literal
            // attribute="..." sequences.
            content = HttpUtility.HtmlDecode(content);
            
            //manage Relative Paths for portal confguration changes
            content = ManageRelativePaths(content, portalSettings.HomeDirectory, "src", portalSettings.PortalId);

            content = ManageRelativePaths(content, portalSettings.HomeDirectory, "background", portalSettings.PortalId);
            return content;
        }

        /// <summary>
        /// Never returns null. When no version is stored, the result is a placeholder whose ItemID
        /// is -1.
        /// </summary>
        public HtmlTextInfo GetLatestHTMLContent(int moduleId)
        {
            // Get default content
            HtmlTextInfo htmlContent = _versionController.GetLatestVersion(moduleId);
            if (htmlContent == null)
            {
                htmlContent = new HtmlTextInfo { ItemID = -1, ModuleID = moduleId };
            }
            return htmlContent;
        }

        /// <summary>
        /// Manage Relative Paths for portal Configuration Changes.
        /// </summary>
        /// <param name="strHTML">Source String.</param>
        /// <param name="strUploadDirectory">Target Directory.</param>
        /// <param name="strToken">Source tag.</param>
        /// <param name="intPortalID">Portal ID.</param>
        /// <returns>Return source html</returns>
        public static string ManageRelativePaths(string strHTML, string strUploadDirectory, string strToken, int intPortalID)
        {
            int intPos = 0;
            int intStart = 0;
            int intEnd = 0;
            int intTknLength = 0;
            string strURL = null; //URL to be managed
            var sbBuff = new StringBuilder("");
            // Null or empty input returns an empty string, not null.
            if (!string.IsNullOrEmpty(strHTML))
            {
                // The extra 2 covers the "=" and the opening quote that follow the attribute name.
                intTknLength = strToken.Length + 2;
                string aDirToLower = strUploadDirectory.ToLower();

                //Find position of source token
                intPos = strHTML.IndexOf(strToken + "=\"", StringComparison.InvariantCultureIgnoreCase);
                while (intPos != -1)
                {
                    // Copies the original text from the end of the previous URL up to and
                    // including the opening quote. The URL itself is copied from the original
                    // string on a later append, so the lowercase copy in strURL is used only for
                    // matching.
                    sbBuff.Append(strHTML.Substring(intEnd, (intPos - intEnd) + intTknLength));
                    intEnd = intPos + intTknLength;
                    //Search for closing tag
                    intStart = strHTML.IndexOf("\"", intEnd, StringComparison.InvariantCulture);
                    //There is no closing tag (YET!)
                    strURL = intStart >= 0 ? strHTML.Substring(intEnd, intStart - intEnd).ToLower() : strHTML.Substring(intEnd).ToLower();
                    // Absolute URLs containing "://" are left as they are. Only local paths are
                    // rebased onto the upload directory.
                    if (strURL.Contains("://") == false)
                    {
                        //domain upload directory

                        string localpath = aDirToLower;
                        if (!localpath.EndsWith("/")) { localpath += "/"; }
                        // If the URL already contains the upload directory, everything up to and
                        // including it is skipped. For example, with directory "/Portals/0/",
                        // src="/Portals/0/img/a.png" leaves "img/a.png". That text does not start
                        // with "/", so "/portals/0/" is prepended, giving
                        // src="/portals/0/img/a.png".
                        if (strURL.IndexOf(localpath, StringComparison.InvariantCulture) != -1)
                        {
                            intEnd = intEnd + (strURL.IndexOf(localpath, StringComparison.InvariantCulture)) + (localpath).Length;
                            strURL = strURL.Substring((strURL.IndexOf(localpath, StringComparison.InvariantCulture)) + (localpath).Length);
                        }
                        // Relative URLs such as "img/a.png" get the lowercased directory
                        // prepended. Rooted paths outside the directory, such as "/images/x.png",
                        // pass through unchanged.
                        if (!(strURL.StartsWith("/")))
                        {
                            sbBuff.Append(aDirToLower);
                        }
                    }
                    // find the next occurence
                    intPos = strHTML.IndexOf(strToken + "=\"", Math.Min(intEnd + strURL.Length + 2, strHTML.Length), StringComparison.InvariantCultureIgnoreCase);
                }
                if (intEnd > -1)
                {
                    // Appends the tail after the last processed attribute, or the whole input when
                    // no attribute was found.
                    sbBuff.Append(strHTML.Substring(intEnd));
                }

            }

            return sbBuff.ToString();

        }


        /// <summary>
        /// Shared modules are refused with an InvalidOperationException. With no prior version, the
        /// content is added and published unless tab change control is on. A published latest
        /// version under change control produces a new unpublished draft. In every other case, the
        /// latest version's Content is overwritten in place, and only Content is copied from the
        /// incoming object. Hooks are notified with the incoming object, not the returned one.
        /// </summary>
        public HtmlTextInfo SaveHtmlContent(HtmlTextInfo htmlContent, ModuleInfo module)
        {
            if (Logger.IsInfoEnabled) Logger.Info(string.Format("Saving HtmlContent for moduleId {0}", module.ModuleID));

            if (_moduleController.IsSharedModule(module))
            {
                throw new InvalidOperationException(Localization.GetExceptionMessage("ModuleDoesNotBelongToPage", "This module does not belong to the page. Please, move to its master page to change the module"));
            }

            HtmlTextInfo returnedHtmlTextInfo;
            var enabledChangeControl = _tabChangeSettings.IsChangeControlEnabled(module.PortalID, module.TabID);
            HtmlTextInfo latestHtmlTextInfo = _versionController.GetLatestVersion(module.ModuleID);
            if (latestHtmlTextInfo == null)
            {
                htmlContent.IsPublished = !enabledChangeControl;
                returnedHtmlTextInfo = _versionController.AddVersion(module.TabID, htmlContent);
            }
            else
            {
                if (latestHtmlTextInfo.IsPublished && enabledChangeControl)
                {
                    htmlContent.IsPublished = false;
                    returnedHtmlTextInfo = _versionController.AddVersion(module.TabID, htmlContent);
                }
                else
                {
                    latestHtmlTextInfo.Content = htmlContent.Content;
                    _versionController.UpdateVersion(latestHtmlTextInfo);
                    returnedHtmlTextInfo = latestHtmlTextInfo;
                }
            }
            
            OnContentSaved(htmlContent, module);

            if (Logger.IsInfoEnabled) Logger.Info(string.Format("Saved HtmlContent for moduleId {0}", module.ModuleID));

            return returnedHtmlTextInfo;
        }

        /// <summary>
        /// Builds a separate ContentDto for each registered authoring hook, naming the current user
        /// as author.
        /// </summary>
        private void OnContentSaved(HtmlTextInfo content, ModuleInfo module)
        {
            var authoringHookImplementations = IocUtil.GetInstanceContracts<IAuthoringHooks>();
            UserInfo currentUserInfo = _userController.GetCurrentUserInfo();
            foreach (var impl in authoringHookImplementations)
            {
                impl.OnContentSaved(new ContentDto
                {
                    Content = content.Content,
                    ModuleId = module.ModuleID,
                    Title = module.ModuleTitle,
                    PortalId = module.PortalID,
                    AuthorUserId = currentUserInfo.UserID
                });
            }
        }

        /// <summary>
        /// Exports only the published version. Returns an empty string when nothing is published.
        /// Content and summary are tokenised first, then XML-encoded.
        /// </summary>
        public string ExportModule(int moduleId)
        {
            var strXML = "";

            ModuleInfo module = _moduleController.GetModule(moduleId, Null.NullInteger, true);

            HtmlTextInfo htmlText = _versionController.GetPublishedVersion(moduleId);

            if (htmlText != null)
            {
                strXML += "<htmltext>";

                strXML += "<content>" + XmlUtils.XMLEncode(TokeniseLinks(htmlText.Content, module.PortalID)) + "</content>";
                strXML += "<summary>" + XmlUtils.XMLEncode(TokeniseLinks(htmlText.Summary, module.PortalID)) + "</summary>";
                strXML += "</htmltext>";
            }

            return strXML;
        }



        /// <summary>
        /// The version string is compared as a System.Version. For example, "05.00.01" parses as
        /// 5.0.1, which is below 5.1.0, so the older "desktophtml" node is read. From 5.1.0 on,
        /// "content" and an optional "summary" are read. Saving goes through SaveHtmlContent, so
        /// change-control rules, hooks and the shared-module check all apply.
        /// </summary>
        public void ImportModule(int moduleId, string content, string version, int userId)
        {
            ModuleInfo module = _moduleController.GetModule(moduleId, Null.NullInteger, true);

            // Return the content object
            XmlNode xmlHtmlText = Globals.GetContent(content, "htmltext");

            var htmlContent = new HtmlTextInfo {ModuleID = moduleId};
            var ver510 = new Version(5, 1, 0);
            if (new Version(version) >= ver510)
            {
                htmlContent.Content = DeTokeniseLinks(xmlHtmlText.SelectSingleNode("content").InnerText, module.PortalID);

                XmlNode summaryNode = xmlHtmlText.SelectSingleNode("summary");
                if (summaryNode != null)
                {
                    htmlContent.Summary = DeTokeniseLinks(summaryNode.InnerText, module.PortalID);
                }
            }
            else
            {
                htmlContent.Content = DeTokeniseLinks(xmlHtmlText.SelectSingleNode("desktophtml").InnerText, module.PortalID);
            }

            SaveHtmlContent(htmlContent, module);
        }

        /// <summary>
        /// Returns an empty list or a single document keyed by module id, so each module has at
        /// most one search entry.
        /// </summary>
        public override IList<SearchDocument> GetModifiedSearchDocuments(ModuleInfo modInfo, DateTime beginDate)
        {
            var searchDocuments = new List<SearchDocument>();

            // Get Published Version
            HtmlTextInfo htmlContent = _versionController.GetPublishedVersion(modInfo.ModuleID);


            if ((htmlContent != null) &&
                (htmlContent.LastModifiedOnDate.ToUniversalTime() > beginDate.ToUniversalTime()))
            {
                // Versions dated in the future are not indexed yet. Only content modified after
                // beginDate and before now is returned.
                if (htmlContent.LastModifiedOnDate.ToUniversalTime() < DateTime.UtcNow)
                {
                    var strSummary = HtmlUtils.Clean(htmlContent.Content, false);

                    int maxDescriptionLength;
                    if (!int.TryParse((string)modInfo.ModuleSettings["HtmlText_SearchDescLength"], out maxDescriptionLength))
                    {
                        maxDescriptionLength = MAX_DESCRIPTION_LENGTH;
                    }
                    // The body holds the full cleaned text. The description holds it as-is when
                    // short enough, otherwise shortened with "...".
                    var strDescription = strSummary.Length <= maxDescriptionLength
                                             ? strSummary
                                             : HtmlUtils.Shorten(strSummary, maxDescriptionLength, "...");

                    SearchDocument searchDoc = new SearchDocument
                    {
                        UniqueKey = modInfo.ModuleID.ToString(CultureInfo.InvariantCulture),
                        PortalId = modInfo.PortalID,
                        Title = modInfo.ModuleTitle,
                        Description = strDescription,
                        Body = strSummary,
                        ModifiedTimeUtc = htmlContent.LastModifiedOnDate.ToUniversalTime()
                    };

                    // Add Tags
                    if (modInfo.Terms != null && modInfo.Terms.Count > 0)
                    {
                        searchDoc.Tags = CollectHierarchicalTags(modInfo.Terms);
                    }

                    searchDocuments.Add(searchDoc);
                }
            }
            return searchDocuments;
        }

        /// <summary>
        /// Flattens the term tree depth-first, parent before children. For example, A with children
        /// B and C yields A, B, C. Duplicate names are kept.
        /// </summary>
        private static IEnumerable<string> CollectHierarchicalTags(List<Term> terms)
        {
            // The delegate is declared as null first so the anonymous method can call itself
            // recursively.
            Func<List<Term>, List<string>, List<string>> collectTagsFunc = null;

            collectTagsFunc = delegate (List<Term> ts, List<string> tags)
            {
                if (ts != null && ts.Count > 0)
                {
                    foreach (Term t in ts)
                    {
                        tags.Add(t.Name);
                        tags.AddRange(collectTagsFunc(t.ChildTerms, new List<string>()));
                    }
                }
                return tags;
            };

            return collectTagsFunc(terms, new List<string>());
        }

        #endregion

        #region IUpgradeable Members

        /// <summary>
        /// The platform migration check runs on every call, before any version step. Versions are
        /// matched as exact strings, and the return value is always empty.
        /// </summary>
        public string UpgradeModule(string version)

        {
            CheckPlatformMigration();
            switch (version)
            {
                case "05.01.02":
                    Config.RemoveCodeSubDirectory("HTML");
                    FileSystemUtils.DeleteFiles(new string[] { @"App_Code\HTML\" });
                    break;
                case "08.00.00":
                    RemoveMyModulesReferences();
                    MigrateHTMLWorkflowsToContentWorkflows();
                    break;
                case "09.01.00":
                    AddDefaultWorkflows();
                    break;
            }

            return string.Empty;
        }

        /// <summary>
        /// Any failure is logged rather than thrown, so a broken migration does not stop the module
        /// upgrade.
        /// </summary>
        internal void CheckPlatformMigration()
        {
            try
            {
                if (UpgradeFromPlatform() && !PlatformMigrated())
                {
                    MigrationFromPlatform();
                }
            }
            catch (Exception ex)
            {
                Logger.Error("The Html Pro module migrate from platform version failed, please check the below error and fix manually, otherwise the html pro module may not work as expected.");
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// The steps run in order: delete files, run SQL, migrate workflows, then mark the
        /// migration done. An exception in the file or SQL steps leaves the flag unset, so the next
        /// upgrade call retries. Workflow migration failures are logged inside that method and do
        /// not block the flag.
        /// </summary>
        private void MigrationFromPlatform()
        {
            ExecuteMigrationCleanupFiles();
            ExecuteMigrationScriptFiles();
            MigrateHTMLWorkflowsToContentWorkflows();
            UpdateMigrationStatus();
        }

        /// <summary>
        /// Each line of the cleanup list, and of every file matching *.*.*.txt, is treated as a
        /// path to delete. Directory.GetFiles throws if the folder is missing.
        /// </summary>
        private void ExecuteMigrationCleanupFiles()
        {
            var htmlProPath = Path.Combine(Globals.ApplicationMapPath, "DesktopModules\\HTML");
            var cleanupResource = Path.Combine(htmlProPath, "PlatformMigrationCleanup.txt");
            if (File.Exists(cleanupResource))
            {
                FileSystemUtils.DeleteFiles(Regex.Split(FileSystemUtils.ReadFile(cleanupResource), Environment.NewLine));
            }

            var myModulesCleanupScripts = Directory.GetFiles(htmlProPath, "*.*.*.txt");
            foreach (var script in myModulesCleanupScripts)
            {
                FileSystemUtils.DeleteFiles(Regex.Split(FileSystemUtils.ReadFile(script), Environment.NewLine));
            }
        }

        /// <summary>
        /// Runs the platform migration script first if present, then every script matching
        /// *.*.*.SqlDataProvider in that folder.
        /// </summary>
        private void ExecuteMigrationScriptFiles()
        {
            var htmlProPath = Path.Combine(Globals.ApplicationMapPath, "DesktopModules\\HTML\\Providers\\DataProviders\\SqlDataProvider");
            var migrationScript = Path.Combine(htmlProPath, "PlatformMigration.SqlDataProvider");
            if (File.Exists(migrationScript))
            {
                var script = FileSystemUtils.ReadFile(migrationScript);
                DotNetNuke.Data.DataProvider.Instance().ExecuteScript(script);
            }

            var myModulesMigrationScripts = Directory.GetFiles(htmlProPath, "*.*.*.SqlDataProvider");
            foreach (var script in myModulesMigrationScripts)
            {
                var migration = FileSystemUtils.ReadFile(script);
                DotNetNuke.Data.DataProvider.Instance().ExecuteScript(migration);
            }
        }

        /// <summary>
        /// Reads false when the host setting does not exist.
        /// </summary>
        private bool PlatformMigrated()
        {
            return ComponentBase<IHostController, HostController>.Instance.GetBoolean(PlatformMigrationKey, false);
        }

        private void UpdateMigrationStatus()
        {
            ComponentBase<IHostController, HostController>.Instance.Update(PlatformMigrationKey, "Y");
        }

        /// <summary>
        /// Returns true only when the "Workflow" control was created more than 60 seconds after the
        /// default control. For example, 300 seconds later gives true and 30 seconds later gives
        /// false. A missing control or an older workflow control gives false.
        /// </summary>
        private bool UpgradeFromPlatform()
        {
            //check if is upgrade from platform by verify html pro workflow was added later
            var htmlModuleDefinition = ModuleDefinitionController.GetModuleDefinitionByFriendlyName("Text/HTML");
            var moduleControls = ModuleControlController.GetModuleControlsByModuleDefinitionID(htmlModuleDefinition.ModuleDefID).Values;
            var workflowSettingsControl = moduleControls.FirstOrDefault(c => c.ControlKey == "Workflow");
            var htmlEditController = moduleControls.FirstOrDefault(c => string.IsNullOrEmpty(c.ControlKey));
            if (workflowSettingsControl != null && htmlEditController != null && workflowSettingsControl.CreatedOnDate > htmlEditController.CreatedOnDate)
            {
                return (workflowSettingsControl.CreatedOnDate - htmlEditController.CreatedOnDate).TotalSeconds > 60;
            }

            return false;
        }

        /// <summary>
        /// Uninstalls the named package if it is installed. The installer root comes from the
        /// current request, so this needs an HTTP context. Any exception, including a missing
        /// context, is logged and not rethrown.
        /// </summary>
        private void RemoveMyModulesReferences()
        {
            try
            {
                var package = _packageController.GetExtensionPackage(Null.NullInteger, p => p.Name == "DotNetNuke.MyModules");
                if (package == null)
                {
                    return;
                }
                var installer = new Installer(package, HttpContext.Current.Request.MapPath("."));
                installer.UnInstall(true);
            }
            catch (Exception ex)
            {
                Exceptions.LogException(ex);
            }
        }

        /// <summary>
        /// Default workflows are added first, then notifications are deleted, workflows migrated
        /// and promoted to tabs, and review permission granted on each portal. An exception stops
        /// the remaining steps and is only logged.
        /// </summary>
        private void MigrateHTMLWorkflowsToContentWorkflows()
        {
            try
            {
                AddDefaultWorkflows();

                if (Logger.IsDebugEnabled) Logger.Debug("HTMLPro - Workflow migration process - deleting notifications.");

                _workflowMigrationController.DeleteNotifications();

                if (Logger.IsDebugEnabled) Logger.Debug("HTMLPro - Workflow migration process - migrating workflows.");

                _workflowMigrationController.MigrateWorkflows();

                if (Logger.IsDebugEnabled) Logger.Debug("HTMLPro - Workflow migration process - promoving module workflows to tabs.");

                _workflowMigrationController.PromoteModuleWorkflowToTabs();

                if (Logger.IsDebugEnabled) Logger.Debug("HTMLPro - Workflow migration process - adding review permissions to Content Managers role.");

                var portals = _portalController.GetPortals().Cast<PortalInfo>();
                foreach (var portal in portals)
                {
                    WorkflowHelper.AddReviewPermissionToContentManagerRole(portal.PortalID);
                }

                if (Logger.IsDebugEnabled) Logger.Debug("HTMLPro - Workflow migration process - Workflow migration process finished.");
            }
            catch (Exception ex)
            {
                Exceptions.LogException(ex);
            }
        }

        /// <summary>
        /// Acts only on portals that have none of the three system workflows. Their existing
        /// workflows are renamed before the system ones are created, and the default tab workflow
        /// setting is set to "-1".
        /// </summary>
        private void AddDefaultWorkflows()
        {
            if (Logger.IsDebugEnabled) Logger.Debug("HTMLPro - Workflow migration process - Starting workflow migration process.");

            var portals = _portalController.GetPortals().Cast<PortalInfo>();
            if (Logger.IsDebugEnabled) Logger.Debug("HTMLPro - Workflow migration process - renaming existing workflows.");

            var clearCache = false;
            foreach (var portal in portals)
            {
                if (ServiceLocator<ISystemWorkflowManager, SystemWorkflowManager>.Instance.GetDirectPublishWorkflow(portal.PortalID) == null
                    && ServiceLocator<ISystemWorkflowManager, SystemWorkflowManager>.Instance.GetSaveDraftWorkflow(portal.PortalID) == null
                    && ServiceLocator<ISystemWorkflowManager, SystemWorkflowManager>.Instance.GetContentApprovalWorkflow(portal.PortalID) == null)
                {
                    _workflowMigrationController.RenameExistingWorkflows(portal);
                    // A WorkflowException skips just this portal, after its workflows have already
                    // been renamed, and the loop continues.
                    try
                    {
                        ServiceLocator<ISystemWorkflowManager, SystemWorkflowManager>.Instance.CreateSystemWorkflows(portal.PortalID);
                        WorkflowHelper.AddReviewPermissionToContentManagerRole(portal.PortalID);
                        PortalController.UpdatePortalSetting(portal.PortalID, "DefaultTabWorkflowKey", "-1", true);
                        clearCache = true;
                    }
                    catch (WorkflowException)
                    {
                    }
                }
            }

            // The host cache is cleared once, and only if at least one portal got its system
            // workflows.
            if (clearCache)
            {
                DataCache.ClearHostCache(true);
            }
        }

        #endregion

        #region IVersionable Members


        public void DeleteVersion(int moduleId, int version)
        {
            _versionController.DeleteVersion(moduleId, version);
        }

        /// <summary>
        /// Returns -1 when the version controller returns nothing. Otherwise it notifies hooks and
        /// returns the version number of the rolled-back content.
        /// </summary>
        public int RollBackVersion(int moduleId, int version)
        {
            var rollbackedContent = _versionController.RollBackVersion(moduleId, version);
            if (rollbackedContent == null)
            {
                return -1;
            }

            OnContentRollbacked(rollbackedContent, moduleId);

            return rollbackedContent.Version;
        }

        /// <summary>
        /// Loads the module by id alone, then notifies each authoring hook with the current user as
        /// author.
        /// </summary>
        private void OnContentRollbacked(HtmlTextInfo content, int moduleId)
        {
            var authoringHookImplementations = IocUtil.GetInstanceContracts<IAuthoringHooks>();
            var module = _moduleController.GetModule(moduleId, -1, false);
            UserInfo currentUserInfo = _userController.GetCurrentUserInfo();
            foreach (var impl in authoringHookImplementations)
            {
                impl.OnContentRollbacked(new ContentDto
                {
                    Content = content.Content,
                    ModuleId = module.ModuleID,
                    Title = module.ModuleTitle,
                    PortalId = module.PortalID,
                    AuthorUserId = currentUserInfo.UserID
                });
            }
        }

        public void PublishVersion(int moduleId, int version)
        {
            _versionController.PublishVersion(moduleId, version);
        }

        /// <summary>
        /// Returns Null.NullInteger when no version is published.
        /// </summary>
        public int GetPublishedVersion(int moduleId)
        {
            var publishedVersion = _versionController.GetPublishedVersion(moduleId);
            return publishedVersion != null ? publishedVersion.Version : Null.NullInteger;
        }

        /// <summary>
        /// Returns Null.NullInteger when the module has no versions. The latest version may be an
        /// unpublished draft.
        /// </summary>
        public int GetLatestVersion(int moduleId)
        {
            var latestVersion = _versionController.GetLatestVersion(moduleId);
            return latestVersion != null ? latestVersion.Version : Null.NullInteger;
        }

        #endregion
    }
}
