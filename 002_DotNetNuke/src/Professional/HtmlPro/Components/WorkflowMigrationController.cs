/*
 * Moves HTML Pro workflows into the platform's content workflows and puts each affected page on
 * the new workflow. RenameExistingWorkflows prefixes content workflows that share a name with an
 * undeleted HTML Pro workflow, and MigrateWorkflows copies workflows in one stored procedure.
 * PromoteModuleWorkflowToTabs gives each page a state from its matched or default workflow and
 * refreshes its content item. When not every version of a page was published, it also tracks the
 * latest Text/HTML module version. DeleteNotifications clears old workflow notifications. The
 * old-to-new workflow map and the per-page details come from DataProvider readers.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Content;
using DotNetNuke.Entities.Content.Common;
using DotNetNuke.Entities.Content.Taxonomy;
using DotNetNuke.Entities.Content.Workflow;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Definitions;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Instrumentation;
using DotNetNuke.Modules.HtmlPro;

// ReSharper disable CheckNamespace
namespace DotNetNuke.Professional.HtmlPro.Components
// ReSharper restore CheckNamespace
{
    /// <summary>
    /// Resolved through ServiceLocator, whose GetFactory override below builds each new instance.
    /// </summary>
    public class WorkflowMigrationController : ServiceLocator<IWorkflowMigrationController, WorkflowMigrationController>, IWorkflowMigrationController
    {
        #region Public API

        public void RenameExistingWorkflows(PortalInfo portal)
        {
            // The existing HTML pro workflows that were already in the content workflows
            var existingColumns = GetExistingContentWorkflows(portal.PortalID).ToList();
            // The prefix depends on the portal's default language. A space separates it from the
            // original name, the same way RenameWorkflow builds it.
            var currentPrefix = GetMigrationPrefix(portal.DefaultLanguage) + " ";

            // If any workflow in the list already begins with the prefix and space, the method
            // returns without renaming any of them.
            if (existingColumns.Any(wf => wf.WorkflowName.StartsWith(currentPrefix)))
            {
                return;
            }

            // Iterates the list fixed by ToList. The underlying query filters on workflow names,
            // so evaluating it again while renaming would see the changed names.
            foreach (var workflow in existingColumns)
            {
                RenameWorkflow(workflow, portal.DefaultLanguage);
            }
        }

        /// <summary>
        /// All copying happens inside the stored procedure; nothing is done here before or after
        /// it.
        /// </summary>
        public void MigrateWorkflows()
        {
            DataProvider.Instance().MoveHTMLWorkflowsToContentWorkflow();
        }

        public void PromoteModuleWorkflowToTabs()
        {
            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("HTMLPro - Workflow migration process - getting migration matches.");
            }

            // Both lists are loaded once, up front. GetStateIdForTab searches the matches each
            // time a new portal and workflow pair appears.
            var migrationMatches = GetWorkflowMigrationMatches();

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("HTMLPro - Workflow migration process - getting migration tab details.");
            }

            var migrationTabDetails = GetWorkflowMigrationTabDetails();

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("HTMLPro - Workflow migration process - handling tab details.");
            }

            // Caches the state ID chosen for each portal and old workflow, keyed as
            // PortalID_WorkflowID (portal 0, workflow 3 gives "0_3"). Tabs sharing a workflow
            // therefore reuse one lookup.
            var existingMigratedWorkflowsByPortal = new Dictionary<string, int>();
            var updateTime = 0L;
            var setupTime = 0L;

            // Both stopwatches are started and stopped at once so they exist in a stopped state.
            // The catch block relies on IsRunning staying false unless Restart was reached for
            // that step.
            var stopWatch = Stopwatch.StartNew();
            var stopWatch2 = Stopwatch.StartNew();
            stopWatch.Stop();
            stopWatch2.Stop();

            // Iterate in migration details
            foreach (var workflowMigrationTabDetail in migrationTabDetails)
            {
                var migrationWorkFlowKey = workflowMigrationTabDetail.PortalID + "_" + workflowMigrationTabDetail.WorkflowID;

                // Each tab has its own try block: a failure is logged with the tab ID and the loop
                // moves on to the next tab.
                try
                {
                    var tab = TabController.Instance.GetTab(workflowMigrationTabDetail.TabID, workflowMigrationTabDetail.PortalID);

                    if (!existingMigratedWorkflowsByPortal.ContainsKey(migrationWorkFlowKey))
                    {
                        // Get the valid state id for the tab
                        tab.StateID = GetStateIdForTab(workflowMigrationTabDetail, migrationMatches, tab);
                        // The key is added only after GetStateIdForTab succeeds. If the lookup
                        // fails for one tab, the key stays unset and the next tab with the same
                        // key tries again.
                        existingMigratedWorkflowsByPortal.Add(migrationWorkFlowKey, tab.StateID);
                    }
                    else
                    {
                        // Re-use the valid state id
                        tab.StateID = existingMigratedWorkflowsByPortal[migrationWorkFlowKey];
                    }

                    // Update the tab with the new state
                    stopWatch.Restart();
                    UpdateTabAfterMigration(tab);
                    stopWatch.Stop();
                    updateTime += stopWatch.ElapsedMilliseconds;

                    // Pending versions are set up only for tabs whose detail row says not every
                    // version was published.
                    if (!workflowMigrationTabDetail.AllPublished)
                    {
                        stopWatch2.Restart();
                        SetupPendingVersionForTab(tab);
                        stopWatch2.Stop();
                        setupTime += stopWatch2.ElapsedMilliseconds;
                    }
                }
                catch (Exception ex)
                {
                    // Stops whichever timer was running when the exception was thrown and still
                    // adds its partial time, so the totals include failed tabs.
                    if (stopWatch.IsRunning)
                    {
                        stopWatch.Stop();
                        updateTime += stopWatch.ElapsedMilliseconds;
                    }
                    else if (stopWatch2.IsRunning)
                    {
                        stopWatch2.Stop();
                        setupTime += stopWatch2.ElapsedMilliseconds;
                    }
                    global::DotNetNuke.Services.Exceptions.Exceptions.LogException(new Exception("HTMLPro - Workflow migration process - Error migrating detail for tab (" + workflowMigrationTabDetail.TabID + ")", ex));
                }
            }

            if (Logger.IsDebugEnabled)
            {
                // Integer division by 1000 truncates: 1999 ms of updates is reported as 1.
                Logger.Debug("HTMLPro - Time elapsed - Updates: " + updateTime / 1000 + " seg. Setups: " + setupTime / 1000 + " seg.");
            }
        }

        public void DeleteNotifications()
        {
            DataProvider.Instance().DeleteHtmlWorkflowNotifications();
        }

        #endregion

        #region Private API

        private int GetStateIdForTab(WorkflowMigrationTabDetail workflowMigrationTabDetail, IEnumerable<WorkflowMigrationMatch> workflowMatching, TabInfo tab)
        {
            // SingleOrDefault throws if more than one match has this portal and old workflow. That
            // exception is caught and logged by the caller's per-tab handler.
            var matchingWorkflow = workflowMatching.SingleOrDefault(wm => wm.PortalID == workflowMigrationTabDetail.PortalID && wm.OldWorkflowID == workflowMigrationTabDetail.WorkflowID);

            // Falls back to the portal's default tab workflow when there is no match or the
            // match's NewWorkflowID is Null.NullInteger.
            var matchingWorkflowID = matchingWorkflow != null && matchingWorkflow.NewWorkflowID != Null.NullInteger
                                         ? matchingWorkflow.NewWorkflowID
                                         : TabWorkflowSettings.Instance.GetDefaultTabWorkflowId(tab.PortalID);

            // Drops the cached entry for this workflow before reading it, so GetWorkflow does not
            // return a copy cached before the migration.
            DataCache.RemoveCache(string.Format("ContentWorkflows:{0}", matchingWorkflowID));

            // Each migrated tab is placed in the chosen workflow's last state.
            return WorkflowManager.Instance.GetWorkflow(matchingWorkflowID).LastState.StateID;
        }

        private void UpdateTabAfterMigration(TabInfo tab)
        {
            CreateOrUpdateContentItem(tab);
        }

        private void CreateOrUpdateContentItem(TabInfo tab)
        {
            var contentController = Util.GetContentController();
            // Tab content becomes the title, or the tab name when the title is null or empty.
            // Indexed is reset to false on every migrated tab.
            tab.Content = string.IsNullOrEmpty(tab.Title) ? tab.TabName : tab.Title;
            tab.Indexed = false;

            // Null.NullInteger marks a tab with no content item yet; such a tab gets a new item
            // instead of an update.
            if (tab.ContentItemId != Null.NullInteger)
            {
                contentController.UpdateContentItem(tab);
            }
            else
            {
                var ctrl = new ContentTypeController();
                // SingleOrDefault throws if more than one content type is named Tab. When none is,
                // the item is added without setting ContentTypeId.
                var contItemType = ctrl.GetContentTypes().Where(t => t.ContentType == "Tab").SingleOrDefault();
                if (contItemType != null)
                {
                    tab.ContentTypeId = contItemType.ContentTypeId;
                }

                contentController.AddContentItem(tab);
            }
        }

        private void SetupPendingVersionForTab(TabInfo tab)
        {
            // Get module info
            var htmlModuleDefinition = ModuleDefinitionController.GetModuleDefinitionByFriendlyName("Text/HTML");
            // Only non-deleted modules on this tab whose definition is the Text/HTML one are
            // considered.
            var htmlModules = ModuleController.Instance.GetTabModules(tab.TabID)
                                               .Where(m => !m.Value.IsDeleted && m.Value.ModuleDefID == htmlModuleDefinition.ModuleDefID).Select(m => m.Value);

            foreach (var currentModule in htmlModules)
            {
                // Check if there are versions
                var lastVersion = VersionController.Instance.GetLatestVersion(currentModule.ModuleID);

                // Modules with no versions at all are skipped.
                if (lastVersion != null)
                {
                    var publishedVersion = VersionController.Instance.GetPublishedVersion(currentModule.ModuleID);

                    // If published version is null, this is the most common scenario for deprecated HTML Pro (No all versions were published)
                    if (publishedVersion == null)
                    {
                        // Move the Last Version to Pending
                        var tabPortal = PortalController.Instance.GetPortal(tab.PortalID);
                        // The latest version is recorded as a module modification under the
                        // portal's administrator ID.
                        TabChangeTracker.Instance.TrackModuleModification(currentModule, lastVersion.Version, tabPortal.AdministratorId);
                    }

                        // Check if there is a more updated version (that could be published and unpublished)
                    else if (lastVersion.Version != publishedVersion.Version)
                    {
                        // We move the last version to pending and make a change tracking
                        var tabPortal = PortalController.Instance.GetPortal(tab.PortalID);
                        // Reached when the latest version differs from the published one, and
                        // makes the same tracking call. When the two are equal, nothing is
                        // tracked.
                        TabChangeTracker.Instance.TrackModuleModification(currentModule, lastVersion.Version, tabPortal.AdministratorId);
                    }
                }
            }
        }

        private IEnumerable<WorkflowMigrationTabDetail> GetWorkflowMigrationTabDetails()
        {
            // CBO fills one object per reader row, so the property names must match the
            // procedure's columns.
            return CBO.FillCollection<WorkflowMigrationTabDetail>(DataProvider.Instance().GetWorkflowMigrationTabDetails());
        }

        private IEnumerable<WorkflowMigrationMatch> GetWorkflowMigrationMatches()
        {
            return CBO.FillCollection<WorkflowMigrationMatch>(DataProvider.Instance().GetWorkflowMigrationMatches());
        }

        private string GetMigrationPrefix(string defaultLanguage)
        {
            // The prefix is resource based: we need to check the portal default language
            return global::DotNetNuke.Services.Localization.Localization.GetString("DefaultWorkflowMigrationPrefix", global::DotNetNuke.Services.Localization.Localization.SharedResourceFile, defaultLanguage);
        }

        /// <summary>
        /// The prefixed name is set on the passed object before the duplicate check, so the object
        /// keeps it even when the update is skipped. Example: prefix P and name Review give "P
        /// Review", which is saved only if no workflow in the portal already has that name.
        /// </summary>
        private void RenameWorkflow(global::DotNetNuke.Entities.Content.Workflow.Entities.Workflow workflowToRename, string defaultLanguage)
        {
            // We can't have duplicates (two workflows with the same name in the same portal)
            workflowToRename.WorkflowName = GetMigrationPrefix(defaultLanguage) + " " + workflowToRename.WorkflowName;

            // Get info again to be sure there are updates
            if (WorkflowManager.Instance.GetWorkflows(workflowToRename.PortalID).All(w => w.WorkflowName != workflowToRename.WorkflowName))
            {
                // Only update when there are no duplicates
                WorkflowManager.Instance.UpdateWorkflow(workflowToRename);
            }
        }

        private IEnumerable<global::DotNetNuke.Entities.Content.Workflow.Entities.Workflow> GetExistingContentWorkflows(int portalId)
        {
            var workflowsToMogirate = GetHTMLWorkflowsToMigrate(portalId);

            // A content workflow counts as existing when its name equals a non-deleted HTML Pro
            // workflow's name and its WorkflowKey is null or empty. The result is lazy, so it is
            // evaluated again each time it is enumerated.
            return WorkflowManager.Instance.GetWorkflows(portalId).Where(cwf => workflowsToMogirate.Any(wf => wf.WorkflowName == cwf.WorkflowName && string.IsNullOrEmpty(cwf.WorkflowKey)));
        }

        private IEnumerable<WorkflowStateInfo> GetHTMLWorkflowsToMigrate(int portalId)
        {
            // Keeps only workflows whose IsDeleted flag is false.
            return _htmlWorkflowController.GetWorkflows(portalId).Cast<WorkflowStateInfo>().Where(wf => !wf.IsDeleted);
        }

        /// <summary>
        /// ServiceLocator calls this factory to build the instance it hands out.
        /// </summary>
        protected override Func<IWorkflowMigrationController> GetFactory()
        {
            return () => new WorkflowMigrationController();
        }
        #endregion

        #region Private members

        /// <summary>
        /// Supplies the HTML Pro workflows read by GetHTMLWorkflowsToMigrate; a new one is created
        /// with each controller instance.
        /// </summary>
        private readonly WorkflowStateController _htmlWorkflowController = new WorkflowStateController();
        /// <summary>
        /// Shared logger. Progress messages and the timing summary are written only when debug
        /// logging is enabled.
        /// </summary>
        private static readonly ILog Logger = LoggerSource.Instance.GetLogger(typeof(WorkflowMigrationController));

        #endregion

    }

    /// <summary>
    /// One row from the migration matches procedure, mapping a portal's old HTML Pro workflow ID to
    /// a new content workflow ID. A NewWorkflowID of Null.NullInteger sends the tab to the portal's
    /// default workflow.
    /// </summary>
    public class WorkflowMigrationMatch
    {
        public int PortalID { get; set; }

        public int OldWorkflowID { get; set; }

        public int NewWorkflowID { get; set; }
    }

    /// <summary>
    /// One row from the tab details procedure: a tab, its portal, its old workflow ID and whether
    /// all its versions were published. A false AllPublished triggers pending version setup.
    /// </summary>
    public class WorkflowMigrationTabDetail
    {
        public int PortalID { get; set; }

        public int TabID { get; set; }

        public int WorkflowID { get; set; }

        public bool AllPublished { get; set; }
    }
}
