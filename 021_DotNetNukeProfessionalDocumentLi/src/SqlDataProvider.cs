/*
 * Maps each data-access call of the document library onto a stored procedure or a SQL text
 * command, building every object name from the configured database owner, the object qualifier and
 * a module prefix. The constructor reads the connection string, owner and qualifier once, and the
 * name helpers then only concatenate them. Most public methods hand their arguments to SqlHelper
 * in the order the procedure expects, first turning sentinel values into DBNull, and either return
 * the open reader or convert a scalar to int or bool. A separate upgrade group copies rows from
 * the tables under the old "xsdl_" prefix into the "dl_" tables inside one MySqlConnector
 * transaction. It then renames settings, stored file names and module definitions from the old
 * prefix to the new one.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using MySqlConnector;
using Microsoft.ApplicationBlocks.Data;
using DotNetNuke.Framework.Providers;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// Summary description for SqlDataProvider.
    /// </summary>
    public class SqlDataProvider : DataProvider
    {

        #region Private Members

        /// <summary>
        /// Section name passed to ProviderConfiguration.GetProviderConfiguration. The owner,
        /// qualifier, path and fallback connection string all come from the default provider listed
        /// under this section.
        /// </summary>
        private const string ProviderType = "data";
        /// <summary>
        /// Prefix of every current stored procedure and table name, placed after the owner and
        /// qualifier by GetFullyQualifiedName.
        /// </summary>
        private const string ModuleQualifier = "dl_";
        /// <summary>
        /// Prefix of the tables the upgrade copy reads from. It is used only through
        /// GetOldFullyQualifiedName.
        /// </summary>
        private const string OldModuleQualifier = "xsdl_";
        /// <summary>
        /// Field initialisers run before the constructor body, so this configuration is already
        /// loaded when the constructor looks up the default provider.
        /// </summary>
        private readonly ProviderConfiguration _providerConfiguration = ProviderConfiguration.GetProviderConfiguration(ProviderType);
        /// <summary>
        /// Each of these four fields is set once in the constructor and never changes after that,
        /// so every call made by one instance uses the same server and the same name prefixes.
        /// </summary>
        private readonly string _connectionString;
        private readonly string _databaseOwner;
        private readonly string _objectQualifier;
        private readonly string _providerPath;

        #endregion

        #region Constructors

        /// <summary>
        /// Builds every name prefix up front, so the name helpers only concatenate. The qualifier
        /// gets a trailing "_" and the owner a trailing "." when either is non-empty. For example,
        /// "dorvator" becomes "dorvator_" and "dbo" becomes "dbo.". Empty or missing values stay as they are,
        /// so names then carry no owner or qualifier part.
        /// </summary>
        public SqlDataProvider()
        {
            // The configuration must hold an entry under its own default provider name, because
            // every attribute read below goes through this object.
            var _provider = (Provider)(_providerConfiguration.Providers[_providerConfiguration.DefaultProvider]);

            // The site-wide connection string wins. Only an exactly empty result falls back to the
            // provider's own "connectionString" attribute.
            _connectionString = Config.GetConnectionString();
            if (_connectionString == string.Empty)
            {
                _connectionString = _provider.Attributes["connectionString"];
            }
            _providerPath = _provider.Attributes["providerPath"];
            // When the attribute is absent or empty, the qualifier stays null or empty and is
            // concatenated as nothing.
            _objectQualifier = _provider.Attributes["objectQualifier"];

            // Appending "_" only when it is missing keeps "dorvator_" from turning into "dorvator__".
            if (!string.IsNullOrEmpty(_objectQualifier) && _objectQualifier.EndsWith("_") == false)
            {
                _objectQualifier += "_";
            }

            // Owner gets the same treatment as the qualifier, but with "." as the separator. "dbo"
            // becomes "dbo.", while "dbo." is left alone.
            _databaseOwner = _provider.Attributes["databaseOwner"];
            if (!string.IsNullOrEmpty(_databaseOwner) && _databaseOwner.EndsWith(".") == false)
            {
                _databaseOwner += ".";
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// The read-only properties expose the values fixed in the constructor. The name helpers
        /// and the text commands below read these properties rather than the fields.
        /// </summary>
        public string ConnectionString
        {
            get { return _connectionString; }
        }

        public string ProviderPath
        {
            get { return _providerPath; }
        }

        public string ObjectQualifier
        {
            get { return _objectQualifier; }
        }

        public string DatabaseOwner
        {
            get { return _databaseOwner; }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Builds owner + qualifier + "dl_" + name. For example, "dbo." + "dorvator_" + "dl_" +
        /// "SelectFolder" gives "dbo.dorvator_dl_SelectFolder". Every stored procedure and table of this
        /// class is reached through this prefix.
        /// </summary>
        private string GetFullyQualifiedName(string name)
        {
            return DatabaseOwner + ObjectQualifier + ModuleQualifier + name;
        }

        /// <summary>
        /// Same layout as GetFullyQualifiedName, but with the old prefix. With owner "dbo." and
        /// qualifier "dorvator_", "Category" gives "dbo.dorvator_xsdl_Category". Only the upgrade
        /// copy reads through it.
        /// </summary>
        private string GetOldFullyQualifiedName(string name)
        {
            return DatabaseOwner + ObjectQualifier + OldModuleQualifier + name;
        }

        /// <summary>
        /// Hands the value to DotNetNuke's Null.GetNull with DBNull.Value as the replacement, so a
        /// field holding the platform's null marker for its type reaches the procedure as a
        /// database NULL. Any other value passes through.
        /// </summary>
        private static object GetNull(object field)
        {
            return Null.GetNull(field, DBNull.Value);
        }

        #endregion

        #region Methods

        #region FOLDERS

        // Select
        public override IDataReader SelectFolder(int iFolderId, int iDORVATORUserId)
        {
            // SqlHelper matches these values to the procedure's parameters by position, so their
            // order must follow the procedure's parameter list. Both ids go through GetNull. The
            // reader comes back open, and the caller has to close it.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolder"), GetNull(iFolderId), GetNull(iDORVATORUserId));
            return dr;
        }

        public override IDataReader SelectFolderByFolderName(int iFolderParentId, string sFolderName)
        {
            // Only the parent id goes through GetNull. The folder name is sent exactly as given,
            // null included.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderByFolderName"), GetNull(iFolderParentId), sFolderName);
            return dr;
        }

        public override IDataReader SelectFolderRoot(int iPortalId)
        {
            // Portal id is sent as a raw int here, with no null mapping. The same holds for every
            // method below that passes an argument without GetNull.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderRoot"), iPortalId);
            return dr;
        }

        public override IDataReader SelectFolderAll(bool bWithLevel, int iPortalId)
        {
            // bWithLevel is passed straight through as a bool parameter. It changes only what the
            // procedure returns for the portal, not which procedure is called.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderAll"), bWithLevel, iPortalId);
            return dr;
        }

        public override IDataReader SelectFolderChildrenAll(int iFolderId, int iPortalId)
        {
            // Folder and portal ids are sent raw, in that order.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderChildrenAll"), iFolderId, iPortalId);
            return dr;
        }

        public override IDataReader SelectFolderAndChildrenAll(bool bWithLevel, int iFolderId, int iPortalId)
        {
            // Flag, folder id and portal id are sent in this order. Swapping the two ints would
            // still run, because both are ints, so the order has to be kept by hand.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderAndChildrenAll"), bWithLevel, iFolderId, iPortalId);
            return dr;
        }

        public override IDataReader SelectFolderChildren1Level(int iFolderId)
        {
            // Takes only the folder id. No portal id is passed to this procedure.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderChildren1Level"), iFolderId);
            return dr;
        }

        public override IDataReader SelectFolderParents(int iFolderId, int iPortalId)
        {
            // Returns the procedure's reader unchanged. The caller reads the parent rows in
            // whatever order the procedure emits them.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderParents"), iFolderId, iPortalId);

            return dr;
        }

        public override IDataReader SelectFolderByDirectKey(string sFolderDirectKey, int iPortalId)
        {
            // Direct key string is sent as given, followed by the portal id.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderByDirectKey"), sFolderDirectKey, iPortalId);
            return dr;
        }

        public override bool SelectFolderModerate(int iFolderId, int iPortalId)
        {
            // The scalar is read as a flag. Convert.ToBoolean gives false for a null result (no
            // row), true for any non-zero number, and throws on DBNull.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("SelectFolderModerate"), GetNull(iFolderId), iPortalId);

            var oReturn = Convert.ToBoolean(o);

            return (oReturn);
        }

        public override bool SelectFolderModerateAll(string sDORVATORRoleName, int iDORVATORUserId, int iPortalId)
        {
            // Role name is sent as given and the user id through GetNull. The result is converted
            // to bool the same way as in SelectFolderModerate.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("SelectFolderModerateAll"), sDORVATORRoleName, GetNull(iDORVATORUserId), iPortalId);

            var oReturn = Convert.ToBoolean(o);

            return (oReturn);
        }

        // Insert
        public override int InsertFolder(int iFolderParentId, string sFolderName, string sFolderPath, bool bFolderInheritSecurity, bool bFolderDirectViewOnly, string sFolderDirectKey, int iPortalId)
        {
            // The procedure's single scalar is taken as the new folder id. If it returns no row,
            // Convert.ToInt32(null) yields 0, so callers see 0 rather than an exception.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("InsertFolder"), GetNull(iFolderParentId), sFolderName, sFolderPath, bFolderInheritSecurity, bFolderDirectViewOnly, sFolderDirectKey, iPortalId);

            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        // Update
        public override void UpdateFolder(int iFolderId, int iFolderParentId, string sFolderName, string sFolderPath, bool bFolderInheritSecurity, bool bFolderDirectViewOnly, string sFolderDirectKey, int iPortalId)
        {
            // Folder id is sent raw while the parent id goes through GetNull, so a parent holding
            // the null marker is stored as NULL.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("UpdateFolder"), iFolderId, GetNull(iFolderParentId), sFolderName, sFolderPath, bFolderInheritSecurity, bFolderDirectViewOnly, sFolderDirectKey, iPortalId);
        }

        // Delete
        public override void DeleteFolder(int iFolderId, int iPortalId)
        {
            // Portal id travels with the folder id, so the procedure receives both keys.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("DeleteFolder"), iFolderId, iPortalId);
        }

        public override void DeleteFolderAll(int iPortalId)
        {
            // One procedure call covers every folder of the portal. No per-folder loop runs on
            // this side.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("DeleteFolderAll"), iPortalId);
        }

        // Folder Rebuild
        public override void FolderRebuild(int iPortalId)
        {
            // Only the portal id is passed. Any rebuilding happens entirely inside the procedure.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("FolderRebuild"), iPortalId);
        }

        #endregion

        #region FOLDER STATS

        // Insert
        public override void InsertFolderStats(int iFolderId, int iTabModuleId, int iDORVATORUserId, string sDORVATORUserName)
        {
            // User id and user name both go through GetNull, so a call with the null markers is
            // still recorded, with NULL user columns.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("InsertFolderStats"),iFolderId, iTabModuleId, GetNull(iDORVATORUserId), GetNull(sDORVATORUserName));
        }

        #endregion

        #region FOLDER DNNROLE ASSOCIATION

        // Select
        public override IDataReader SelectFolderDORVATORRoleAssocByFolderId(int iFolderId)
        {
            // Single folder id argument. The reader is returned open.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderDORVATORRoleAssocByFolderId"), iFolderId);
            return dr;
        }

        // Update
        public override void UpdateFolderDORVATORRoleAssoc(int iFolderId, string sSecurityInfo)
        {
            // A null or null-marker security string reaches the procedure as NULL.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("UpdateFolderDORVATORRoleAssoc"), iFolderId, GetNull(sSecurityInfo));
        }

        #endregion

        #region FOLDER DORVATOR USER ASSOCIATION

        // Select
        public override IDataReader SelectFolderDORVATORUserAssocByFolderId(int iFolderId)
        {
            // The procedure takes two arguments, and this overload fills the second with
            // GetNull(null) instead of a flag. Both overloads call the same procedure.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderDORVATORUserAssocByFolderId"), iFolderId, GetNull(null));
            return dr;
        }

        public override IDataReader SelectFolderDORVATORUserAssocByFolderId(int iFolderId, bool bFolderInheritSecurity)
        {
            // The inheritance flag is sent as a real bool in the second position.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderDORVATORUserAssocByFolderId"), iFolderId, bFolderInheritSecurity);
            return dr;
        }
        
        // Insert
        public override void InsertFolderDORVATORUserAssoc(int iFolderId, int iDORVATORUserId, string sDORVATORUserName)
        {
            // Here the user name is sent as given, without GetNull, unlike the stats inserts.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("InsertFolderDORVATORUserAssoc"), iFolderId, iDORVATORUserId, sDORVATORUserName);
        }

        // Delete
        public override void DeleteFolderDORVATORUserAssoc(int iFolderId, int iDORVATORUserId)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("DeleteFolderDORVATORUserAssoc"), iFolderId, iDORVATORUserId);
        }

        // Update
        public override void UpdateFolderDORVATORUserAssoc(int iFolderId, string sSecurityInfo)
        {
            // The security string is mapped through GetNull exactly as in the role variant.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("UpdateFolderDORVATORUserAssoc"), iFolderId, GetNull(sSecurityInfo));
        }

        #endregion

        #region FOLDER TRACK

        // Insert
        public override void InsertFolderTrack(int iFolderId, int iDORVATORUserID)
        {
            // User id goes through GetNull, so the null marker is stored as NULL.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("InsertFolderTrack"), iFolderId, GetNull(iDORVATORUserID));
        }

        public override void DeleteFolderTrack(int iFolderId, int iDORVATORUserID)
        {
            // Same argument shape as InsertFolderTrack.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("DeleteFolderTrack"), iFolderId, GetNull(iDORVATORUserID));
        }

        #endregion

        #region CATEGORIES

        // Select
        public override IDataReader SelectCategory(int iCategoryId)
        {
            // Category id is sent raw.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectCategory"), iCategoryId);
            return dr;
        }

        public override IDataReader SelectCategoryByCategoryName(int iCategoryParentId, string sCategoryName)
        {
            // Parent id goes through GetNull and the name is sent as given, mirroring the folder
            // lookup by name.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectCategoryByCategoryName"),GetNull(iCategoryParentId), sCategoryName);
            return dr;
        }

        public override IDataReader SelectCategoryAll(bool bWithLevel, int iPortalId)
        {
            // Flag first, then the portal id, as in SelectFolderAll.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectCategoryAll"), bWithLevel, iPortalId);
            return dr;
        }

        public override IDataReader SelectCategoryChildrenAll(int iFolderId, int iPortalId)
        {
            // The first argument is named iFolderId but is sent as the category id, because this
            // procedure's first parameter receives it by position.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectcategoryChildrenAll"), iFolderId, iPortalId);
            return dr;
        }

        public override IDataReader SelectCategoryAndChildrenAll(bool bWithLevel, int iCategoryId, int iPortalId)
        {
            // Flag, category id and portal id are sent in this order.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectCategoryAndChildrenAll"), bWithLevel, iCategoryId, iPortalId);
            return dr;
        }

        public override IDataReader SelectCategoryChildren1Level(int iCategoryId)
        {
            // Category id is the only argument.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectCategoryChildren1Level"), iCategoryId);
            return dr;
        }

        public override IDataReader SelectCategoryByDocumentId(int iDocumentId)
        {
            // Looks up categories by a document id, using the document's own id rather than a
            // moderation entry.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectCategoryByDocumentId"), iDocumentId);
            return dr;
        }

        public override IDataReader SelectCategoryByDocumentModerateId(int iDocumentModerateId)
        {
            // Same lookup as SelectCategoryByDocumentId, but keyed by the moderation entry's id.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectCategoryByDocumentModerateId"), iDocumentModerateId);
            return dr;
        }

        public override IDataReader SelectCategoryByDirectKey(string sCategoryDirectKey, int iPortalId)
        {
            // Direct key and portal id are sent in this order.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectCategoryByDirectKey"), sCategoryDirectKey, iPortalId);
            return dr;
        }

        // Insert
        public override int InsertCategory(int iCategoryParentId, string sCategoryName, bool bCategoryInheritSecurity, bool bCategoryDirectViewOnly, string sCategoryDirectKey, int iPortalId)
        {
            // The scalar is taken as the new category id. A missing result converts to 0.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("InsertCategory"), GetNull(iCategoryParentId), sCategoryName, bCategoryInheritSecurity, bCategoryDirectViewOnly, sCategoryDirectKey, iPortalId);

            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        // Update
        public override void UpdateCategory(int iCategoryId, int iCategoryParentId, string sCategoryName, bool bCategoryInheritSecurity, bool bCategoryDirectViewOnly, string sCategoryDirectKey, int iPortalId)
        {
            // Category id is sent raw and the parent id through GetNull, as in UpdateFolder.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("UpdateCategory"), iCategoryId, GetNull(iCategoryParentId), sCategoryName, bCategoryInheritSecurity, bCategoryDirectViewOnly, sCategoryDirectKey, iPortalId);
        }

        // Delete
        public override void DeleteCategory(int iCategoryId, int iPortalId)
        {
            // Category and portal ids are sent together.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("DeleteCategory"), iCategoryId, iPortalId);
        }

        // Category Rebuild
        public override void CategoryRebuild(int iPortalId)
        {
            // Portal-wide rebuild, run entirely in the procedure.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("CategoryRebuild"), iPortalId);
        }

        #endregion

        #region CATEGORY STATS

        // Insert
        public override void InsertCategoryStats(int iCategoryId, int iTabModuleId, int iDORVATORUserId, string sDORVATORUserName)
        {
            // User id and name go through GetNull, matching the folder and document stats inserts.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("InsertCategoryStats"),iCategoryId, iTabModuleId, GetNull(iDORVATORUserId),  GetNull(sDORVATORUserName));
        }

        #endregion

        #region CATEGORY DNNROLE ASSOCIATION

        // Select
        public override IDataReader SelectCategoryDORVATORRoleAssocByCategoryId(int iCategoryId)
        {
            // Single category id argument.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectCategoryDORVATORRoleAssocByCategoryId"), iCategoryId);
            return dr;
        }

        // Update
        public override void UpdateCategoryDORVATORRoleAssoc(int iCategoryId, string sSecurityInfo)
        {
            // The security string goes through GetNull.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("UpdateCategoryDORVATORRoleAssoc"), iCategoryId, GetNull(sSecurityInfo));
        }

        #endregion

        #region DOCUMENTS

        // Select
        public override int SelectDocumentCount(int iFolderOrCategoryId, bool bIsFolder, bool bIsFlatView, bool bIsEditable)
        {
            // One id serves both kinds. bIsFolder tells the procedure whether it is a folder or a
            // category id, and the two other flags narrow what is counted. The scalar becomes 0 if
            // no row is returned.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("SelectDocumentCount"), iFolderOrCategoryId, bIsFolder, bIsFlatView, bIsEditable);

            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        public override IDataReader SelectDocumentPaging(int iFolderOrCategoryId, string sSortExpression, int iPageNumber, int iPageSize, bool bIsFolder, bool bIsFlatView, int iDORVATORUserID, bool bIsEditable)
        {
            // Takes the same id and flags as SelectDocumentCount, so a caller can pair the two to
            // page through a list. The sort expression goes through GetNull, so null reaches the
            // procedure as NULL.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("selectDocumentPaging"), iFolderOrCategoryId, GetNull(sSortExpression), iPageNumber, iPageSize, bIsFolder, bIsFlatView, iDORVATORUserID, bIsEditable);
            return dr;
        }

        public override IDataReader SelectDocument(int iDocumentId, int iDORVATORUserId)
        {
            // Document and user ids are both sent raw.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectDocument"), iDocumentId, iDORVATORUserId);
            return dr;
        }

        public override IDataReader SelectDocumentByFolderId(int iFolderId)
        {
            // Folder id is the only argument.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectDocumentByFolderID"), iFolderId);
            return dr;
        }

        public override IDataReader SelectDocumentByDocumentName(string sDocumentName, int iFolderId)
        {
            // Name comes first and folder id second, the reverse of most other lookups here.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectDocumentByDocumentName"), sDocumentName, iFolderId);
            return dr;
        }

        // Update
        public override void UpdateDocument(int iDocumentId, int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, DateTime dDocumentDateExpiration)
        {
            // Category ids travel as one string argument. The user fields and the expiration date
            // go through GetNull, so a null-marker date is stored as NULL.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("UpdateDocument"), iDocumentId, iFolderId, sDocumentName, sDocumentNameInternal, sDocumentDescription, sCategoryIDs, GetNull(iDORVATORUserID), GetNull(sDORVATORUserName), GetNull(sDORVATORUserFullName), GetNull(dDocumentDateExpiration));
        }

        // Update
        public override void UpdateDocumentFromVersion(int iDocumentId, string sDocumentName, string sDocumentDescription, long lDocumentSize, DateTime dDocumentDateUploaded, int iDORVATORUserIDUploaded, string sDORVATORUserNameUploaded, string sDORVATORUserFullNameUploaded, DateTime dDocumentDateModified, int iDORVATORUserIDModified, string sDORVATORUserNameModified, string sDORVATORUserFullNameModified, DateTime dDocumentDateExpiration)
        {
            // Copies a version's values back onto the document. Size is sent as a raw long, while
            // every date and user field goes through GetNull.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("UpdateDocumentFromVersion"), iDocumentId, sDocumentName, sDocumentDescription, lDocumentSize, GetNull(dDocumentDateUploaded), GetNull(iDORVATORUserIDUploaded), GetNull(sDORVATORUserNameUploaded), GetNull(sDORVATORUserFullNameUploaded), GetNull(dDocumentDateModified), GetNull(iDORVATORUserIDModified), GetNull(sDORVATORUserNameModified), GetNull(sDORVATORUserFullNameModified), GetNull(dDocumentDateExpiration));
        }

        public override void UpdateDocumentNames(int iPortalId, string sDocumentExtension, bool bSecureFiles)
        {
            // Takes the extension and the secure-files flag together with the portal id. The
            // renaming itself happens inside the procedure.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("UpdateDocumentNames"), iPortalId, sDocumentExtension, bSecureFiles);
        }

        // Insert
        public override int InsertDocument(int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, long lDocumentSize, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, DateTime dDocumentDateExpiration)
        {
            // Argument order matches UpdateDocument, except that there is no document id and the
            // size is inserted after the description. The scalar is taken as the new document id.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("InsertDocument"), iFolderId, sDocumentName, sDocumentNameInternal, sDocumentDescription, lDocumentSize, sCategoryIDs, GetNull(iDORVATORUserID), GetNull(sDORVATORUserName), GetNull(sDORVATORUserFullName), GetNull(dDocumentDateExpiration));

            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        // Delete
        public override void DeleteDocument(int iDocumentId)
        {
            // Document id is the only argument.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("DeleteDocument"), iDocumentId);
        }

        #endregion

        #region DOCUMENT STATS

        // Insert
        public override void InsertDocumentStats(int iDocumentId, int iTabModuleId, int iDORVATORUserId, string sDORVATORUserName)
        {
            // The user fields go through GetNull, as in the other stats inserts.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("InsertDocumentStats"), iDocumentId, iTabModuleId, GetNull(iDORVATORUserId), GetNull(sDORVATORUserName));
        }

        #endregion

        #region DOCUMENT EXPIRATION

        // Select
        public override IDataReader SelectDocumentExpiration(int iPortalID)
        {
            // Portal id is the only filter.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectDocumentExpiration"), iPortalID);
            return dr;
        }

        #endregion

        #region DOCUMENT VERSIONS

        // Select
        public override IDataReader SelectDocumentVersion (int iDocumentVersionId)
        {
            // Version id is the only argument.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectDocumentVersion"), iDocumentVersionId);
            return dr;
        }

        public override int SelectDocumentVersionCount(int iDocumentId)
        {
            // Convert.ToInt32 turns a null result into 0 and throws on DBNull.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("SelectDocumentVersionCount"), iDocumentId);

            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        public override IDataReader SelectDocumentVersionByDocumentId(int iDocumentId)
        {
            // Document id is the only argument.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("selectDocumentVersionByDocumentId"), iDocumentId);
            return dr;
        }

        public override IDataReader SelectDocumentVersionPaging(int iDocumentId, string sSortExpression, int iPageNumber, int iPageSize)
        {
            // The sort expression goes through GetNull, while the page number and page size are
            // sent as given.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("selectDocumentVersionPaging"), iDocumentId, GetNull(sSortExpression), iPageNumber, iPageSize);
            return dr;
        }

        // Insert
        public override int InsertDocumentVersion(int iDocumentId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, long lDocumentSize, DateTime dDocumentDateUploaded, int iDORVATORUserIDUploaded, string sDORVATORUserNameUploaded, string sDORVATORUserFullNameUploaded, DateTime dDocumentDateModified, int iDORVATORUserIDModified, string sDORVATORUserNameModified, string sDORVATORUserFullNameModified, DateTime dDocumentDateExpiration)
        {
            // Same field order as UpdateDocumentFromVersion, plus the internal name. The scalar is
            // taken as the new version id.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("InsertDocumentVersion"), iDocumentId, sDocumentName, sDocumentNameInternal, sDocumentDescription, lDocumentSize, GetNull(dDocumentDateUploaded), GetNull(iDORVATORUserIDUploaded), GetNull(sDORVATORUserNameUploaded), GetNull(sDORVATORUserFullNameUploaded), GetNull(dDocumentDateModified), GetNull(iDORVATORUserIDModified), GetNull(sDORVATORUserNameModified), GetNull(sDORVATORUserFullNameModified), GetNull(dDocumentDateExpiration));

            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }


        // Delete
        public override void DeleteDocumentVersion(int iDocumentVersionId)
        {
            // Version id is the only argument.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("DeleteDocumentVersion"), iDocumentVersionId);
        }


        public override IDataReader SelectDocumentsWithExtraVersions (int maxVersions)
        {
            // maxVersions is passed straight to the procedure, which decides which documents
            // exceed it.
            var dr = SqlHelper.ExecuteReader (ConnectionString, GetFullyQualifiedName("SelectDocumentsWithExtraVersions"), maxVersions);
            return dr;
        }
        #endregion

        #region DOCUMENT MODERATION

        // Select
        public override IDataReader SelectDocumentModerate(int iDocumentModerateId)
        {
            // Moderation entry id is the only argument.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectDocumentModerate"), iDocumentModerateId);

            return dr;
        }

        public override IDataReader SelectDocumentModerateByDocumentId(int iDocumentId)
        {
            // Looks up by the document id rather than the moderation entry id.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectDocumentModerateByDocumentID"), iDocumentId);
            return dr;
        }

        public override IDataReader SelectDocumentModerateByDocumentName(string sDocumentName, int iFolderId) {
            // Name first, then folder id, as in SelectDocumentByDocumentName.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectDocumentModerateByDocumentName"), sDocumentName, iFolderId);
            return dr;
        }

        public override int SelectDocumentModerateCount(int iDORVATORUserId, int iPortalId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd, int iDocumentModerateStatus, int iDORVATORUserIdMod, string sDORVATORUserRoles)
        {
            // Widens a date-only end to the last second of that day. A date at 00:00:00 becomes
            // 23:59:59 of the same day. The hours are added to whatever time the value already
            // holds, so 10:00 would land at 09:59:59 of the next day, and a value within a day of
            // DateTime.MaxValue makes AddHours throw. DateTime.MinValue is left alone so it can
            // still be sent as DBNull below.
            if (oDocumentStatsTimestampEnd != DateTime.MinValue)
            {
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddHours(23);
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddMinutes(59);
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddSeconds(59);
            }

            // Int32.MinValue and DateTime.MinValue mean "no filter" here and are sent as DBNull.
            // iDORVATORUserIdMod and sDORVATORUserRoles are always sent as given.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("SelectDocumentModerateCount"),
			                iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
			                iPortalId,
							oDocumentStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oDocumentStatsTimestampStart, 
							oDocumentStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oDocumentStatsTimestampEnd,
                            iDocumentModerateStatus == Int32.MinValue ? DBNull.Value : (object)iDocumentModerateStatus,
                            iDORVATORUserIdMod,
                            sDORVATORUserRoles);
            // The count scalar converts to 0 when no row comes back.
            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        public override IDataReader SelectDocumentModeratePaging(int iDORVATORUserId, int iPortalId, DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd, string sSortExpression, int iPageNumber, int iPageSize, int iDocumentModerateStatus, int iDORVATORUserIdMod, string sDORVATORUserRoles)
        {
            // Same end-of-day widening as in SelectDocumentModerateCount, applied before the
            // MinValue check in the call.
            if (oDocumentStatsTimestampEnd != DateTime.MinValue)
            {
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddHours(23);
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddMinutes(59);
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddSeconds(59);
            }

            // The filter arguments match the count method, but sort expression, page number and
            // page size sit between the end date and the status. The sort expression is sent as
            // given, not through GetNull.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("selectDocumentModeratePaging"), 
                            iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
                            iPortalId,
							oDocumentStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oDocumentStatsTimestampStart,
							oDocumentStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oDocumentStatsTimestampEnd,
							sSortExpression,
							iPageNumber,
							iPageSize,
							iDocumentModerateStatus == Int32.MinValue ? DBNull.Value : (object)iDocumentModerateStatus,
                            iDORVATORUserIdMod,
                            sDORVATORUserRoles);

            return dr;
        }

        // Update
        public override void UpdateDocumentModerate(int iDocumentModerateId, int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, int iDocumentModerateStatus, DateTime dDocumentDateExpiration)
        {
            // Moderation status is sent raw. The user fields and the expiration date go through
            // GetNull.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("UpdateDocumentModerate"), iDocumentModerateId, iFolderId, sDocumentName, sDocumentNameInternal, sDocumentDescription, sCategoryIDs, GetNull(iDORVATORUserID), GetNull(sDORVATORUserName), GetNull(sDORVATORUserFullName), iDocumentModerateStatus, GetNull(dDocumentDateExpiration));
        }

        // Insert
        public override int InsertDocumentModerate(int iDocumentId, int iFolderId, string sDocumentName, string sDocumentNameInternal, string sDocumentDescription, long lDocumentSize, string sCategoryIDs, int iDORVATORUserID, string sDORVATORUserName, string sDORVATORUserFullName, int iDocumentModerateStatus, DateTime dDocumentDateExpiration)
        {
            // Int32.MinValue for the document id is sent as NULL, so a moderation entry can be
            // stored with no document id. The scalar is taken as the new moderation entry id.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("InsertDocumentModerate"), iDocumentId == Int32.MinValue ? DBNull.Value : (object)iDocumentId, iFolderId, sDocumentName, sDocumentNameInternal, sDocumentDescription, lDocumentSize, sCategoryIDs, GetNull(iDORVATORUserID), GetNull(sDORVATORUserName), GetNull(sDORVATORUserFullName), iDocumentModerateStatus, GetNull(dDocumentDateExpiration));

            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        // Delete
        public override void DeleteDocumentModerate(int iDocumentModerateId)
        {
            // Moderation entry id is the only argument.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("DeleteDocumentModerate"), iDocumentModerateId);
        }

        #endregion

        #region DOCUMENT TRACK

        // Select
        public override IDataReader SelectDocumentTrack(int iDocumentId)
        {
            // Document id is the only argument.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectDocumentTrack"), iDocumentId);
            return dr;
        }
        
        public override int SelectDocumentTrackCount(int iFolderId, int iDORVATORUserId, int iPortalId)
        {
            // Folder and user ids each turn into NULL when they are Int32.MinValue, which leaves
            // that filter open. The portal id is always sent.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("SelectDocumentTrackCount"), iFolderId == Int32.MinValue ? DBNull.Value : (object)iFolderId, iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, iPortalId);

            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        public override IDataReader SelectDocumentTrackPaging(int iFolderId, int iDORVATORUserId, int iPortalId, string sSortExpression, int iPageNumber, int iPageSize)
        {
            // Same filters as SelectDocumentTrackCount, followed by sort expression, page number
            // and page size.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("selectDocumentTrackPaging"), iFolderId == Int32.MinValue ? DBNull.Value : (object)iFolderId, iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, iPortalId, sSortExpression, iPageNumber, iPageSize);

            return dr;
        }

        // Insert
        public override void InsertDocumentTrack(int iDocumentId, int iDORVATORUserID)
        {
            // User id goes through GetNull.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("InsertDocumentTrack"), iDocumentId, GetNull(iDORVATORUserID));
        }

        public override void DeleteDocumentTrack(int iDocumentId, int iDORVATORUserID)
        {
            // Same argument shape as InsertDocumentTrack.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("DeleteDocumentTrack"), iDocumentId, GetNull(iDORVATORUserID));
        }

        #endregion

        #region STATS

        public override void DeleteStats(DateTime oStatsTimestamp)
        {
            // The timestamp is sent unchanged, with no MinValue or end-of-day handling.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("DeleteStats"), oStatsTimestamp);
        }

        #endregion

        #region DOCUMENT STATS

        // Select
        public override int SelectDocumentStatsCount(int iFolderId, int iDORVATORUserId, int iPortalId, 
            DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd)
        {
            // Widens a date-only end bound to 23:59:59 of that day, leaving DateTime.MinValue
            // untouched so it is still sent as NULL.
            if (oDocumentStatsTimestampEnd != DateTime.MinValue)
            {
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddHours(23);
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddMinutes(59);
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddSeconds(59);
            }

            // Folder id, user id and both dates become NULL when they hold their MinValue, which
            // drops that filter. The portal id is always sent.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("SelectDocumentStatsCount"),
			                iFolderId == Int32.MinValue ? DBNull.Value : (object)iFolderId, 
			                iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
			                iPortalId,
			                oDocumentStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oDocumentStatsTimestampStart, 
			                oDocumentStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oDocumentStatsTimestampEnd);

            // Convert.ToInt32 gives 0 for a null result.
            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        public override IDataReader SelectDocumentStatsPaging(int iFolderId, int iDORVATORUserId, int iPortalId, 
            DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd,
            string sSortExpression, int iPageNumber, int iPageSize)
        {
            // Applies the same end-of-day widening before the paging call.
            if (oDocumentStatsTimestampEnd != DateTime.MinValue)
            {
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddHours(23);
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddMinutes(59);
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddSeconds(59);
            }

            // Same filters as SelectDocumentStatsCount, followed by sort expression, page number
            // and page size in that order.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("selectDocumentStatsPaging"), 
							iFolderId == Int32.MinValue ? DBNull.Value : (object)iFolderId, 
							iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
							iPortalId,
							oDocumentStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oDocumentStatsTimestampStart, 
							oDocumentStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oDocumentStatsTimestampEnd,
							sSortExpression,
							iPageNumber,
							iPageSize);

            return dr;
        }
        
        public override IDataReader SelectDocumentStatsFK(int iDocumentId, int iDORVATORUserId,
            DateTime oDocumentStatsTimestampStart, DateTime oDocumentStatsTimestampEnd)
        {
            // Applies the same end-of-day widening before the query.
            if (oDocumentStatsTimestampEnd != DateTime.MinValue)
            {
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddHours(23);
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddMinutes(59);
                oDocumentStatsTimestampEnd = oDocumentStatsTimestampEnd.AddSeconds(59);
            }

            // The document id is always sent raw. Only the user id and the dates can become NULL.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectDocumentStatsFK"), 
            	                iDocumentId,
            	                iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
            	                oDocumentStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oDocumentStatsTimestampStart, 
            	                oDocumentStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oDocumentStatsTimestampEnd);
            return dr;
        }
        #endregion

        #region FOLDER STATS

        public override int SelectFolderStatsCount(int iDORVATORUserId, int iPortalId, 
            DateTime oFolderStatsTimestampStart, DateTime oFolderStatsTimestampEnd)
        {
            // Same end-of-day widening, here for folder stats.
            if (oFolderStatsTimestampEnd != DateTime.MinValue)
            {
                oFolderStatsTimestampEnd = oFolderStatsTimestampEnd.AddHours(23);
                oFolderStatsTimestampEnd = oFolderStatsTimestampEnd.AddMinutes(59);
                oFolderStatsTimestampEnd = oFolderStatsTimestampEnd.AddSeconds(59);
            }

            // There is no folder id filter here. The user id and dates become NULL at their
            // MinValue, and the portal id is always sent.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("SelectFolderStatsCount"),
			                iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
			                iPortalId,
			                oFolderStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oFolderStatsTimestampStart, 
			                oFolderStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oFolderStatsTimestampEnd);

            // The scalar converts to 0 when no row is returned.
            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        public override IDataReader SelectFolderStatsPaging(int iDORVATORUserId, int iPortalId, 
            DateTime oFolderStatsTimestampStart, DateTime oFolderStatsTimestampEnd,
            string sSortExpression, int iPageNumber, int iPageSize)
        {
            // Widens the end bound the same way before paging.
            if (oFolderStatsTimestampEnd != DateTime.MinValue)
            {
                oFolderStatsTimestampEnd = oFolderStatsTimestampEnd.AddHours(23);
                oFolderStatsTimestampEnd = oFolderStatsTimestampEnd.AddMinutes(59);
                oFolderStatsTimestampEnd = oFolderStatsTimestampEnd.AddSeconds(59);
            }

            // Filters match SelectFolderStatsCount, followed by sort expression, page number and
            // page size.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("selectFolderStatsPaging"), 
							iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
							iPortalId,
							oFolderStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oFolderStatsTimestampStart, 
							oFolderStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oFolderStatsTimestampEnd,
							sSortExpression,
							iPageNumber,
							iPageSize);

            return dr;
        }
        
        public override IDataReader SelectFolderStatsFK(int iFolderId, int iDORVATORUserId,
            DateTime oFolderStatsTimestampStart, DateTime oFolderStatsTimestampEnd)
        {
            // Widens the end bound the same way.
            if (oFolderStatsTimestampEnd != DateTime.MinValue)
            {
                oFolderStatsTimestampEnd = oFolderStatsTimestampEnd.AddHours(23);
                oFolderStatsTimestampEnd = oFolderStatsTimestampEnd.AddMinutes(59);
                oFolderStatsTimestampEnd = oFolderStatsTimestampEnd.AddSeconds(59);
            }

            // The folder id is sent raw, while the user id and dates can become NULL.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectFolderStatsFK"), 
            	                iFolderId, iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
            	                oFolderStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oFolderStatsTimestampStart, 
            	                oFolderStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oFolderStatsTimestampEnd);
            return dr;
        }
        #endregion

        #region CATEGORY STATS

        public override int SelectCategoryStatsCount(int iDORVATORUserId, int iPortalId, 
            DateTime oCategoryStatsTimestampStart, DateTime oCategoryStatsTimestampEnd)
        {
            // Same end-of-day widening, here for category stats.
            if (oCategoryStatsTimestampEnd != DateTime.MinValue)
            {
                oCategoryStatsTimestampEnd = oCategoryStatsTimestampEnd.AddHours(23);
                oCategoryStatsTimestampEnd = oCategoryStatsTimestampEnd.AddMinutes(59);
                oCategoryStatsTimestampEnd = oCategoryStatsTimestampEnd.AddSeconds(59);
            }

            // There is no category id filter. The user id and dates become NULL at their MinValue.
            var o = SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("SelectCategoryStatsCount"),
			                iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
			                iPortalId,
			                oCategoryStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oCategoryStatsTimestampStart, 
			                oCategoryStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oCategoryStatsTimestampEnd);

            // The scalar converts to 0 when no row is returned.
            var oReturn = Convert.ToInt32(o);

            return (oReturn);
        }

        public override IDataReader SelectCategoryStatsPaging(int iDORVATORUserId, int iPortalId, 
            DateTime oCategoryStatsTimestampStart, DateTime oCategoryStatsTimestampEnd,
            string sSortExpression, int iPageNumber, int iPageSize)
        {
            // Widens the end bound the same way before paging.
            if (oCategoryStatsTimestampEnd != DateTime.MinValue)
            {
                oCategoryStatsTimestampEnd = oCategoryStatsTimestampEnd.AddHours(23);
                oCategoryStatsTimestampEnd = oCategoryStatsTimestampEnd.AddMinutes(59);
                oCategoryStatsTimestampEnd = oCategoryStatsTimestampEnd.AddSeconds(59);
            }

            // Filters match SelectCategoryStatsCount, followed by sort expression, page number and
            // page size.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("selectCategoryStatsPaging"), 
							iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
							iPortalId,
							oCategoryStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oCategoryStatsTimestampStart, 
							oCategoryStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oCategoryStatsTimestampEnd,
							sSortExpression,
							iPageNumber,
							iPageSize);

            return dr;
        }
        
        public override IDataReader SelectCategoryStatsFK(int iCategoryId, int iDORVATORUserId,
            DateTime oCategoryStatsTimestampStart, DateTime oCategoryStatsTimestampEnd)
        {
            // Widens the end bound the same way.
            if (oCategoryStatsTimestampEnd != DateTime.MinValue)
            {
                oCategoryStatsTimestampEnd = oCategoryStatsTimestampEnd.AddHours(23);
                oCategoryStatsTimestampEnd = oCategoryStatsTimestampEnd.AddMinutes(59);
                oCategoryStatsTimestampEnd = oCategoryStatsTimestampEnd.AddSeconds(59);
            }

            // The category id is sent raw, while the user id and dates can become NULL.
            var dr = SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("SelectCategoryStatsFK"), 
            	                iCategoryId, 
            	                iDORVATORUserId == Int32.MinValue ? DBNull.Value : (object)iDORVATORUserId, 
            	                oCategoryStatsTimestampStart == DateTime.MinValue ? DBNull.Value : (object)oCategoryStatsTimestampStart, 
            	                oCategoryStatsTimestampEnd == DateTime.MinValue ? DBNull.Value : (object)oCategoryStatsTimestampEnd);
            return dr;
        }
        #endregion
        #endregion

        #region Upgrade3651_Implementation

        /// <summary>
        /// Copies every table from the "xsdl_" names into the "dl_" names inside one transaction (on MariaDB).
        /// Either all tables are replaced or, on any error, none are; the exception is then
        /// rethrown to the caller.
        /// </summary>
        public override void CopyDBDataFromPreviousVersion()
        {
            // The using block closes the connection when the copy ends, whether it succeeds or
            // throws.
            using (var sqlConnection = new MySqlConnection(ConnectionString))
            {
                sqlConnection.Open();
                // Every delete and insert below runs on this one transaction, so the emptied
                // destination tables are restored if any step fails.
                var sqlTransaction = sqlConnection.BeginTransaction();

                try
                {
                    // The sixteen tables are handled one after another in this order. The flag
                    // tells ImportTableData whether the table has an identity column.
                    this.ImportTableData(sqlTransaction, "Category", true);
                    this.ImportTableData(sqlTransaction, "CategoryDORVATORRoleAssoc", false);
                    this.ImportTableData(sqlTransaction, "CategoryStats", true);
                    this.ImportTableData(sqlTransaction, "Folder", true);
                    this.ImportTableData(sqlTransaction, "FolderDORVATORRoleAssoc", false);
                    this.ImportTableData(sqlTransaction, "FolderDORVATORUserAssoc", false);
                    this.ImportTableData(sqlTransaction, "FolderStats", true);
                    this.ImportTableData(sqlTransaction, "FolderTrack", false);
                    this.ImportTableData(sqlTransaction, "Document", true);
                    this.ImportTableData(sqlTransaction, "DocumentCategoryAssoc", false);
                    this.ImportTableData(sqlTransaction, "DocumentDORVATORUserAssoc", false);
                    this.ImportTableData(sqlTransaction, "DocumentModerate", true);
                    this.ImportTableData(sqlTransaction, "DocumentModerateCategoryAssoc", false);
                    this.ImportTableData(sqlTransaction, "DocumentStats", true);
                    this.ImportTableData(sqlTransaction, "DocumentTrack", false);
                    this.ImportTableData(sqlTransaction, "DocumentVersion", true);
                    
                    // Commit runs only after all sixteen tables were emptied and refilled.
                    sqlTransaction.Commit();
                }
                catch (Exception)
                {
                    // Rollback undoes every delete and insert made so far. The bare throw then
                    // passes the original exception on unchanged.
                    sqlTransaction.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// Runs as two separate commands with no shared transaction. The table name is the
        /// qualifier plus "TabModuleSettings", with no owner part and no "dl_" prefix.
        /// </summary>
        public override void RenameLocalSettings()
        {
            // Renames every matching setting name. For example, "xsdl_GridLayout" becomes
            // "dl_GridLayout". REPLACE swaps each occurrence in the name, and in LIKE the "_"
            // matches any single character.
            SqlHelper.ExecuteNonQuery(this.ConnectionString, CommandType.Text, string.Format("UPDATE {0} SET SettingName = REPLACE(SettingName, 'xsdl_', 'dl_') WHERE SettingName LIKE 'xsdl_%'", this.ObjectQualifier + "TabModuleSettings"));
            // Must run after the rename, because it matches the new name "dl_GridLayout". A value
            // "XSGrid" then becomes "Grid".
            SqlHelper.ExecuteNonQuery(this.ConnectionString, CommandType.Text, string.Format("UPDATE {0} SET SettingValue = REPLACE(SettingValue, 'XSGrid', 'Grid') WHERE SettingName = 'dl_GridLayout'", this.ObjectQualifier + "TabModuleSettings"));
        }

        public override void RenameGlobalSettings()
        {
            // Same rename as for tab module settings, but on the qualifier plus "ModuleSettings".
            SqlHelper.ExecuteNonQuery(this.ConnectionString, CommandType.Text, string.Format("UPDATE {0} SET SettingName = REPLACE(SettingName, 'xsdl_', 'dl_') WHERE SettingName LIKE 'xsdl_%'", this.ObjectQualifier + "ModuleSettings"));
        }

        public override void RenameFiles(string tableName)
        {
            // tableName is resolved to the "dl_" name, and each internal file name has ".xsdl."
            // swapped for ".dl.". For example, "report.xsdl.pdf" becomes "report.dl.pdf".
            SqlHelper.ExecuteNonQuery(this.ConnectionString, CommandType.Text, string.Format("UPDATE {0} SET DocumentNameInternal = REPLACE(DocumentNameInternal, '.xsdl.', '.dl.') WHERE DocumentNameInternal LIKE '%.xsdl.%'", this.GetFullyQualifiedName(tableName)));
        }

        public override void UpdateModuleDefinition(int oldModuleDefId, int newModuleDefId)
        {
            // The two ids are formatted into the SQL text. With qualifier "dorvator_", old 12 and
            // new 40, the command is "UPDATE dorvator_Modules SET ModuleDefID = 40 WHERE
            // ModuleDefID = 12".
            SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.Text, string.Format("UPDATE {0} SET ModuleDefID = {1} WHERE ModuleDefID = {2}", ObjectQualifier + "Modules", newModuleDefId, oldModuleDefId));
        }

        public override void RunUninstallScript(string uninstallScript)
        {
            // Substitutes the configured owner and qualifier for the script's placeholder tokens
            // before the script runs as one text command. For example, with owner "dbo." and
            // qualifier "dorvator_", "{databaseOwner}{objectQualifier}dl_Folder" becomes
            // "dbo.dorvator_dl_Folder".
            uninstallScript = uninstallScript.Replace("{databaseOwner}", this.DatabaseOwner).Replace("{objectQualifier}", this.ObjectQualifier);
            // The whole script is sent as one text command on its own connection, outside any
            // transaction.
            SqlHelper.ExecuteNonQuery(this.ConnectionString, CommandType.Text, uninstallScript);
        }

        /// <summary>
        /// Replaces one destination table with the old table's rows, using the caller's
        /// transaction. The destination is emptied first, so after a successful call it holds
        /// exactly the copied rows.
        /// </summary>
        private void ImportTableData(MySqlTransaction oTrans, string tableName, bool tableHasIdentityColumn)
        {
            // Deleting before copying keeps rows that are already present from colliding with the
            // copied rows' keys.
            this.DeleteDataFromDestinationTable(oTrans, tableName);

            // The copied rows keep their original ids, so references between tables still line up.
            if (tableHasIdentityColumn)
            {
                this.SetIdentityInsert(oTrans, tableName, true);
            }

            // Runs between the two identity switches, so the copied identity values are inserted
            // as they are.
            this.CopyTableData(oTrans, tableName);

            if (tableHasIdentityColumn)
            {
                // Switched back off for each table, so every table's copy starts from the same
                // state.
                this.SetIdentityInsert(oTrans, tableName, false);
            }
        }

        private void CopyTableData(MySqlTransaction oTrans, string tableName)
        {
            // Reads every row of the old table into memory at once, through the same transaction.
            var dataSet = SqlHelper.ExecuteDataset(oTrans, CommandType.Text, string.Format("SELECT * FROM {0}", this.GetOldFullyQualifiedName(tableName)));

            // With no result table nothing is inserted, and the destination stays empty after the
            // delete above.
            if (dataSet == null || dataSet.Tables.Count <= 0)
            {
                return;
            }

            var dataTable = dataSet.Tables[0];

            // Columns are read from the old table, so the old and new tables need matching column
            // names.
            var colCount = dataTable.Columns.Count;
            foreach (DataRow dataRow in dataTable.Rows)
            {
                // Builds one parameterised INSERT per row. For example, columns Id and Name give
                // "INSERT INTO dbo.dorvator_dl_Category ([Id], [Name]) VALUES (@Id, @Name)".
                var sqlParams = new MySqlParameter[colCount];
                var sbColumnNames = new System.Text.StringBuilder();
                var sbParameters = new System.Text.StringBuilder();
                for (var col = 0; col < colCount; col++)
                {
                    var columnName = dataTable.Columns[col].ColumnName;
                    // The row's value is bound exactly as read, DBNull included, so NULL columns
                    // stay NULL.
                    sqlParams[col] = GetParameter(dataRow[col], columnName);
                    // Back quotes let column names that are reserved words (View, Add, Delete) still
                    // parse.
                    sbColumnNames.Append("`" + columnName + "`");
                    sbParameters.Append("@" + columnName);
                    // Separators go only between entries. For three columns the column list reads
                    // "`A`, `B`, `C`".
                    if (col < (colCount - 1))
                    {
                        sbColumnNames.Append(", ");
                        sbParameters.Append(", ");
                    }
                }
                // Each row becomes its own INSERT command in the shared transaction. A failure on
                // any row aborts the whole copy through the caller's rollback.
                SqlHelper.ExecuteNonQuery(oTrans, CommandType.Text, string.Format("INSERT INTO {0} ({1}) VALUES ({2})", this.GetFullyQualifiedName(tableName), sbColumnNames, sbParameters), sqlParams);
            }
        }

        private static MySqlParameter GetParameter(object value, string parameterName)
        {
            return new MySqlParameter("@" + parameterName, value);
        }

        private void SetIdentityInsert(MySqlTransaction oTrans, string tableName, bool enable)
        {
            // MariaDB takes explicit values for AUTO_INCREMENT columns as they are: there is no
            // IDENTITY_INSERT switch to run.
        }

        private void DeleteDataFromDestinationTable(MySqlTransaction oTrans, string tableName)
        {
            // Removes all rows of the "dl_" table inside the transaction, so a later rollback
            // brings them back.
            SqlHelper.ExecuteNonQuery(oTrans, CommandType.Text, string.Format("DELETE FROM {0}", this.GetFullyQualifiedName(tableName)));
        }

        #endregion
    }
}
