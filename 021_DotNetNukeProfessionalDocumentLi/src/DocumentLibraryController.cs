using System;
using System.Collections;
using System.ComponentModel;
using System.Security;
using System.Web;
using System.IO;

using DotNetNuke;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Definitions;
using DotNetNuke.Framework;
using DotNetNuke.Instrumentation;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Services.Log.EventLog;
using DotNetNuke.Services.Search;

namespace DotNetNuke.Professional.DocumentLibrary
{
	/// <summary>
    /// The DocumentLibraryController class represents the custom object controller for 
    /// the DocumentLibrary module.
	/// </summary>
    public class DocumentLibraryController : ISearchable, IUpgradeable
	{
        #region Folder Methods

        /// <summary>
        /// Selects the folder from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The i folder id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The i dorvator user id.
        /// </param>
        /// <returns>
        /// The folder information.
        /// </returns>
        public DocumentLibraryInfoFolder SelectFolder(int iFolderId, int iDORVATORUserId)
        {
            // CBO.FillObject builds the object from the first row of the reader; when there is no
            // row the result is null, so callers must check for null.
            return (DocumentLibraryInfoFolder)CBO.FillObject(DataProvider.Instance().SelectFolder(iFolderId, iDORVATORUserId), typeof(DocumentLibraryInfoFolder));
        }

        /// <summary>
        /// Selects all folders by folder name and parent id.
        /// </summary>
        /// <param name="iFolderParentId">
        /// The i folder parent id.
        /// </param>
        /// <param name="sFolderName">
        /// The s folder name.
        /// </param>
        /// <returns>
        /// A <see cref="DocumentLibraryInfoFolder"/> instance with the folder values.
        /// </returns>
        public DocumentLibraryInfoFolder SelectFolderByFolderName(int iFolderParentId, string sFolderName)
        {
            return (DocumentLibraryInfoFolder)CBO.FillObject(DataProvider.Instance().SelectFolderByFolderName(iFolderParentId, sFolderName), typeof(DocumentLibraryInfoFolder));
        }

        /// <summary>
        /// Selects the root folder from the database.
        /// </summary>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// The root folder information.
        /// </returns>
        public DocumentLibraryInfoFolder SelectFolderRoot(int iPortalId)
        {
            return (DocumentLibraryInfoFolder)CBO.FillObject(DataProvider.Instance().SelectFolderRoot(iPortalId), typeof(DocumentLibraryInfoFolder));
        }

        /// <summary>
        /// Selects all folders from the database.
        /// </summary>
        /// <param name="bWithLevel">
        /// TRUE to include the folder level; otherwise FALSE.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolder'.
        /// </returns>
        public ArrayList SelectFolderAll(bool bWithLevel, int iPortalId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderAll(bWithLevel, iPortalId), typeof(DocumentLibraryInfoFolder));
        }

