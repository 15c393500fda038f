using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Caching;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Content.Common;
using DotNetNuke.Entities.Content.Workflow;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Tabs.TabVersions;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Modules.HtmlPro;

namespace DotNetNuke.Professional.HtmlPro.Components
{
    using DotNetNuke.Entities.Tabs;
    using DotNetNuke.Entities.Tabs.TabVersions.Exceptions;

    /// <summary>
    /// Controller to manage content versions in Evoq Content.
    /// </summary>
    public class VersionController : ServiceLocator<IVersionController, VersionController>, IVersionController
    {
        public const string AllHtmlTextCacheKey = "AllHtmlTextCache:{0}";
        public const int AllHtmlTextCacheTimeOut = 20;
        public const CacheItemPriority AllHtmlTextCachePriority = CacheItemPriority.Normal;

        /// <summary>
        /// Gets the latest published HTML content verion linked to a <see cref="ModuleInfo"/>.
        /// </summary>
        /// <param name="moduleId">ID of the module.</param>
        /// <returns>Latest published content version object; Null if there is no published version.</returns>
        public HtmlTextInfo GetPublishedVersion(int moduleId)
        {
            return GetAllHtmlText(moduleId).Where(h => h.IsPublished).OrderByDescending(h => h.Version).FirstOrDefault();
        }

        /// <summary>
        /// Gets the latest HTML content verion linked to a <see cref="ModuleInfo"/>.
        /// This version can be either published or unpublished depending if it's under workflow process or not.
        /// </summary>
        /// <param name="moduleId">ID of the module.</param>
        /// <returns>Latest content version object.</returns>
        public HtmlTextInfo GetLatestVersion(int moduleId)
        {
            return GetAllHtmlText(moduleId).OrderByDescending(h => h.Version).FirstOrDefault();
        }

        /// <summary>
        /// Gets a specific HTML content version of a concrete <see cref="ModuleInfo"/>.
        /// </summary>
        /// <param name="moduleId">ID of the module.</param>
        /// <param name="versionId">Version ID of the HTML content.</param>
        /// <returns>HTML content with the specified module ID and version ID; Otherwise null.</returns>
        public HtmlTextInfo GetVersion(int moduleId, int versionId)
        {
            return GetAllHtmlText(moduleId).SingleOrDefault(h => h.Version == versionId);
        }

        /// <summary>
        /// Deletes specific HTML content in the database.
        /// </summary>
        /// <param name="moduleId">ID of the module.</param>
        /// <param name="versionId">Version ID of the HTML content which will be deleted.</param>
        public void DeleteVersion(int moduleId, int versionId)
        {
            HtmlTextInfo[] htmlTextVersions = GetAllHtmlText(moduleId).ToArray();
            if (!htmlTextVersions.Any())
            {
                return;
            }

            var htmlTextVersionToBeDeleted = htmlTextVersions.SingleOrDefault(h => h.Version == versionId);
            if (htmlTextVersionToBeDeleted == null)
            {
                return;
            }

            DataProvider.Instance().DeleteHtmlText(moduleId, htmlTextVersionToBeDeleted.ItemID);
            VersionController.RefreshModuleOutputCache(moduleId);
        }

        /// <summary>
        /// Makes a specific content the current version for this <see cref="ModuleInfo"/>.
        /// </summary>
        /// <param name="moduleId">ID of the module.</param>
        /// <param name="versionId">Version ID of the HTML content to publish.</param>
        public void PublishVersion(int moduleId, int versionId)
        {
            var versionToPublish = this.GetVersionHtmlText(moduleId, versionId);
            if (versionToPublish == null)
            {
                return;
            }

            versionToPublish.IsPublished = true;
            if (versionToPublish.ItemID == Null.NullInteger)
            {
                AddHtmlText(versionToPublish);
            }
            else
            {
                UpdateHtmlText(versionToPublish);
            }

            VersionController.RefreshModuleOutputCache(moduleId);
        }

        public HtmlTextInfo RollBackVersion(int moduleId, int versionId)
        {
            IEnumerable<HtmlTextInfo> allVersion = GetAllHtmlText(moduleId);
            var htmlTextContents = allVersion.ToArray();
            if (IsNotUnderVersionControl(versionId, htmlTextContents))
            {
                return null;
            }

            HtmlTextInfo htmlContentVersion = htmlTextContents.SingleOrDefault(h => h.Version == versionId);
            if (htmlContentVersion == null)
            {
                throw new DorvatorTabVersionException(string.Format("The module HTMLPro with id {0} doesn't have a version number {1}", moduleId, versionId));
            }
            
            htmlContentVersion.IsPublished = false;

            // we need to add this new published version as new unpublished version (the roll back version)
            AddHtmlText(htmlContentVersion);
            VersionController.RefreshModuleOutputCache(moduleId);
            return this.GetLatestVersion(moduleId);
        }

