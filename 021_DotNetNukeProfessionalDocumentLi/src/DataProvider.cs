/*
 * Declares the abstract data-access contract for the document library: folders, categories,
 * documents and their versions, the moderation queue, tracking, statistics, and tasks used when
 * importing data from the earlier module. A static constructor builds one concrete subclass
 * through DotNetNuke's Reflection helper and keeps it in a shared static field. Every caller
 * reaches the database through Instance(), since an abstract class cannot be created directly.
 * Queries return IDataReader, counts return int, two moderation checks return bool, inserts return
 * an int, and updates and deletes return nothing.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using DotNetNuke;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Framework;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// This class is the abstract data access class to the database
    /// </summary>
    public abstract class DataProvider
    {
        /// <summary>
        /// Runs once per application domain, before the first access to any static member, so
        /// Instance() never sees the field before CreateProvider has run; an exception thrown here
        /// surfaces as TypeInitializationException and leaves the type unusable in that domain.
        /// </summary>
        static DataProvider()
        {
            CreateProvider();
        }

        //shared functions
        private static DataProvider objProvider = null;


        /// <summary>
        /// This is the only place objProvider is assigned, so the object built here is shared by
        /// every caller of Instance() for the life of the domain.
        /// </summary>
        private static void CreateProvider()
        {
            // Asks DotNetNuke's Reflection helper for the object configured under the "data"
            // provider type for this namespace; the explicit cast throws InvalidCastException if
            // that object is not a DataProvider subclass, and a null result passes through the
            // cast unchanged.
            objProvider = ((DataProvider)Reflection.CreateObject("data", "DotNetNuke.Professional.DocumentLibrary", ""));
        }

        /// <summary>
        /// Entry point for all module database work, used for example as
        /// DataProvider.Instance().RenameFiles("Document") by the import code.
        /// </summary>
        public static DataProvider Instance()
        {
            // Returns the same shared object on every call without locking, relying on the
            // runtime's guarantee that static initialization has finished; nothing here retries
            // creation if the stored value is null.
            return objProvider;
        }

        #region FolderProvider

        //------------------------
        // SELECT
        //------------------------
        public abstract IDataReader SelectFolder(int iFolderID, int iDORVATORUserId);
        /// <summary>
        /// Takes the parent folder id together with the name, so the name is looked up beneath one
        /// parent rather than across a portal.
        /// </summary>
        public abstract IDataReader SelectFolderByFolderName(int iFolderParentId, string sFolderName);
        /// <summary>
        /// Needs only the portal id, unlike the single-folder lookups that take a folder id.
        /// </summary>
        public abstract IDataReader SelectFolderRoot(int iPortalId);
        /// <summary>
        /// This and the following reader-returning members hand back an open IDataReader; ADO.NET
        /// readers hold their resources until disposed, so callers should wrap each one in a using
        /// block.
        /// </summary>
        public abstract IDataReader SelectFolderAll(bool bWithLevel, int iPortalId);
        public abstract IDataReader SelectFolderChildrenAll(int iFolderId, int iPortalId);
        public abstract IDataReader SelectFolderAndChildrenAll(bool bWithLevel, int iFolderId, int iPortalId);
        /// <summary>
        /// Takes no portal id, unlike SelectFolderChildrenAll, so it is keyed by the folder id
        /// alone.
        /// </summary>
        public abstract IDataReader SelectFolderChildren1Level(int iFolderId);
        public abstract IDataReader SelectFolderParents(int iFolderId, int iPortalId);
        /// <summary>
        /// Looks a folder up by its direct key within one portal instead of by id or name.
        /// </summary>
        public abstract IDataReader SelectFolderByDirectKey(string sFolderDirectKey, int iPortalId);
        /// <summary>
        /// Returns a bool rather than a reader, giving a single yes or no for one folder in one
        /// portal.
        /// </summary>
        public abstract bool SelectFolderModerate(int iFolderId, int iPortalId);
        /// <summary>
        /// Also returns a bool, but is keyed by a role name and user id instead of a folder id, so
        /// it answers for that user across the whole portal.
        /// </summary>
        public abstract bool SelectFolderModerateAll(string sDORVATORRoleName, int iDORVATORUserId, int iPortalId);

        //------------------------
        // INSERT
        //------------------------
        public abstract int InsertFolder(int iFolderParentId, string sFolderName, string sFolderPath, bool bFolderInheritSecurity, bool bFolderDirectViewOnly, string sFolderDirectKey, int iPortalId);

        //------------------------
        // UPDATE
        //------------------------
        public abstract void UpdateFolder(int iFolderId, int iFolderParentId, string sFolderName, string sFolderPath, bool bFolderInheritSecurity, bool bFolderDirectViewOnly, string sFolderDirectKey, int iPortalId);

        //------------------------
        // DELETE
        //------------------------
        public abstract void DeleteFolder(int iFolderId, int iPortalId);
        /// <summary>
        /// Takes only the portal id, so its scope is the entire portal, whereas DeleteFolder also
        /// needs a folder id.
        /// </summary>
        public abstract void DeleteFolderAll(int iPortalId);

        //------------------------
        // RE-BUILD
        //------------------------
        public abstract void FolderRebuild(int iPortalId);

        //------------------------
        // Stats
        //------------------------
        public abstract void InsertFolderStats(int iFolderId, int iTabModuleId, int iDORVATORUserId, string sDORVATORUserFullName);

        //------------------------
        // DORVATORRole Security Association
        //------------------------
        public abstract IDataReader SelectFolderDORVATORRoleAssocByFolderId(int iFolderId);

        /// <summary>
        /// Security settings travel as one string, sSecurityInfo, whose format is agreed between
        /// caller and concrete provider; UpdateFolderDORVATORUserAssoc and
        /// UpdateCategoryDORVATORRoleAssoc take the same two arguments.
        /// </summary>
        public abstract void UpdateFolderDORVATORRoleAssoc(int iFolderId, string sSecurityInfo);

        //------------------------
        // DORVATORUser Security Association
        //------------------------
        public abstract IDataReader SelectFolderDORVATORUserAssocByFolderId(int iFolderId);
        /// <summary>
        /// Overloads the one-argument lookup by adding the inherit-security flag; C# chooses
        /// between the two by argument list at compile time, so every subclass must implement both.
        /// </summary>
        public abstract IDataReader SelectFolderDORVATORUserAssocByFolderId(int iFolderId, bool bFolderInheritSecurity);
        /// <summary>
        /// The insert also stores the user name, while DeleteFolderDORVATORUserAssoc needs only the
        /// folder and user id pair.
        /// </summary>
        public abstract void InsertFolderDORVATORUserAssoc(int iFolderId, int iDORVATORUserId, string sDORVATORUserName);
        public abstract void DeleteFolderDORVATORUserAssoc(int iFolderId, int iDORVATORUserId);

        public abstract void UpdateFolderDORVATORUserAssoc(int iFolderId, string sSecurityInfo);

        /// <summary>
        /// Keyed by the same folder and user pair as DeleteFolderTrack, so a track is removed by
        /// passing back the pair that was inserted.
        /// </summary>
        public abstract void InsertFolderTrack(int iFolderId, int iDORVATORUserID);

        public abstract void DeleteFolderTrack(int iFolderId, int iDORVATORUserID);

        #endregion FolderProvider

        #region CategoryProvider

        //------------------------
        // SELECT
        //------------------------
        public abstract IDataReader SelectCategory(int iCategoryID);
        /// <summary>
        /// Category lookups mirror the folder ones, except that SelectCategory takes no user id and
        /// there is no root or parents query.
        /// </summary>
        public abstract IDataReader SelectCategoryByCategoryName(int iCategoryParentId, string sCategoryName);
        public abstract IDataReader SelectCategoryAll(bool bWithLevel, int iPortalId);
        public abstract IDataReader SelectCategoryChildrenAll(int iCategoryId, int iPortalId);
        public abstract IDataReader SelectCategoryAndChildrenAll(bool bWithLevel, int iCategoryId, int iPortalId);
        public abstract IDataReader SelectCategoryChildren1Level(int iCategoryId);
        /// <summary>
        /// Maps a document, or with the next member a moderated copy, to its categories; inserts
        /// and updates instead carry categories as the single sCategoryIDs string.
        /// </summary>
        public abstract IDataReader SelectCategoryByDocumentId(int iDocumentId);
        public abstract IDataReader SelectCategoryByDocumentModerateId(int iDocumentModerateId);
        /// <summary>
        /// Direct-key lookup scoped by portal, in the same shape as SelectFolderByDirectKey.
        /// </summary>
        public abstract IDataReader SelectCategoryByDirectKey(string sCategoryDirectKey, int iPortalId);

        //------------------------
        // INSERT
        //------------------------
        public abstract int InsertCategory(int iCategoryParentId, string sCategoryName, bool bCategoryInheritSecurity, bool bCategoryDirectViewOnly, string sCategoryDirectKey, int iPortalId);

        //------------------------
        // UPDATE
        //------------------------
        public abstract void UpdateCategory(int iCategoryId, int iCategoryParentId, string sCategoryName, bool bCategoryInheritSecurity, bool bCategoryDirectViewOnly, string sCategoryDirectKey, int iPortalId);

        //------------------------
        // DELETE
        //------------------------
        public abstract void DeleteCategory(int iCategoryId, int iPortalId);

        //------------------------
        // RE-BUILD
        //------------------------
        public abstract void CategoryRebuild(int iPortalId);

        //------------------------
        // Stats
        //------------------------
        public abstract void InsertCategoryStats(int iCategoryId, int iTabModuleId, int iDORVATORUserId, string sDORVATORUserFullName);

        //------------------------
        // DORVATORRole Security Association
        //------------------------
        public abstract IDataReader SelectCategoryDORVATORRoleAssocByCategoryId(int iCategoryID);

        /// <summary>
        /// Categories have only a role association in this contract; no per-user category
        /// association members exist.
        /// </summary>
        public abstract void UpdateCategoryDORVATORRoleAssoc(int iCategoryId, string sSecurityInfo);

        #endregion CategoryProvider

        #region DocumentProvider

        //------------------------
        // SELECT
        //------------------------
        public abstract int SelectDocumentCount(int iFolderOrCategoryID, bool bIsFolder, bool bIsFlatView, bool bIsEditable);
        /// <summary>
        /// Shares the folder-or-category id, folder flag, flat-view flag and editable flag with
        /// SelectDocumentCount, then adds sort expression, page number, page size and a user id.
        /// </summary>
        public abstract IDataReader SelectDocumentPaging(int iFolderOrCategoryID, string sSortExpression, int iPageNumber, int iPageSize, bool bIsFolder, bool bIsFlatView, int iDORVATORUserID, bool bIsEditable);
        public abstract IDataReader SelectDocument(int iDocumentId, int iDORVATORUserId);
        public abstract IDataReader SelectDocumentByFolderId(int iFolderId);
        /// <summary>
        /// The name lookup is scoped to one folder; SelectDocumentModerateByDocumentName has the
        /// same shape for the moderation queue.
        /// </summary>
        public abstract IDataReader SelectDocumentByDocumentName(string sDocumentName, int iFolderId);

        //------------------------
        // INSERT
        //------------------------
        public abstract int InsertDocument(int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, long lDocumentSize, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, DateTime dDocumentDateExpiration);

        //------------------------
        // UPDATE
        //------------------------
        public abstract void UpdateDocument(int iDocumentId, int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, DateTime dDocumentDateExpiration);
        /// <summary>
        /// Takes the same fields as InsertDocumentVersion, in the same order, minus the internal
        /// name, so a stored version's values can be written back onto the live document.
        /// </summary>
        public abstract void UpdateDocumentFromVersion(int iDocumentId, string sDocumentName, string sDocumentDescription, long lDocumentSize, DateTime dDocumentDateUploaded, int iDORVATORUserIDUploaded, string sDORVATORUserNameUploaded, string sDORVATORUserFullNameUploaded, DateTime dDocumentDateModified, int iDORVATORUserIDModified, string sDORVATORUserNameModified, string sDORVATORUserFullNameModified, DateTime dDocumentDateExpiration);
        /// <summary>
        /// Works across a whole portal rather than one document, given a file extension and the
        /// secure-files flag.
        /// </summary>
        public abstract void UpdateDocumentNames(int iPortalId, string sDocumentExtension, bool bSecureFiles);

        //------------------------
        // DELETE
        //------------------------
        public abstract void DeleteDocument(int iDocumentId);

        //------------------------
        // Stats
        //------------------------
        public abstract void InsertDocumentStats(int iDocumentId, int iTabModuleId, int iDORVATORUserId, string sDORVATORUserFullName);

        //------------------------
        // Document Expiration
        //------------------------
        public abstract IDataReader SelectDocumentExpiration(int iPortalID);
        #endregion DocumentProvider

        #region DocumentVersionProvider

        //------------------------
        // SELECT
        //------------------------
        public abstract IDataReader SelectDocumentVersion(int iDocumentVersionId);
        /// <summary>
        /// Count for one document's versions; SelectDocumentVersionPaging adds sort expression,
        /// page number and page size for the same document.
        /// </summary>
        public abstract int SelectDocumentVersionCount(int iDocumentId);
        public abstract IDataReader SelectDocumentVersionByDocumentId(int iDocumentId);
        public abstract IDataReader SelectDocumentVersionPaging(int iDocumentId, string sSortExpression, int iPageNumber, int iPageSize);

        //------------------------
        // INSERT
        //------------------------
        public abstract int InsertDocumentVersion(int iDocumentId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, long lDocumentSize, DateTime dDocumentDateUploaded, int iDORVATORUserIDUploaded, string sDORVATORUserNameUploaded, string sDORVATORUserFullNameUploaded, DateTime dDocumentDateModified, int iDORVATORUserIDModified, string sDORVATORUserNameModified, string sDORVATORUserFullNameModified, DateTime dDocumentDateExpiration);

        //------------------------
        // DELETE
        //------------------------
        public abstract void DeleteDocumentVersion(int iDocumentVersionId);
        /// <summary>
        /// Takes a version limit instead of an id, making it a query across all documents.
        /// </summary>
        public abstract IDataReader SelectDocumentsWithExtraVersions(int maxVersions);
        #endregion DocumentVersionProvider

        #region DocumentModerateProvider

        //------------------------
        // SELECT
        //------------------------
        public abstract IDataReader SelectDocumentModerate(int iDocumentModerateId);
        /// <summary>
        /// Looks up moderation entries by the id of the live document rather than by moderation id.
        /// </summary>
        public abstract IDataReader SelectDocumentModerateByDocumentId(int iDocumentId);
        public abstract IDataReader SelectDocumentModerateByDocumentName(string sDocumentName, int iFolderId);
        /// <summary>
        /// Shares its filters with SelectDocumentModeratePaging: user id, portal, a timestamp
        /// window, moderation status, moderator user id and a roles string; the paging call inserts
        /// sort expression, page number and page size after the timestamps.
        /// </summary>
        public abstract int SelectDocumentModerateCount(int iDORVATORUserId, int iPortalId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd, int iDocumentModerateStatus, int iDORVATORUserIdMod, string sDORVATORUserRoles);
        public abstract IDataReader SelectDocumentModeratePaging(int iDORVATORUserId, int iPortalId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd, string sSortExpression, int iPageNumber, int iPageSize, int iDocumentModerateStatus, int iDORVATORUserIdMod, string sDORVATORUserRoles);

        //------------------------
        // UPDATE
        //------------------------
        public abstract void UpdateDocumentModerate(int iDocumentModerateId, int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, int iDocumentModerateStatus, DateTime dDocumentDateExpiration);

        //------------------------
        // INSERT
        //------------------------
        public abstract int InsertDocumentModerate(int DocumentId, int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, long lDocumentSize, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, int iDocumentModerateStatus, DateTime dDocumentDateExpiration);

        //------------------------
        // DELETE
        //------------------------
        public abstract void DeleteDocumentModerate(int iDocumentModerateId);
        #endregion DocumentModerateProvider

        #region DocumentTrackProvider

        //------------------------
        // SELECT
        //------------------------
        public abstract IDataReader SelectDocumentTrack(int iDocumentId);
        /// <summary>
        /// Count and paging for tracks take the same folder, user and portal, and paging appends
        /// sort expression, page number and page size.
        /// </summary>
        public abstract int SelectDocumentTrackCount(int iFolderId, int iDORVATORUserId, int iPortalId);
        public abstract IDataReader SelectDocumentTrackPaging(int iFolderId, int iDORVATORUserId, int iPortalId, string sSortExpression, int iPageNumber, int iPageSize);

        //------------------------
        // INSERT-DELETE
        //------------------------
        public abstract void InsertDocumentTrack(int iDocumentId, int iDORVATORUserID);

        /// <summary>
        /// Takes the same document and user pair that InsertDocumentTrack stored.
        /// </summary>
        public abstract void DeleteDocumentTrack(int iDocumentId, int iDORVATORUserID);
        #endregion DocumentTrackProvider

        #region DocumentStatsProvider

        //------------------------
        // SELECT
        //------------------------
        public abstract int SelectDocumentStatsCount(int iFolderId, int iDORVATORUserId, int iPortalId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd);
        /// <summary>
        /// Paging twin of SelectDocumentStatsCount with the same folder, user, portal and timestamp
        /// window, followed by sort and page arguments.
        /// </summary>
        public abstract IDataReader SelectDocumentStatsPaging(int iFolderId, int iDORVATORUserId, int iPortalId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd, string sSortExpression, int iPageNumber, int iPageSize);
        /// <summary>
        /// Takes one document id instead of a folder and portal, and has no paging arguments.
        /// </summary>
        public abstract IDataReader SelectDocumentStatsFK(int iDocumentId, int iDORVATORUserId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd);
        #endregion DocumentStatsProvider

        #region FolderStatsProvider

        //------------------------
        // SELECT
        //------------------------
        public abstract int SelectFolderStatsCount(int iDORVATORUserId, int iPortalId, DateTime oFolderStatsTimestampStart, DateTime oFolderStatsTimestampEnd);
        /// <summary>
        /// Same filters as SelectFolderStatsCount plus sort expression, page number and page size.
        /// </summary>
        public abstract IDataReader SelectFolderStatsPaging(int iDORVATORUserId, int iPortalId, DateTime oFolderStatsTimestampStart, DateTime oFolderStatsTimestampEnd, string sSortExpression, int iPageNumber, int iPageSize);
        /// <summary>
        /// Narrows the statistics window to one folder and user, without paging.
        /// </summary>
        public abstract IDataReader SelectFolderStatsFK(int iFolderId, int iDORVATORUserId, DateTime oFolderStatsTimestampStart, DateTime oFolderStatsTimestampEnd);
        #endregion FolderStatsProvider

        #region CategoryStatsProvider

        //------------------------
        // SELECT
        //------------------------
        public abstract int SelectCategoryStatsCount(int iDORVATORUserId, int iPortalId, DateTime oCategoryStatsTimestampStart, DateTime oCategoryStatsTimestampEnd);
        /// <summary>
        /// Same filters as SelectCategoryStatsCount plus sort expression, page number and page
        /// size.
        /// </summary>
        public abstract IDataReader SelectCategoryStatsPaging(int iDORVATORUserId, int iPortalId, DateTime oCategoryStatsTimestampStart, DateTime oCategoryStatsTimestampEnd, string sSortExpression, int iPageNumber, int iPageSize);
        /// <summary>
        /// Narrows the statistics window to one category and user, without paging.
        /// </summary>
        public abstract IDataReader SelectCategoryStatsFK(int iCategoryId, int iDORVATORUserId, DateTime oCategoryStatsTimestampStart, DateTime oCategoryStatsTimestampEnd);
        #endregion CategoryStatsProvider

        #region StatsProvider

        //------------------------
        // DELETE
        //------------------------
        public abstract void DeleteStats(DateTime oStatsTimestamp);
        #endregion StatsProvider


        #region Import Tasks
        /// <summary>
        /// Called first by DocumentLibraryImport.ImportDataAndDeleteOldModule, before any settings
        /// are renamed.
        /// </summary>
        public abstract void CopyDBDataFromPreviousVersion();

        /// <summary>
        /// The import calls RenameLocalSettings and then RenameGlobalSettings back to back.
        /// </summary>
        public abstract void RenameLocalSettings();

        public abstract void RenameGlobalSettings();

        /// <summary>
        /// The import passes "Document" after renaming files under a module's root folder on disk,
        /// and "DocumentModerate" after renaming files in a portal's moderation folder.
        /// </summary>
        public abstract void RenameFiles(string tableName);

        /// <summary>
        /// Called once for each definition of the old module, every time with the same new
        /// definition id.
        /// </summary>
        public abstract void UpdateModuleDefinition(int oldModuleDefId, int newModuleDefId);

        public abstract void RunUninstallScript(string uninstallScript);
        #endregion
    }
}