        /// <summary>
        /// Selects all children folders from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolder'.
        /// </returns>
        public ArrayList SelectFolderChildrenAll(int iFolderId, int iPortalId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderChildrenAll(iFolderId, iPortalId), typeof(DocumentLibraryInfoFolder));
        }

        /// <summary>
        /// Selects all folders and children folders from the database.
        /// </summary>
        /// <param name="bWithLevel">
        /// if set to <c>true</c> [b with level].
        /// </param>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolder'.
        /// </returns>
        public ArrayList SelectFolderAndChildrenAll(bool bWithLevel, int iFolderId, int iPortalId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderAndChildrenAll(bWithLevel, iFolderId, iPortalId), typeof(DocumentLibraryInfoFolder));
        }

        /// <summary>
        /// Selects the children, 1 level from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolder'.
        /// </returns>
        public ArrayList SelectFolderChildren1Level(int iFolderId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderChildren1Level(iFolderId), typeof(DocumentLibraryInfoFolder));
        }

        /// <summary>
        /// Selects all parent folders by folder id from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolder'.
        /// </returns>
        public ArrayList SelectFolderParents(int iFolderId, int iPortalId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderParents(iFolderId, iPortalId), typeof(DocumentLibraryInfoFolder));
        }

        /// <summary>
        /// Selects all folders (parents and children) containing the direct key.
        /// </summary>
        /// <param name="sFolderDirectKey">
        /// The direct key to search.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolder'.
        /// </returns>
        public ArrayList SelectFolderByDirectKey(string sFolderDirectKey, int iPortalId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderByDirectKey(sFolderDirectKey, iPortalId), typeof(DocumentLibraryInfoFolder));
        }

        /// <summary>
        /// Selects the value of a folder ModerateAll property from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// TRUE if the folder is moderated; otherwise FALSE.
        /// </returns>
        public bool SelectFolderModerate(int iFolderId, int iPortalId)
        {
            return DataProvider.Instance().SelectFolderModerate(iFolderId, iPortalId);
        }

        /// <summary>
        /// Selects the value of any folder ModerateAll property matching a DORVATOR user role.
        /// </summary>
        /// <param name="sDORVATORRoleNames">
        /// The DORVATOR user role names.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// TRUE if a folder with a ModerateAll property value of true; otherwise FALSE.
        /// </returns>
        public bool SelectFolderModerateAll(string[] sDORVATORRoleNames, int iDORVATORUserId, int iPortalId)
        {
            // With a null or empty role list the loop never runs and the result stays false.
            bool retValue = false;
            if (sDORVATORRoleNames != null)
            {
                foreach (string r in sDORVATORRoleNames)
                {
                    // This method returns at the FIRST TRUE result.
                    // We do not want to trigger a FALSE RETURN since the user MAY HAVE TRUE on another ROLE.
                    retValue = DataProvider.Instance().SelectFolderModerateAll(r, iDORVATORUserId, iPortalId);
                    // Stop at the first role that reports a moderated folder; a later false must
                    // not overwrite an earlier true.
                    if (retValue)
                        return true;
                }
            }
            // Reached only when no role returned true, so this is always false here.
            return retValue;
        }

        /// <summary>
        /// Inserts the folder to the database.
        /// </summary>
        /// <param name="iFolderParentId">
        /// The folder parent id.
        /// </param>
        /// <param name="sFolderName">
        /// Name of the folder.
        /// </param>
        /// <param name="sFolderPath">
        /// The folder path.
        /// </param>
        /// <param name="bFolderInheritSecurity">
        /// If set to <c>true</c> [folder inherit security].
        /// </param>
        /// <param name="bFolderDirectViewOnly">
        /// if set to <c>true</c> [folder direct view only].
        /// </param>
        /// <param name="sFolderDirectKey">
        /// The folder direct key.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// The folder id.
        /// </returns>
        public int InsertFolder(int iFolderParentId, string sFolderName, string sFolderPath, bool bFolderInheritSecurity, bool bFolderDirectViewOnly, string sFolderDirectKey, int iPortalId)
        {
            return DataProvider.Instance().InsertFolder(iFolderParentId, sFolderName, sFolderPath, bFolderInheritSecurity, bFolderDirectViewOnly, sFolderDirectKey, iPortalId);
        }

        /// <summary>
        /// Updates the folders in the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iFolderParentId">
        /// The folder parent id.
        /// </param>
        /// <param name="sFolderName">
        /// Name of the folder.
        /// </param>
        /// <param name="sFolderPath">
        /// The folder path.
        /// </param>
        /// <param name="bFolderInheritSecurity">
        /// If set to <c>true</c> [folder inherit security].
        /// </param>
        /// <param name="bFolderDirectViewOnly">
        /// if set to <c>true</c> [folder direct view only].
        /// </param>
        /// <param name="sFolderDirectKey">
        /// The folder direct key.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        public void UpdateFolder(int iFolderId, int iFolderParentId, string sFolderName, string sFolderPath, bool bFolderInheritSecurity, bool bFolderDirectViewOnly, string sFolderDirectKey, int iPortalId)
        {
            DataProvider.Instance().UpdateFolder(iFolderId, iFolderParentId, sFolderName, sFolderPath, bFolderInheritSecurity, bFolderDirectViewOnly, sFolderDirectKey, iPortalId);
        }

        /// <summary>
        /// Deletes the folder from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        public void DeleteFolder(int iFolderId, int iPortalId)
        {
            DataProvider.Instance().DeleteFolder(iFolderId, iPortalId);
        }

        /// <summary>
        /// Deletes all folders from the database.
        /// </summary>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        public void DeleteFolderAll(int iPortalId)
        {
            DataProvider.Instance().DeleteFolderAll(iPortalId);
        }

        /// <summary>
        /// Rebuilds the folders in the database.
        /// </summary>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        public void FolderRebuild(int iPortalId)
        {
            DataProvider.Instance().FolderRebuild(iPortalId);
        }

        /// <summary>
        /// Inserts the folder stats item to the track table in the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iTabModuleId">
        /// The tab module id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        /// <param name="sDORVATORUserFullName">
        /// Full name of the DORVATOR user.
        /// </param>
        public void InsertFolderStats(int iFolderId, int iTabModuleId, int iDORVATORUserId, string sDORVATORUserFullName)
        {
            DataProvider.Instance().InsertFolderStats(iFolderId, iTabModuleId, iDORVATORUserId, sDORVATORUserFullName);
        }

        /// <summary>
        /// Selects all folder DORVATOR roles by folder id from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolderDORVATORRole'.
        /// </returns>
        public ArrayList SelectFolderDORVATORRoleAssocByFolderId(int iFolderId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderDORVATORRoleAssocByFolderId(iFolderId), typeof(DocumentLibraryInfoFolderDORVATORRole));
        }

        /// <summary>
        /// Updates the folder DORVATOR roles association rows in the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="sSecurityInfo">
        /// The security info.
        /// </param>
        public void UpdateFolderDORVATORRoleAssoc(int iFolderId, string sSecurityInfo)
        {
            DataProvider.Instance().UpdateFolderDORVATORRoleAssoc(iFolderId, sSecurityInfo);
        }

        /// <summary>
        /// Selects a collection of DORVATOR users assigned for a specified folder from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolderDORVATORUser'.
        /// </returns>
        public ArrayList SelectFolderDORVATORUserAssocByFolderId(int iFolderId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderDORVATORUserAssocByFolderId(iFolderId), typeof(DocumentLibraryInfoFolderDORVATORUser));
        }

        /// <summary>
        /// Selects a collection of DORVATOR users assigned or inherited for a specified folder from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="bFolderInheritSecurity">
        /// if set to <c>true</c>, then select roles inherited from parent folder.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolderDORVATORUser'.
        /// </returns>
        public ArrayList SelectFolderDORVATORUserAssocByFolderId(int iFolderId, bool bFolderInheritSecurity)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderDORVATORUserAssocByFolderId(iFolderId, bFolderInheritSecurity), typeof(DocumentLibraryInfoFolderDORVATORUser));
        }

        /// <summary>
        /// Inserts the folder DORVATOR user association to the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        /// <param name="sDORVATORUserName">
        /// Name of the DORVATOR user.
        /// </param>
        public void InsertFolderDORVATORUserAssoc(int iFolderId, int iDORVATORUserId, string sDORVATORUserName)
        {
            DataProvider.Instance().InsertFolderDORVATORUserAssoc(iFolderId, iDORVATORUserId, sDORVATORUserName);
        }

        /// <summary>
        /// Deletes the folder DORVATOR user association from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        public void DeleteFolderDORVATORUserAssoc(int iFolderId, int iDORVATORUserId)
        {
            DataProvider.Instance().DeleteFolderDORVATORUserAssoc(iFolderId, iDORVATORUserId);
        }

        /// <summary>
        /// Updates the folder DORVATOR user association rows in the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="sSecurityInfo">
        /// The folder DORVATOR role assoc.
        /// </param>
        public void UpdateFolderDORVATORUserAssoc(int iFolderId, string sSecurityInfo)
        {
            DataProvider.Instance().UpdateFolderDORVATORUserAssoc(iFolderId, sSecurityInfo);
        }

        /// <summary>
        /// Inserts the folder track item to the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iDORVATORUserID">
        /// The dorvator user id.
        /// </param>
        public void InsertFolderTrack(int iFolderId, int iDORVATORUserID)
        {
            DataProvider.Instance().InsertFolderTrack(iFolderId, iDORVATORUserID);
        }

        /// <summary>
        /// Deletes the folder track item from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iDORVATORUserID">
        /// The dorvator user id.
        /// </param>
        public void DeleteFolderTrack(int iFolderId, int iDORVATORUserID)
        {
            DataProvider.Instance().DeleteFolderTrack(iFolderId, iDORVATORUserID);
        }

        #endregion

        #region Category Methods

        /// <summary>
        /// Selects the category from the database.
        /// </summary>
        /// <param name="iCategoryId">
        /// The category id.
        /// </param>
        /// <returns>
        /// The category information.
        /// </returns>
        public DocumentLibraryInfoCategory SelectCategory(int iCategoryId)
        {
            return (DocumentLibraryInfoCategory)CBO.FillObject(DataProvider.Instance().SelectCategory(iCategoryId), typeof(DocumentLibraryInfoCategory));
        }

        /// <summary>
        /// Selects the specified category by category name and parent id.
        /// </summary>
        /// <param name="iCategoryParentId">
        /// The i category parent id.
        /// </param>
        /// <param name="sCategoryName">
        /// The s category name.
        /// </param>
        /// <returns>
        /// A <see cref="DocumentLibraryInfoCategory"/> instance with the category values.
        /// </returns>
        public DocumentLibraryInfoCategory SelectCategoryByCategoryName(int iCategoryParentId, string sCategoryName)
        {
            return (DocumentLibraryInfoCategory)CBO.FillObject(DataProvider.Instance().SelectCategoryByCategoryName(iCategoryParentId, sCategoryName), typeof(DocumentLibraryInfoCategory));
        }

        /// <summary>
        /// Selects all categories from the database.
        /// </summary>
        /// <param name="bWithLevel">
        /// TRUE to include the category level; otherwise FALSE.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoCategory'.
        /// </returns>
        public ArrayList SelectCategoryAll(bool bWithLevel, int iPortalId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectCategoryAll(bWithLevel, iPortalId), typeof(DocumentLibraryInfoCategory));
        }

        /// <summary>
        /// Selects all category children from the database.
        /// </summary>
        /// <param name="iCategoryId">
        /// The category id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoCategory'.
        /// </returns>
        public ArrayList SelectCategoryChildrenAll(int iCategoryId, int iPortalId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectCategoryChildrenAll(iCategoryId, iPortalId), typeof(DocumentLibraryInfoCategory));
        }

        /// <summary>
        /// Selects all categories and category children from the database.
        /// </summary>
        /// <param name="bWithLevel">
        /// if set to <c>true</c> [b with level].
        /// </param>
        /// <param name="iCategoryId">
        /// The category id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoCategory'.
        /// </returns>
        public ArrayList SelectCategoryAndChildrenAll(bool bWithLevel, int iCategoryId, int iPortalId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectCategoryAndChildrenAll(bWithLevel, iCategoryId, iPortalId), typeof(DocumentLibraryInfoCategory));
        }

        /// <summary>
        /// Selects the children, 1 level from the database.
        /// </summary>
        /// <param name="iCategoryId">
        /// The category id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoCategory'.
        /// </returns>
        public ArrayList SelectCategoryChildren1Level(int iCategoryId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectCategoryChildren1Level(iCategoryId), typeof(DocumentLibraryInfoCategory));
        }

        /// <summary>
        /// Selects all categories assigned to a document from the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoCategory'.
        /// </returns>
        public ArrayList SelectCategoryByDocumentId(int iDocumentId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectCategoryByDocumentId(iDocumentId), typeof(DocumentLibraryInfoCategory));
        }

        /// <summary>
        /// Selects all categories assigned to a moderate document from the database.
        /// </summary>
        /// <param name="iDocumentModerateId">
        /// The document moderate id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoCategory'.
        /// </returns>
        public ArrayList SelectCategoryByDocumentModerateId(int iDocumentModerateId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectCategoryByDocumentModerateId(iDocumentModerateId), typeof(DocumentLibraryInfoCategory));
        }

        /// <summary>
        /// Selects all categories containing the direct key.
        /// </summary>
        /// <param name="sCategoryDirectKey">
        /// The direct key to search.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoCategory'.
        /// </returns>
        public ArrayList SelectCategoryByDirectKey(string sCategoryDirectKey, int iPortalId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectCategoryByDirectKey(sCategoryDirectKey, iPortalId), typeof(DocumentLibraryInfoCategory));
        }

        /// <summary>
        /// Inserts the category to the database.
        /// </summary>
        /// <param name="iCategoryParentId">
        /// The category parent id.
        /// </param>
        /// <param name="sCategoryName">
        /// Name of the category.
        /// </param>
        /// <param name="bCategoryInheritSecurity">
        /// If set to <c>true</c> [category inherit security].
        /// </param>
        /// <param name="bCategoryDirectViewOnly">
        /// if set to <c>true</c> [category direct view only].
        /// </param>
        /// <param name="sCategoryDirectKey">
        /// The category direct key.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <returns>
        /// The category id.
        /// </returns>
        public int InsertCategory(int iCategoryParentId, string sCategoryName, bool bCategoryInheritSecurity, bool bCategoryDirectViewOnly, string sCategoryDirectKey, int iPortalId)
        {
            return DataProvider.Instance().InsertCategory(iCategoryParentId, sCategoryName, bCategoryInheritSecurity, bCategoryDirectViewOnly, sCategoryDirectKey, iPortalId);
        }

        /// <summary>
        /// Updates the category in the database.
        /// </summary>
        /// <param name="iCategoryId">
        /// The category id.
        /// </param>
        /// <param name="iCategoryParentId">
        /// The category parent id.
        /// </param>
        /// <param name="sCategoryName">
        /// Name of the category.
        /// </param>
        /// <param name="bCategoryInheritSecurity">
        /// If set to <c>true</c> [category inherit security].
        /// </param>
        /// <param name="bCategoryDirectViewOnly">
        /// if set to <c>true</c> [category direct view only].
        /// </param>
        /// <param name="sCategoryDirectKey">
        /// The category direct key.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        public void UpdateCategory(int iCategoryId, int iCategoryParentId, string sCategoryName, bool bCategoryInheritSecurity, bool bCategoryDirectViewOnly, string sCategoryDirectKey, int iPortalId)
        {
            DataProvider.Instance().UpdateCategory(iCategoryId, iCategoryParentId, sCategoryName, bCategoryInheritSecurity, bCategoryDirectViewOnly, sCategoryDirectKey, iPortalId);
        }

        /// <summary>
        /// Deletes the category from the database.
        /// </summary>
        /// <param name="iCategoryId">
        /// The category id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        public void DeleteCategory(int iCategoryId, int iPortalId)
        {
            DataProvider.Instance().DeleteCategory(iCategoryId, iPortalId);
        }

        /// <summary>
        /// Inserts the category stats item to the track table in the database.
        /// </summary>
        /// <param name="iCategoryId">
        /// The category id.
        /// </param>
        /// <param name="iTabModuleId">
        /// The tab module id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        /// <param name="sDORVATORUserFullName">
        /// Full name of the DORVATOR user.
        /// </param>
        public void InsertCategoryStats(int iCategoryId, int iTabModuleId, int iDORVATORUserId, string sDORVATORUserFullName)
        {
            DataProvider.Instance().InsertCategoryStats(iCategoryId, iTabModuleId, iDORVATORUserId, sDORVATORUserFullName);
        }

        /// <summary>
        /// Rebuilds the category structure in the database.
        /// </summary>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        public void CategoryRebuild(int iPortalId)
        {
            DataProvider.Instance().CategoryRebuild(iPortalId);
        }

        /// <summary>
        /// Selects the category DORVATOR roles by category id from the database.
        /// </summary>
        /// <param name="iCategoryId">
        /// The category id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoCategoryDORVATORRole'.
        /// </returns>
        public ArrayList SelectCategoryDORVATORRoleAssocByCategoryId(int iCategoryId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectCategoryDORVATORRoleAssocByCategoryId(iCategoryId), typeof(DocumentLibraryInfoCategoryDORVATORRole));
        }

        /// <summary>
        /// Updates the category DORVATOR roles association rows in the database.
        /// </summary>
        /// <param name="iCategoryId">
        /// The category id.
        /// </param>
        /// <param name="sSecurityInfo">
        /// The category DORVATOR role assoc.
        /// </param>
        public void UpdateCategoryDORVATORRoleAssoc(int iCategoryId, string sSecurityInfo)
        {
            DataProvider.Instance().UpdateCategoryDORVATORRoleAssoc(iCategoryId, sSecurityInfo);
        }

        #endregion

        #region Document Methods

        /// <summary>
        /// Selects a count the documents from the database.
        /// </summary>
        /// <param name="iFolderOrCategoryId">
        /// The folder or category id.
        /// </param>
        /// <param name="bIsFolder">
        /// TRUE to select documents based on a Folder key, otherwise FALSE for Category key.
        /// </param>
        /// <param name="bIsFlatView">
        /// if set to <c>true</c> [folder flat view].
        /// </param>
        /// <param name="bIsEditable">
        /// if set to <c>true</c> [is editable].
        /// </param>
        /// <returns>
        /// The count of documents.
        /// </returns>
        public int SelectDocumentCount(int iFolderOrCategoryId, bool bIsFolder, bool bIsFlatView, bool bIsEditable)
        {
            return DataProvider.Instance().SelectDocumentCount(iFolderOrCategoryId, bIsFolder, bIsFlatView, bIsEditable);
        }

        /// <summary>
        /// Selects a page of documents from the database.
        /// </summary>
        /// <param name="iFolderOrCategoryId">
        /// The folder or category id.
        /// </param>
        /// <param name="sSortExpression">
        /// The sort expression.
        /// </param>
        /// <param name="iPageNumber">
        /// The page number.
        /// </param>
        /// <param name="iPageSize">
        /// Size of the page.
        /// </param>
        /// <param name="bIsFolder">
        /// TRUE to select documents based on a Folder key, otherwise FALSE for Category key.
        /// </param>
        /// <param name="bIsFlatView">
        /// if set to <c>true</c> [folder flat view].
        /// </param>
        /// <param name="iDORVATORUserID">
        /// The DORVATOR user id.
        /// </param>
        /// <param name="bIsEditable">
        /// if set to <c>true</c> [is editable].
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoDocument'.
        /// </returns>
        public ArrayList SelectDocumentPaging(int iFolderOrCategoryId, string sSortExpression, int iPageNumber, int iPageSize, bool bIsFolder, bool bIsFlatView, int iDORVATORUserID, bool bIsEditable)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectDocumentPaging(iFolderOrCategoryId, sSortExpression, iPageNumber, iPageSize, bIsFolder, bIsFlatView, iDORVATORUserID, bIsEditable), typeof(DocumentLibraryInfoDocument));
        }

        /// <summary>
        /// Selects the document from the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        /// <returns>
        /// The document information.
        /// </returns>
        public DocumentLibraryInfoDocument SelectDocument(int iDocumentId, int iDORVATORUserId)
        {
            return (DocumentLibraryInfoDocument)CBO.FillObject(DataProvider.Instance().SelectDocument(iDocumentId, iDORVATORUserId), typeof(DocumentLibraryInfoDocument));
        }

        /// <summary>
        /// Selects all documents from folder id.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoDocument'.
        /// </returns>
        public ArrayList SelectDocumentByFolderId(int iFolderId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectDocumentByFolderId(iFolderId), typeof(DocumentLibraryInfoDocument));
        }

        /// <summary>
        /// Selects all documents expiring before the current date.
        /// </summary>
        /// <param name="iPortalID">
        /// The portal id.
        /// </param>
        /// <returns>
        /// A collection of documents with a date expiration before current DataLibrary TimeZone date.
        /// </returns>
        public System.Collections.Generic.List<DocumentLibraryInfoDocument> SelectDocumentExpiration(int iPortalID)
        {
            // This uses the generic FillCollection and returns a typed list, unlike the other
            // collection selectors here that return an ArrayList.
            return CBO.FillCollection<DocumentLibraryInfoDocument>(DataProvider.Instance().SelectDocumentExpiration(iPortalID));
        }

        /// <summary>
        /// Updates the document values in the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="sDocumentName">
        /// Name of the document.
        /// </param>
        /// <param name="sDocumentNameInternal">
        /// Name of the document internal.
        /// </param>
        /// <param name="sDocumentDescription">
        /// The document description.
        /// </param>
        /// <param name="sCategoryIDs">
        /// The category ids.
        /// </param>
        /// <param name="iDORVATORUserID">
        /// The DORVATOR user ID.
        /// </param>
        /// <param name="sDORVATORUserName">
        /// Name of the DORVATOR user.
        /// </param>
        /// <param name="sDORVATORUserFullName">
        /// Full name of the DORVATOR user.
        /// </param>
        /// <param name="dDocumentDateExpiration">
        /// The document date expiration.
        /// </param>
        public void UpdateDocument(int iDocumentId, int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, DateTime dDocumentDateExpiration)
        {
            DataProvider.Instance().UpdateDocument(iDocumentId, iFolderId, sDocumentName, sDocumentNameInternal, sDocumentDescription, sCategoryIDs, iDORVATORUserID, sDORVATORUserName, sDORVATORUserFullName, dDocumentDateExpiration);
        }

        /// <summary>
        /// Updates the document values in the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        /// <param name="sDocumentName">
        /// Name of the document.
        /// </param>
        /// <param name="sDocumentDescription">
        /// The document description.
        /// </param>
        /// <param name="lDocumentSize">
        /// Size of the document.
        /// </param>
        /// <param name="dDocumentDateUploaded">
        /// The document date uploaded.
        /// </param>
        /// <param name="iDORVATORUserIDUploaded">
        /// uploaded by DORVATOR user id.
        /// </param>
        /// <param name="sDORVATORUserNameUploaded">
        /// uploaded by DORVATOR user name.
        /// </param>
        /// <param name="sDORVATORUserFullNameUploaded">
        /// Full name of the document DORVATOR user uploaded.
        /// </param>
        /// <param name="dDocumentDateModified">
        /// The document date modified.
        /// </param>
        /// <param name="iDORVATORUserIDModified">
        /// The ID of the DORVATOR user modified.
        /// </param>
        /// <param name="sDORVATORUserNameModified">
        /// Name of the DORVATOR user modified.
        /// </param>
        /// <param name="sDORVATORUserFullNameModified">
        /// Full name of the DORVATOR user modified.
        /// </param>
        /// <param name="dDocumentDateExpiration">
        /// The document date expiration.
        /// </param>
        public void UpdateDocumentFromVersion(int iDocumentId, string sDocumentName, string sDocumentDescription, Int64 lDocumentSize, DateTime dDocumentDateUploaded, int iDORVATORUserIDUploaded, string sDORVATORUserNameUploaded, string sDORVATORUserFullNameUploaded, DateTime dDocumentDateModified, int iDORVATORUserIDModified, string sDORVATORUserNameModified, string sDORVATORUserFullNameModified, DateTime dDocumentDateExpiration)
        {
            DataProvider.Instance().UpdateDocumentFromVersion(iDocumentId, sDocumentName, sDocumentDescription, lDocumentSize, dDocumentDateUploaded, iDORVATORUserIDUploaded, sDORVATORUserNameUploaded, sDORVATORUserFullNameUploaded, dDocumentDateModified, iDORVATORUserIDModified, sDORVATORUserNameModified, sDORVATORUserFullNameModified, dDocumentDateExpiration);
        }

        /// <summary>
        /// Updates the document names to secure files values in the database.
        /// </summary>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <param name="sDocumentExtension">
        /// The document extension.
        /// </param>
        /// <param name="bSecureFiles">
        /// if set to <c>true</c> [secure files].
        /// </param>
        public void UpdateDocumentNames(int iPortalId, string sDocumentExtension, bool bSecureFiles)
        {
            DataProvider.Instance().UpdateDocumentNames(iPortalId, sDocumentExtension, bSecureFiles);
        }

        /// <summary>
        /// Inserts the document to the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="sDocumentName">
        /// Name of the document.
        /// </param>
        /// <param name="sDocumentNameInternal">
        /// Name of the document internal.
        /// </param>
        /// <param name="sDocumentDescription">
        /// The document description.
        /// </param>
        /// <param name="lDocumentSize">
        /// Size of the document.
        /// </param>
        /// <param name="sCategoryIDs">
        /// The category ids.
        /// </param>
        /// <param name="iDORVATORUserID">
        /// The DORVATOR user ID.
        /// </param>
        /// <param name="sDORVATORUserName">
        /// Name of the DORVATOR user.
        /// </param>
        /// <param name="sDORVATORUserFullName">
        /// Full name of the DORVATOR user.
        /// </param>
        /// <param name="dDocumentDateExpiration">
        /// The document date expiration.
        /// </param>
        /// <returns>
        /// The document id.
        /// </returns>
        public int InsertDocument(int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, Int64 lDocumentSize, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, DateTime dDocumentDateExpiration)
        {
            return DataProvider.Instance().InsertDocument(iFolderId, sDocumentName, sDocumentNameInternal, sDocumentDescription, lDocumentSize, sCategoryIDs, iDORVATORUserID, sDORVATORUserName, sDORVATORUserFullName, dDocumentDateExpiration);
        }

        /// <summary>
        /// Deletes the document from the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        public void DeleteDocument(int iDocumentId)
        {
            DataProvider.Instance().DeleteDocument(iDocumentId);
        }

        /// <summary>
        /// Inserts the document stats item to the track table in the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        /// <param name="iTabModuleId">
        /// The tab module id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        /// <param name="sDORVATORUserFullName">
        /// Full name of the DORVATOR user.
        /// </param>
        public void InsertDocumentStats(int iDocumentId, int iTabModuleId, int iDORVATORUserId, string sDORVATORUserFullName)
        {
            DataProvider.Instance().InsertDocumentStats(iDocumentId, iTabModuleId, iDORVATORUserId, sDORVATORUserFullName);
        }

        /// <summary>
        /// Selects the document by the document name.
        /// </summary>
        /// <param name="sDocumentName">
        /// Name of the document.
        /// </param>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <returns>
        /// The document information.
        /// </returns>
        public DocumentLibraryInfoDocument SelectDocumentByDocumentName(string sDocumentName, int iFolderId)
        {
            return (DocumentLibraryInfoDocument)CBO.FillObject(DataProvider.Instance().SelectDocumentByDocumentName(sDocumentName, iFolderId), typeof(DocumentLibraryInfoDocument));
        }

        #endregion

        #region Document Version Methods

        /// <summary>
        /// Selects the document version from the database.
        /// </summary>
        /// <param name="iDocumentVersionId">
        /// The document version id.
        /// </param>
        /// <returns>
        /// The document version information.
        /// </returns>
        public DocumentLibraryInfoDocument SelectDocumentVersion(int iDocumentVersionId)
        {
            return (DocumentLibraryInfoDocument)CBO.FillObject(DataProvider.Instance().SelectDocumentVersion(iDocumentVersionId), typeof(DocumentLibraryInfoDocument));
        }

        /// <summary>
        /// Selects the document version count from the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        /// <returns>
        /// The document version count.
        /// </returns>
        public int SelectDocumentVersionCount(int iDocumentId)
        {
            return DataProvider.Instance().SelectDocumentVersionCount(iDocumentId);
        }

        /// <summary>
        /// Selects a document versions by document id from the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoDocument'.
        /// </returns>
        public ArrayList SelectDocumentVersionByDocumentId(int iDocumentId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectDocumentVersionByDocumentId(iDocumentId), typeof(DocumentLibraryInfoDocument));
        }

        /// <summary>
        /// Selects a page of document versions by document id from the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        /// <param name="sSortExpression">
        /// The sort expression.
        /// </param>
        /// <param name="iPageNumber">
        /// The page number.
        /// </param>
        /// <param name="iPageSize">
        /// Size of the page.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoDocument'.
        /// </returns>
        public ArrayList SelectDocumentVersionPaging(int iDocumentId, string sSortExpression, int iPageNumber, int iPageSize)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectDocumentVersionPaging(iDocumentId, sSortExpression, iPageNumber, iPageSize), typeof(DocumentLibraryInfoDocument));
        }

        /// <summary>
        /// Inserts the document version to the database.
        /// </summary>
        /// <param name="iDocumentId">The document id.</param>
        /// <param name="sDocumentName">Name of the document.</param>
        /// <param name="sDocumentNameInternal">Name of the document internal.</param>
        /// <param name="sDocumentDescription">The document description.</param>
        /// <param name="lDocumentSize">Size of the document.</param>
        /// <param name="dDocumentDateUploaded">The document date uploaded.</param>
        /// <param name="iDORVATORUserIDUploaded">uploaded by DORVATOR user id.</param>
        /// <param name="sDORVATORUserNameUploaded">uploaded by DORVATOR user name.</param>
        /// <param name="sDORVATORUserFullNameUploaded">Full name of the document DORVATOR user uploaded.</param>
        /// <param name="dDocumentDateModified">The document date modified.</param>
        /// <param name="iDORVATORUserIDModified">The ID of the DORVATOR user modified.</param>
        /// <param name="sDORVATORUserNameModified">Name of the DORVATOR user modified.</param>
        /// <param name="sDORVATORUserFullNameModified">Full name of the DORVATOR user modified.</param>
        /// <param name="dDocumentDateExpiration">The document date expiration.</param>
        /// <returns>The document version id.</returns>
        public int InsertDocumentVersion(int iDocumentId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, Int64 lDocumentSize, DateTime dDocumentDateUploaded, int iDORVATORUserIDUploaded, string sDORVATORUserNameUploaded, string sDORVATORUserFullNameUploaded, DateTime dDocumentDateModified, int iDORVATORUserIDModified, string sDORVATORUserNameModified, string sDORVATORUserFullNameModified, DateTime dDocumentDateExpiration)
        {
            return DataProvider.Instance().InsertDocumentVersion(iDocumentId, sDocumentName, sDocumentNameInternal, sDocumentDescription, lDocumentSize, dDocumentDateUploaded, iDORVATORUserIDUploaded, sDORVATORUserNameUploaded, sDORVATORUserFullNameUploaded, dDocumentDateModified, iDORVATORUserIDModified, sDORVATORUserNameModified, sDORVATORUserFullNameModified, dDocumentDateExpiration);
        }

        /// <summary>
        /// Deletes the document version from the database.
        /// </summary>
        /// <param name="iDocumentVersionId">The document version id.</param>
        public void DeleteDocumentVersion(int iDocumentVersionId)
        {
            DataProvider.Instance().DeleteDocumentVersion(iDocumentVersionId);
        }

        /// <summary>
        /// Deletes the versions that exceed the maximum number of versions
        /// for every document.
        /// </summary>
        /// <param name="maxVersions"></param>
        public void DeleteExtraVersions(int maxVersions)
        {
            // Only documents that the data layer reports as having more than maxVersions versions
            // are visited, which keeps the per-document query off documents that need no pruning.
            ArrayList documents = CBO.FillCollection(DataProvider.Instance().SelectDocumentsWithExtraVersions(maxVersions), typeof(DocumentLibraryInfoDocument));
            foreach(DocumentLibraryInfoDocument dn in documents)
            {
                // Each document is pruned on its own, so an error logged for one document does not
                // stop the others.
                DeleteDocumentExtraVersions(maxVersions, dn.DocumentId);
            }
        }

        /// <summary>
        /// Deletes the versions beyond the maximum number of versions for the specified document.
        /// </summary>
        /// <param name="maxVersions"></param>
        /// <param name="documentId"></param>
        public void DeleteDocumentExtraVersions(int maxVersions, int documentId)
        {
            // An empty sort expression, page 1 and a page size of Int32.MaxValue fetch every
            // version of the document in a single page.
            ArrayList versions = SelectDocumentVersionPaging(documentId, "", 1, Int32.MaxValue);
            // Versions are read in the default order with no size limit, so every version past the
            // first maxVersions entries is pruned; with maxVersions 3 and 5 versions, entries at
            // index 3 and 4 are removed. Which versions survive depends entirely on the order the
            // paging query returns.
            for (int i = maxVersions; i < versions.Count; i++)
            {
                DocumentLibraryInfoDocument dl = (DocumentLibraryInfoDocument)versions[i];
                string path = Security.VersioningFolderPath;
                // The stored file name is joined to the versioning folder with a backslash, so the
                // path is only well formed when the folder path has no trailing separator.
                string fullFileName = path + @"\" + dl.DocumentNameInternal;
                try
                {
                    // The stored file is deleted before the database row, so if the file delete
                    // throws, the row stays and the version is still listed; File.Delete does not
                    // throw when the file is already missing, so a lost file still lets the row be
                    // removed.
                    File.Delete(fullFileName);
                    DeleteDocumentVersion(dl.DocumentVersionId);
                }
                catch (Exception ex)
                {
                    // A failure on one version is logged and the loop moves on, so one bad file
                    // does not stop the remaining surplus versions from being pruned.
                    DorvatorLog.Error(ex);
                }
            }
        }

        #endregion

        #region Document Moderate Methods

        /// <summary>
        /// Selects the document waiting to be moderated from the database.
        /// </summary>
        /// <param name="iDocumentModerateId">
        /// The document moderate id.
        /// </param>
        /// <returns>
        /// The document information.
        /// </returns>
        public DocumentLibraryInfoDocument SelectDocumentModerate(int iDocumentModerateId)
        {
            return (DocumentLibraryInfoDocument)CBO.FillObject(DataProvider.Instance().SelectDocumentModerate(iDocumentModerateId), typeof(DocumentLibraryInfoDocument));
        }

        /// <summary>
        /// Selects the document being moderated from the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        /// <returns>
        /// The document information.
        /// </returns>
        public DocumentLibraryInfoDocument SelectDocumentModerateByDocumentId(int iDocumentId)
        {
            return (DocumentLibraryInfoDocument)CBO.FillObject(DataProvider.Instance().SelectDocumentModerateByDocumentId(iDocumentId), typeof(DocumentLibraryInfoDocument));
        }

        /// <summary>
        /// Selects the document being moderated by name from the database.
        /// </summary>
        /// <param name="sDocumentName">
        /// Name of the document.
        /// </param>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <returns>
        /// The document information.
        /// </returns>
        public DocumentLibraryInfoDocument SelectDocumentModerateByDocumentName(string sDocumentName, int iFolderId)
        {
            return (DocumentLibraryInfoDocument)CBO.FillObject(DataProvider.Instance().SelectDocumentModerateByDocumentName(sDocumentName, iFolderId), typeof(DocumentLibraryInfoDocument));
        }

        /// <summary>
        /// Selects the document being moderated count from the database.
        /// </summary>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <param name="oDocumentStatsTimestampStart">
        /// The o document stats timestamp start.
        /// </param>
        /// <param name="oDocumentStatsTimestampEnd">
        /// The o document stats timestamp end.
        /// </param>
        /// <param name="iDocumentModerateStatus">
        /// The document moderate status
        /// </param>
        /// <param name="iDORVATORUserIdMod">
        /// The user id that was used to moderate the document.
        /// </param>
        /// <param name="sDORVATORUserRoles">
        /// The roles of the user that was used to moderate the document.
        /// </param>
        /// <returns>
        /// The document being moderated count.
        /// </returns>
        public int SelectDocumentModerateCount(int iDORVATORUserId, int iPortalId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd, int iDocumentModerateStatus, int iDORVATORUserIdMod, string sDORVATORUserRoles)
        {
            return DataProvider.Instance().SelectDocumentModerateCount(iDORVATORUserId, iPortalId, oDocumentStatsTimestampStart, oDocumentStatsTimestampEnd, iDocumentModerateStatus, iDORVATORUserIdMod, sDORVATORUserRoles);
        }

        /// <summary>
        /// Selects a page of documents being moderated from the database.
        /// </summary>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <param name="oDocumentStatsTimestampStart">
        /// The o document stats timestamp start.
        /// </param>
        /// <param name="oDocumentStatsTimestampEnd">
        /// The o document stats timestamp end.
        /// </param>
        /// <param name="sSortExpression">
        /// The sort expression.
        /// </param>
        /// <param name="iPageNumber">
        /// The page number.
        /// </param>
        /// <param name="iPageSize">
        /// Size of the page.
        /// </param>
        /// <param name="iDocumentModerateStatus">
        /// The document moderate status
        /// </param>
        /// <param name="iDORVATORUserIdMod">
        /// The user id that was used to moderate the document.
        /// </param>
        /// <param name="sDORVATORUserRoles">
        /// The roles of the user that was used to moderate the document.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoDocument'.
        /// </returns>
        public ArrayList SelectDocumentModeratePaging(int iDORVATORUserId, int iPortalId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd, string sSortExpression, int iPageNumber, int iPageSize, int iDocumentModerateStatus, int iDORVATORUserIdMod, string sDORVATORUserRoles)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectDocumentModeratePaging(iDORVATORUserId, iPortalId, oDocumentStatsTimestampStart, oDocumentStatsTimestampEnd, sSortExpression, iPageNumber, iPageSize, iDocumentModerateStatus, iDORVATORUserIdMod, sDORVATORUserRoles), typeof(DocumentLibraryInfoDocument));
        }

        /// <summary>
        /// Updates the document moderate values in the database.
        /// </summary>
        /// <param name="iDocumentModerateId">The document moderate id.</param>
        /// <param name="iFolderId">The folder id.</param>
        /// <param name="sDocumentName">Name of the document.</param>
        /// <param name="sDocumentNameInternal">Name of the document internal.</param>
        /// <param name="sDocumentDescription">The document description.</param>
        /// <param name="sCategoryIDs">The category ids.</param>
        /// <param name="iDORVATORUserID">The DORVATOR user ID.</param>
        /// <param name="sDORVATORUserName">Name of the DORVATOR user.</param>
        /// <param name="sDORVATORUserFullName">Full name of the DORVATOR user.</param>
        /// <param name="iDocumentModerateStatus">The i document moderate status.</param>
        /// <param name="dDocumentDateExpiration">The document date expiration.</param>
        public void UpdateDocumentModerate(int iDocumentModerateId, int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, Security.DocumentModerateStatus iDocumentModerateStatus, DateTime dDocumentDateExpiration)
        {
            // The status enum is converted to its integer value for storage, so reordering or
            // renumbering the enum members changes the meaning of rows already stored.
            DataProvider.Instance().UpdateDocumentModerate(iDocumentModerateId, iFolderId, sDocumentName, sDocumentNameInternal, sDocumentDescription, sCategoryIDs, iDORVATORUserID, sDORVATORUserName, sDORVATORUserFullName, Convert.ToInt32(iDocumentModerateStatus), dDocumentDateExpiration);
        }

        /// <summary>
        /// Inserts the document moderate to the database.
        /// </summary>
        /// <param name="iDocumentId">The i document id.</param>
        /// <param name="iFolderId">The folder id.</param>
        /// <param name="sDocumentName">Name of the document.</param>
        /// <param name="sDocumentNameInternal">Name of the document internal.</param>
        /// <param name="sDocumentDescription">The document description.</param>
        /// <param name="lDocumentSize">The document size.</param>
        /// <param name="sCategoryIDs">The category ids.</param>
        /// <param name="iDORVATORUserID">The DORVATOR user ID.</param>
        /// <param name="sDORVATORUserName">Name of the DORVATOR user.</param>
        /// <param name="sDORVATORUserFullName">Full name of the DORVATOR user.</param>
        /// <param name="iDocumentModerateStatus">The i document moderate status.</param>
        /// <param name="dDocumentDateExpiration">The document date expiration.</param>
        /// <returns>The document moderate id.</returns>
        public int InsertDocumentModerate(int iDocumentId, int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, Int64 lDocumentSize, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, Security.DocumentModerateStatus iDocumentModerateStatus, DateTime dDocumentDateExpiration)
        {
            // The status is stored as the enum's integer value, the same as in
            // UpdateDocumentModerate, so both must keep the same enum numbering.
            return DataProvider.Instance().InsertDocumentModerate(iDocumentId, iFolderId, sDocumentName, sDocumentNameInternal, sDocumentDescription, lDocumentSize, sCategoryIDs, iDORVATORUserID, sDORVATORUserName, sDORVATORUserFullName, Convert.ToInt32(iDocumentModerateStatus), dDocumentDateExpiration);
        }

        /// <summary>
        /// Deletes the document moderate from the database.
        /// </summary>
        /// <param name="iDocumentModerateId">The i document moderate id.</param>
        public void DeleteDocumentModerate(int iDocumentModerateId)
        {
            DataProvider.Instance().DeleteDocumentModerate(iDocumentModerateId);
        }

        #endregion

        #region Stat Methods

        /// <summary>
        /// Selects all document trackings by document id.
        /// </summary>
        /// <param name="iDocumentId">
        /// The i document id.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoDocumentTrack'.
        /// </returns>
        public ArrayList SelectDocumentTrack(int iDocumentId)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectDocumentTrack(iDocumentId), typeof(DocumentLibraryInfoDocumentTrack));
        }

        /// <summary>
        /// Selects a count of all document trackings in the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The i folder id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The i dorvator user id.
        /// </param>
        /// <param name="iPortalId">
        /// The i portal id.
        /// </param>
        /// <returns>
        /// The count of all document trackings.
        /// </returns>
        public int SelectDocumentTrackCount(int iFolderId, int iDORVATORUserId, int iPortalId)
        {
            return DataProvider.Instance().SelectDocumentTrackCount(iFolderId, iDORVATORUserId, iPortalId);
        }

        /// <summary>
        /// Selects a page of document trackings from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The folder id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        /// <param name="iPortalId">
        /// The portal id.
        /// </param>
        /// <param name="sSortExpression">
        /// The sort expression.
        /// </param>
        /// <param name="iPageNumber">
        /// The page number.
        /// </param>
        /// <param name="iPageSize">
        /// Size of the page.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoDocumentStats'.
        /// </returns>
        public ArrayList SelectDocumentTrackPaging(int iFolderId, int iDORVATORUserId, int iPortalId, string sSortExpression, int iPageNumber, int iPageSize)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectDocumentTrackPaging(iFolderId, iDORVATORUserId, iPortalId, sSortExpression, iPageNumber, iPageSize), typeof(DocumentLibraryInfoDocumentStats));
        }

        /// <summary>
        /// Inserts the document tracking in the database.
        /// </summary>
        /// <param name="iDocumentId">
        ///  The document id.
        /// </param>
        /// <param name="iDORVATORUserID">
        ///  The DORVATOR user id.
        /// </param>
        public void InsertDocumentTrack(int iDocumentId, int iDORVATORUserID)
        {
            DataProvider.Instance().InsertDocumentTrack(iDocumentId, iDORVATORUserID);
        }

        /// <summary>
        /// Deletes the document tracking from the database.
        /// </summary>
        /// <param name="iDocumentId">
        ///  The document id.
        /// </param>
        /// <param name="iDORVATORUserID">
        ///  The DORVATOR user id.
        /// </param>
        public void DeleteDocumentTrack(int iDocumentId, int iDORVATORUserID)
        {
            DataProvider.Instance().DeleteDocumentTrack(iDocumentId, iDORVATORUserID);
        }

        /// <summary>
        /// Deletes the statistics from the database.
        /// </summary>
        /// <param name="oStatsTimestamp">
        /// The o stats timestamp.
        /// </param>
        public void DeleteStats(DateTime oStatsTimestamp)
        {
            DataProvider.Instance().DeleteStats(oStatsTimestamp);
        }

        #region Document Stats Methods

        /// <summary>
        /// Selects the document stats count from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The i folder id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The i dorvator user id.
        /// </param>
        /// <param name="iPortalId">
        /// The i portal id.
        /// </param>
        /// <param name="oDocumentStatsTimestampStart">
        /// The o document stats timestamp start.
        /// </param>
        /// <param name="oDocumentStatsTimestampEnd">
        /// The o document stats timestamp end.
        /// </param>
        /// <returns>
        /// The documents stat count.
        /// </returns>
        public int SelectDocumentStatsCount(int iFolderId, int iDORVATORUserId, int iPortalId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd)
        {
            return DataProvider.Instance().SelectDocumentStatsCount(iFolderId, iDORVATORUserId, iPortalId, oDocumentStatsTimestampStart, oDocumentStatsTimestampEnd);
        }

        /// <summary>
        /// Selects the document stats paging from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The i folder id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The i dorvator user id.
        /// </param>
        /// <param name="iPortalId">
        /// The i portal id.
        /// </param>
        /// <param name="oDocumentStatsTimestampStart">
        /// The o document stats timestamp start.
        /// </param>
        /// <param name="oDocumentStatsTimestampEnd">
        /// The o document stats timestamp end.
        /// </param>
        /// <param name="sSortExpression">
        /// The s sort expression.
        /// </param>
        /// <param name="iPageNumber">
        /// The i page number.
        /// </param>
        /// <param name="iPageSize">
        /// The i page size.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoDocumentStats'.
        /// </returns>
        public ArrayList SelectDocumentStatsPaging(int iFolderId, int iDORVATORUserId, int iPortalId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd, string sSortExpression, int iPageNumber, int iPageSize)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectDocumentStatsPaging(iFolderId, iDORVATORUserId, iPortalId, oDocumentStatsTimestampStart, oDocumentStatsTimestampEnd, sSortExpression, iPageNumber, iPageSize), typeof(DocumentLibraryInfoDocumentStats));
        }

        /// <summary>
        /// Selects the document stats fk from the database.
        /// </summary>
        /// <param name="iDocumentId">
        /// The document id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The DORVATOR user id.
        /// </param>
        /// <param name="oDocumentStatsTimestampStart">
        /// The o document stats timestamp start.
        /// </param>
        /// <param name="oDocumentStatsTimestampEnd">
        /// The o document stats timestamp end.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoDocumentStats'.
        /// </returns>
        public ArrayList SelectDocumentStatsFK(int iDocumentId, int iDORVATORUserId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectDocumentStatsFK(iDocumentId, iDORVATORUserId, oDocumentStatsTimestampStart, oDocumentStatsTimestampEnd), typeof(DocumentLibraryInfoDocumentStats));
        }

        #endregion

        #region Folder Stats Methods

        /// <summary>
        /// Selects a count of all folder statistics from the database.
        /// </summary>
        /// <param name="iDORVATORUserId">
        /// The i dorvator user id.
        /// </param>
        /// <param name="iPortalId">
        /// The i portal id.
        /// </param>
        /// <param name="oFolderStatsTimestampStart">
        /// The o folder stats timestamp start.
        /// </param>
        /// <param name="oFolderStatsTimestampEnd">
        /// The o folder stats timestamp end.
        /// </param>
        /// <returns>
        /// TheAll folder statistics count.
        /// </returns>
        public int SelectFolderStatsCount(int iDORVATORUserId, int iPortalId, DateTime oFolderStatsTimestampStart, DateTime oFolderStatsTimestampEnd)
        {
            return DataProvider.Instance().SelectFolderStatsCount(iDORVATORUserId, iPortalId, oFolderStatsTimestampStart, oFolderStatsTimestampEnd);
        }

        /// <summary>
        /// Selects a page of folder statistics from the database.
        /// </summary>
        /// <param name="iDORVATORUserId">
        /// The i dorvator user id.
        /// </param>
        /// <param name="iPortalId">
        /// The i portal id.
        /// </param>
        /// <param name="oFolderStatsTimestampStart">
        /// The o folder stats timestamp start.
        /// </param>
        /// <param name="oFolderStatsTimestampEnd">
        /// The o folder stats timestamp end.
        /// </param>
        /// <param name="sSortExpression">
        /// The s sort expression.
        /// </param>
        /// <param name="iPageNumber">
        /// The i page number.
        /// </param>
        /// <param name="iPageSize">
        /// The i page size.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolderStats'.
        /// </returns>
        public ArrayList SelectFolderStatsPaging(int iDORVATORUserId, int iPortalId, DateTime oFolderStatsTimestampStart, DateTime oFolderStatsTimestampEnd, string sSortExpression, int iPageNumber, int iPageSize)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderStatsPaging(iDORVATORUserId, iPortalId, oFolderStatsTimestampStart, oFolderStatsTimestampEnd, sSortExpression, iPageNumber, iPageSize), typeof(DocumentLibraryInfoFolderStats));
        }

        /// <summary>
        /// Selects the folder stats fk from the database.
        /// </summary>
        /// <param name="iFolderId">
        /// The i folder id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The i dorvator user id.
        /// </param>
        /// <param name="oFolderStatsTimestampStart">
        /// The o folder stats timestamp start.
        /// </param>
        /// <param name="oFolderStatsTimestampEnd">
        /// The o folder stats timestamp end.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoFolderStats'.
        /// </returns>
        public ArrayList SelectFolderStatsFK(int iFolderId, int iDORVATORUserId, DateTime oFolderStatsTimestampStart, DateTime oFolderStatsTimestampEnd)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectFolderStatsFK(iFolderId, iDORVATORUserId, oFolderStatsTimestampStart, oFolderStatsTimestampEnd), typeof(DocumentLibraryInfoFolderStats));
        }

        #endregion

        #region Category Stats Methods

        /// <summary>
        /// Selects the count of all category statistics from the database.
        /// </summary>
        /// <param name="iDORVATORUserId">
        /// The i dorvator user id.
        /// </param>
        /// <param name="iPortalId">
        /// The i portal id.
        /// </param>
        /// <param name="oCategoryStatsTimestampStart">
        /// The o category stats timestamp start.
        /// </param>
        /// <param name="oCategoryStatsTimestampEnd">
        /// The o category stats timestamp end.
        /// </param>
        /// <returns>
        /// The all category statistics count.
        /// </returns>
        public int SelectCategoryStatsCount(int iDORVATORUserId, int iPortalId, DateTime oCategoryStatsTimestampStart, DateTime oCategoryStatsTimestampEnd)
        {
            return DataProvider.Instance().SelectCategoryStatsCount(iDORVATORUserId, iPortalId, oCategoryStatsTimestampStart, oCategoryStatsTimestampEnd);
        }

        /// <summary>
        /// Selects a page of category statistics from the database.
        /// </summary>
        /// <param name="iDORVATORUserId">
        /// The i dorvator user id.
        /// </param>
        /// <param name="iPortalId">
        /// The i portal id.
        /// </param>
        /// <param name="oCategoryStatsTimestampStart">
        /// The o category stats timestamp start.
        /// </param>
        /// <param name="oCategoryStatsTimestampEnd">
        /// The o category stats timestamp end.
        /// </param>
        /// <param name="sSortExpression">
        /// The s sort expression.
        /// </param>
        /// <param name="iPageNumber">
        /// The i page number.
        /// </param>
        /// <param name="iPageSize">
        /// The i page size.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoCategoryStats'.
        /// </returns>
        public ArrayList SelectCategoryStatsPaging(int iDORVATORUserId, int iPortalId, DateTime oCategoryStatsTimestampStart, DateTime oCategoryStatsTimestampEnd, string sSortExpression, int iPageNumber, int iPageSize)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectCategoryStatsPaging(iDORVATORUserId, iPortalId, oCategoryStatsTimestampStart, oCategoryStatsTimestampEnd, sSortExpression, iPageNumber, iPageSize), typeof(DocumentLibraryInfoCategoryStats));
        }

        /// <summary>
        /// Selects the Category stats fk from the database.
        /// </summary>
        /// <param name="iCategoryId">
        /// The i Category id.
        /// </param>
        /// <param name="iDORVATORUserId">
        /// The i dorvator user id.
        /// </param>
        /// <param name="oCategoryStatsTimestampStart">
        /// The o Category stats timestamp start.
        /// </param>
        /// <param name="oCategoryStatsTimestampEnd">
        /// The o Category stats timestamp end.
        /// </param>
        /// <returns>
        /// A collection of 'DocumentLibraryInfoCategoryStats'.
        /// </returns>
        public ArrayList SelectCategoryStatsFK(int iCategoryId, int iDORVATORUserId, DateTime oCategoryStatsTimestampStart, DateTime oCategoryStatsTimestampEnd)
        {
            return CBO.FillCollection(DataProvider.Instance().SelectCategoryStatsFK(iCategoryId, iDORVATORUserId, oCategoryStatsTimestampStart, oCategoryStatsTimestampEnd), typeof(DocumentLibraryInfoCategoryStats));
        }

        #endregion

        #endregion

        #region Optional Interfaces

        /// <summary>
        /// Gets the search items.
        /// </summary>
        /// <param name="oModuleInfo">
        /// The module info of the instance.
        /// </param>
        /// <returns>
        /// The searchable items.
        /// </returns>
        public SearchItemInfoCollection GetSearchItems(ModuleInfo oModuleInfo)
        {
            bool bIsSearchEnabled = false;

            // Get the Search Enabled setting.
            ModuleController oControllerPage = new ModuleController();
            Hashtable htSettingsPage = oControllerPage.GetModuleSettings(oModuleInfo.ModuleID);
            // A missing setting leaves search disabled, so a module that was never configured
            // produces no search items.
            if (htSettingsPage["dl_DORVATORSearchEnabled"] != null)
            {
                try
                {
                    // An empty setting string is treated like a missing one instead of being
                    // passed to Boolean.Parse, which would throw on it.
                    if ((string)htSettingsPage["dl_DORVATORSearchEnabled"] != string.Empty)
                    {
                        // Boolean.Parse accepts only "True" or "False" in any letter case, with
                        // surrounding white space allowed; any other text throws and falls through
                        // to the catch below.
                        bIsSearchEnabled = Boolean.Parse((string)htSettingsPage["dl_DORVATORSearchEnabled"]);
                    }
                }
                catch (Exception exc)
                {
                    Exceptions.LogException(exc);
                    // A setting that cannot be parsed is logged and counts as disabled, so bad
                    // configuration removes the module from search instead of breaking indexing.
                    bIsSearchEnabled = false;
                }
            }

            // Turning search off also clears entries indexed earlier for this module, so stale
            // results do not remain after the setting changes.
            if (bIsSearchEnabled == false)
            {
                // Delete Search Items if the setting is turned off
                try 
                {
                    DotNetNuke.Data.DataProvider.Instance().DeleteSearchItems(oModuleInfo.ModuleID);
                }
                catch (Exception exc) 
                {
                    // A failure to clear old items is only logged; the method still returns null
                    // so no new items are indexed.
                    Exceptions.LogException(exc);
                }
                // Returning null instead of an empty collection is the signal for no search items.
                return null;
            }
            else
            {
                ModuleDefinitionInfo oModuleDefInfo = DotNetNuke.Entities.Modules.Definitions.ModuleDefinitionController.GetModuleDefinitionByID(oModuleInfo.ModuleDefID);
                // Search items are produced only for module definitions whose friendly name is
                // exactly "DocumentLibrary"; the comparison is case-sensitive, and any other
                // definition gets null.
                if(oModuleDefInfo != null && oModuleDefInfo.FriendlyName == "DocumentLibrary")
                {
                    // sets controller for the document library
                    DocumentLibraryController oController = new DocumentLibraryController();

                    // declare collection for folders and searchable collections
                    ArrayList oArrayListFolders = new ArrayList();
                    SearchItemInfoCollection oSearchItemInfoCollection = new SearchItemInfoCollection();

                    // get folders
                    oArrayListFolders = oController.SelectFolderAll(false, oModuleInfo.PortalID);
                    // Every folder in the portal is indexed, not only folders under this module
                    // instance, so each document library module on the portal adds the whole
                    // portal's documents under its own module id.
                    foreach (object oObj in oArrayListFolders)
                    {
                        DocumentLibraryInfoFolder oInfoFolder = (DocumentLibraryInfoFolder)oObj;

                        // get the documents based on the folder id
                        ArrayList oArrayDocumentsList = oController.SelectDocumentByFolderId(oInfoFolder.FolderId);
                        // A folder with no documents is skipped by this check or by the empty
                        // loop.
                        if (oArrayDocumentsList != null)
                        {
                            foreach (object nn in oArrayDocumentsList)
                            {
                                DocumentLibraryInfoDocument oInfoDocument = (DocumentLibraryInfoDocument)nn;

                                // get the values for the search
                                SearchItemInfo oItemInfo = new SearchItemInfo(
                                    oModuleInfo.ModuleTitle + " - " + oInfoDocument.DocumentName,
                                    HtmlUtils.Shorten(HtmlUtils.Clean(oInfoDocument.DocumentDescription, false), 100, "..."),
                                    oInfoDocument.DORVATORUserId_Uploaded,
                                    oInfoDocument.DocumentDate_Modified != DateTime.MinValue ? oInfoDocument.DocumentDate_Modified : oInfoDocument.DocumentDate_Uploaded,
                                    oModuleInfo.ModuleID,
                                    oInfoDocument.DocumentId.ToString(),
                                    oInfoDocument.DocumentName + " " + oInfoDocument.DocumentDescription,
                                    "fid=" + oInfoDocument.FolderId,
                                    Null.NullInteger);
                                // Each item's description is cleaned of HTML and shortened to 100
                                // characters with "...", while the full name and description go
                                // into the searchable content. The item date falls back to the
                                // upload date when the modified date holds DateTime.MinValue,
                                // meaning it was never set. "fid=" plus the folder id is passed as
                                // the link parameter.
                                oSearchItemInfoCollection.Add(oItemInfo);
                            }
                        }
                    }
                    return oSearchItemInfoCollection;
                }
                else
                {
                    // don't produce results if the FriendlyName does not match DocumentLibrary
                    return null;
                }
            }
        }

        /// <summary>
        /// Upgrades the module.
        /// </summary>
        /// <param name="Version">The module version being upgraded.</param>
        /// <returns>Returns a value and status message for the UpgradeModule Upgrade method.</returns>
        public string UpgradeModule(string Version)
        {
            switch (Version)
            {
                // Only an upgrade step for "04.01.03" runs an import; every other version string
                // leaves the data untouched.
                case "04.01.03":
                    // if v4.1.3 is installed, get the records from it
                    if (IsDocumentLibraryVersion413Installed())
                    {
                        // The import is attempted only when the older module of exactly that
                        // version is registered, so running the same step again after the old
                        // module is removed does nothing.
                        try
                        {
                            // Call the import utility to get the records.
                            DocumentLibraryImport.ImportDataAndDeleteOldModule();
                        }
                        catch (Exception ex)
                        {
                            // Import failures are logged but the upgrade still reports "True", so
                            // a failed import does not halt the module upgrade.
                            DorvatorLog.Error(ex);
                        }
                    }
                    break;
                default:
                    // Nothing to do for other versions.
                    break;
            }
            // Every path returns "True", whatever the version or the import outcome.
            return "True";
        }

        /// <summary>
        /// Determines whether Document Library version 4.1.3 is installed.
        /// </summary>
        /// <returns>
        /// <c>true</c> if Document Library version 4.1.3 is installed; otherwise, <c>false</c>.
        /// </returns>
        private static bool IsDocumentLibraryVersion413Installed()
        {
            string sDesiredVersion = "04.01.03";
            // The lookup is by module name and portal id -1, and the version must match "04.01.03"
            // exactly as a string.
            DesktopModuleInfo moduleInfo = DotNetNuke.Entities.Modules.DesktopModuleController.GetDesktopModuleByModuleName("Open-DocumentLibrary", -1);
            // A missing module or any other version string counts as not installed.
            return (moduleInfo != null && moduleInfo.Version == sDesiredVersion);
        }

        #endregion
	}
}