        public HtmlTextInfo AddVersion(int tabId, HtmlTextInfo htmlContent)
        {
            htmlContent.ItemID = AddHtmlText(htmlContent);

            var module = ModuleController.Instance.GetModule(htmlContent.ModuleID, tabId, true);
            int newVersionNumber = this.GetLatestVersion(module.ModuleID).Version;
            try
            {
                TabChangeTracker.Instance.TrackModuleModification(module, newVersionNumber, UserController.Instance.GetCurrentUserInfo().UserID);
            }
            catch (Exception)
            {
                this.DeleteVersion(htmlContent.ModuleID, newVersionNumber);
                VersionController.RefreshModuleOutputCache(htmlContent.ModuleID);
                throw;
            }

            VersionController.RefreshModuleOutputCache(htmlContent.ModuleID);
            return htmlContent;
        }

        public void UpdateVersion(HtmlTextInfo htmlContent)
        {
            UpdateHtmlText(htmlContent);
            VersionController.RefreshModuleOutputCache(htmlContent.ModuleID);
        }

        private static void RefreshModuleOutputCache(int moduleId)
        {
            DataCache.RemoveCache(VersionController.GetAllHtmlTextCacheKey(moduleId));

            // This sync is needed to clear the existing cached file.
            ModuleController.SynchronizeModule(moduleId);
        }

        private static int AddHtmlText(HtmlTextInfo htmlContentVersion)
        {
            int versionResult = DataProvider.Instance().AddHtmlText(
                htmlContentVersion.ModuleID,
                htmlContentVersion.Content,
                htmlContentVersion.Summary,
                htmlContentVersion.StateID,
                htmlContentVersion.IsPublished,
                htmlContentVersion.PublishDate,
                UserController.Instance.GetCurrentUserInfo().UserID,
                TabVersionSettings.Instance.GetMaxNumberOfVersions(htmlContentVersion.PortalID));
            DataCache.RemoveCache(GetAllHtmlTextCacheKey(htmlContentVersion.ModuleID));
            return versionResult;
        }

        private static void UpdateHtmlText(HtmlTextInfo htmlTextInfo)
        {
            DataProvider.Instance().UpdateHtmlText(
                htmlTextInfo.ItemID,
                htmlTextInfo.Content,
                htmlTextInfo.Summary,
                htmlTextInfo.StateID,
                htmlTextInfo.IsPublished,
                htmlTextInfo.PublishDate,
                UserController.Instance.GetCurrentUserInfo().UserID);
            DataCache.RemoveCache(GetAllHtmlTextCacheKey(htmlTextInfo.ModuleID));
        }

        private HtmlTextInfo GetVersionHtmlText(int moduleId, int versionId)
        {
            var htmlContentList = GetAllHtmlText(moduleId).ToArray();
            var htmlContent = htmlContentList.SingleOrDefault(h => h.Version == versionId);
            if (htmlContent == null && versionId == 1)
            {
                return this.CreateInitialVersion(moduleId);
            }

            return htmlContent;
        }

        private HtmlTextInfo CreateInitialVersion(int moduleId)
        {
            var htmlContent = new HtmlTextInfo
            {
                ItemID = Null.NullInteger,
                ModuleID = moduleId,
                Version = 1,
                Content = string.Empty,
                Summary = string.Empty
            };
            return htmlContent;
        }

        private static bool IsNotUnderVersionControl(int versionId, HtmlTextInfo[] htmlContentList)
        {
            return htmlContentList.Length == 0 && versionId == 1;
        }

        private static IEnumerable<HtmlTextInfo> GetAllHtmlText(int moduleId)
        {
            return CBO.GetCachedObject<IEnumerable<HtmlTextInfo>>(
                new CacheItemArgs(
                GetAllHtmlTextCacheKey(moduleId),
                AllHtmlTextCacheTimeOut,
                AllHtmlTextCachePriority),
                _ => CBO.FillCollection<HtmlTextInfo>(DataProvider.Instance().GetAllHtmlText(moduleId)));
        }

        private static string GetAllHtmlTextCacheKey(int moduleId)
        {
            return string.Format(AllHtmlTextCacheKey, moduleId);
        }

        protected override Func<IVersionController> GetFactory()
        {
            return () => new VersionController();
        }
    }
}
