/*
 * Builds the library's main view on each request. OnInit loads the grid user control named by the
 * dl_GridLayout setting, or GridDocument.ascx, into plhGrid. Page_Load then fills Security's
 * members from the portal and user, creates and syncs a root folder when the portal has none, and
 * passes module settings to the grid and to the edit, version, category and upload controls. On
 * full page requests it also renders both trees as HTML. The order matters: EnsureRootFolder reads
 * Security.PortalRootFolder and Security.SecureFiles, and the trees ask Security for each node's
 * rights, so SetupSecurity must run first.
 */
using System;
using System.Collections;
using System.IO;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using DotNetNuke.Common;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Security;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// The module's main view: the folder and category trees, and the panes (grid, category, edit,
    /// upload, versions) that the trees and the grid open through callbacks.
    /// </summary>
    public class DocumentLibrary : PortalModuleBase, IActionable
    {
        protected PlaceHolder plhGrid;
        protected Literal litFolderTree;
        protected Literal litCategoryTree;
        /// <summary>
        /// Panes the grid and trees open; SetupChildren gives them portal, module and setting
        /// values on every request, postbacks included.
        /// </summary>
        protected EditCategory ctlEditCategory;
        protected EditDocument ctlEditDocument;
        protected UploadDocument ctlUploadDocument;
        protected EditDocumentVersion ctlEditDocumentVersion;

        /// <summary>
        /// Created in OnInit rather than declared in markup so the layout setting can pick its
        /// control; SetupChildren needs it to exist.
        /// </summary>
        private GridDocument _grid;

        /// <summary>
        /// Null when the setting is missing or not a string; callers parse it or fall back to a
        /// default.
        /// </summary>
        private string Setting(string name)
        {
            return Settings[name] as string;
        }

        /// <summary>
        /// A missing value, or one bool.TryParse rejects such as "1", gives the default; "True" and
        /// "false" parse in any letter case.
        /// </summary>
        private bool BoolSetting(string name, bool defaultValue)
        {
            bool value;
            return bool.TryParse(Setting(name), out value) ? value : defaultValue;
        }

        /// <summary>
        /// Same fallback for whole numbers, e.g. dl_ItemsPerPage unset or "ten" gives 10.
        /// </summary>
        private int IntSetting(string name, int defaultValue)
        {
            int value;
            return int.TryParse(Setting(name), out value) ? value : defaultValue;
        }

        /// <summary>
        /// Pipe-joined role names for SetupSecurity to split. Administrators and superusers get
        /// only the marker "#ADMINROLE#". Anonymous users (UserId -1) get an empty string, which
        /// Split turns into one empty entry. Everyone else gets their portal roles, and a null role
        /// list also gives an empty string.
        /// </summary>
        private string UserRoles
        {
            get
            {
                if (PortalSecurity.IsInRole(PortalSettings.AdministratorRoleName) || UserInfo.IsSuperUser)
                {
                    return "#ADMINROLE#";
                }
                if (UserId == -1)
                {
                    return string.Empty;
                }
                var roles = new RoleController().GetRolesByUser(UserId, PortalId);
                return roles != null ? string.Join("|", roles) : "";
            }
        }

        /// <summary>
        /// The grid is added during Init so it joins the control tree before view state loads and
        /// keeps its state across postbacks.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            var layout = Setting("dl_GridLayout");
            // The cast throws if the configured control does not derive from GridDocument.
            _grid = (GridDocument)LoadControl(string.IsNullOrEmpty(layout) ? "GridDocument.ascx" : layout);
            _grid.ID = "ctlGridDocument";
            plhGrid.Controls.Add(_grid);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                SetupSecurity();
                EnsureRootFolder();
                SetupChildren();
                Page.ClientScript.RegisterClientScriptInclude("dlHelp", ResolveUrl("js/help.js"));
                Page.ClientScript.RegisterClientScriptInclude("dlUtils", ResolveUrl("js/utils.js"));
                // Trees are built only outside Anthem callbacks, so callbacks skip both database
                // reads and the per-node rights checks.
                if (!Anthem.Manager.IsCallBack)
                {
                    litFolderTree.Text = FolderTree();
                    litCategoryTree.Text = CategoryTree();
                }
            }
            catch (Exception exc)
            {
                // Any failure during setup goes to DNN's module load exception handling instead of
                // escaping the page.
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        private void SetupSecurity()
        {
            // Kept without a trailing separator, e.g. "C:\site\Portals\0\" becomes
            // "C:\site\Portals\0", like the root folder path EnsureRootFolder stores.
            Security.PortalRootFolder = PortalSettings.HomeDirectoryMapPath.TrimEnd('\\', '/');
            Security.UserAdministratorRoleName = PortalSettings.AdministratorRoleName;
            Security.UserIsAuthenticated = Request.IsAuthenticated;
            Security.UserIsSuperUser = UserInfo.IsSuperUser;
            // Administrators thus hold the single role "#ADMINROLE#", and anonymous users hold one
            // empty role name.
            Security.UserRoles = UserRoles.Split('|');
            Security.UserId = UserId;
            Security.UserName = UserInfo.Username;
            Security.UserFullName = UserInfo.Profile.FullName;
            Security.TabModuleId = TabModuleId;
            Security.SecureFiles = BoolSetting("dl_SecureFiles", false);
            Security.ConfirmDownload = BoolSetting("dl_ConfirmDownload", false);
            // Sender address, portal alias and host SMTP settings go to Security as one Hashtable
            // keyed by name.
            var htMailInfo = new Hashtable();
            htMailInfo["MailFrom"] = PortalSettings.Email;
            htMailInfo["SMTPServer"] = Entities.Host.Host.SMTPServer;
            htMailInfo["SMTPAuthentication"] = Entities.Host.Host.SMTPAuthentication;
            htMailInfo["SMTPUsername"] = Entities.Host.Host.SMTPUsername;
            htMailInfo["SMTPPassword"] = Entities.Host.Host.SMTPPassword;
            htMailInfo["PortalAlias"] = PortalSettings.PortalAlias.HTTPAlias;
            Security.MailInfo = htMailInfo;
        }

        /// <summary>
        /// With no folder in the database yet, the portal's home folder becomes the root and is synced in.
        /// </summary>
        private void EnsureRootFolder()
        {
            var controller = new DocumentLibraryController();
            // Any existing root stops here, so the insert and sync happen only on the first load
            // for a portal with no folders.
            if (controller.SelectFolderRoot(PortalId) != null)
            {
                return;
            }
            var directoryInfo = new DirectoryInfo(PortalSettings.HomeDirectoryMapPath);
            // The home directory's name and path, trimmed like PortalRootFolder, become the new
            // folder's name and path; its id seeds the sync.
            var folderId = controller.InsertFolder(-1, directoryInfo.Name.Trim(), directoryInfo.FullName.TrimEnd('\\', '/'), false, false, "", PortalId);
            var parameter = new SynchronizationParameter
            {
                DirectoryInfo = directoryInfo,
                FolderId = folderId,
                PortalRootFolder = Security.PortalRootFolder,
                PortalId = PortalId,
                TabModuleId = TabModuleId,
                ModuleId = ModuleId,
                RootFolderModePortal = true,
                UserId = UserId,
                UserName = UserInfo.Username,
                UserFullName = UserInfo.Profile.FullName,
                SecureFiles = Security.SecureFiles,
                LogsFolderPath = Server.MapPath(ResolveUrl("logs"))
            };
            new Synchronization(parameter).SyncThread();
        }

        private void SetupChildren()
        {
            // Flat view needs both the mode toggle (default true) and dl_ModeId equal to "1"; with
            // dl_ModeId unset the tree view is used.
            var flatView = BoolSetting("dl_ModeToggle", true) && Setting("dl_ModeId") == "1";
            var versioning = BoolSetting("dl_VersioningEnabled", true);
            var bigUploads = BoolSetting("dl_BigUploads", false);
            // These are -1 when unset; they seed the grid's start node and the panes' relative
            // roots below.
            var restrictFolder = IntSetting("dl_RestrictFolderId", -1);
            var restrictCategory = IntSetting("dl_RestrictCategoryId", -1);

            _grid.LocalResourceFile = LocalResourceFile;
            _grid.PortalId = PortalId;
            _grid.TabModuleId = TabModuleId;
            _grid.UserId = UserId;
            _grid.UserAdministratorRoleName = PortalSettings.AdministratorRoleName;
            _grid.IsFlatView = flatView;
            _grid.DisplayNavigation = BoolSetting("dl_DisplayNavigation", true);
            // Unset, the display length is int.MaxValue, and the box size below falls back to
            // "320x240".
            _grid.DisplayLength = IntSetting("dl_DisplayLength", int.MaxValue);
            _grid.DisplayDocumentIcon = BoolSetting("dl_DisplayDocumentIcon", true);
            _grid.DisplayDocumentDescription = BoolSetting("dl_DisplayDocumentDescription", true);
            _grid.DisplayDocumentSize = BoolSetting("dl_DisplayDocumentSize", true);
            _grid.DisplayDocumentUploaded = BoolSetting("dl_DisplayDocumentUploaded", false);
            _grid.DisplayDocumentModified = BoolSetting("dl_DisplayDocumentModified", false);
            _grid.DisplayMedia = BoolSetting("dl_DisplayMedia", true);
            _grid.BoxSize = Setting("dl_BoxSize") ?? "320x240";
            _grid.EnableWebDav = BoolSetting("dl_EnableWebDav", false);
            // Only the exact value "UNC" switches on UNC share mode.
            _grid.RootFolderModeUNCShare = Setting("dl_RootFolderMode") == "UNC";
            _grid.VersioningEnabled = versioning;
            // Paging, start node and sort are set only on the first request; postbacks keep what
            // the grid already holds, so the user's navigation is not reset.
            if (!IsPostBack)
            {
                _grid.ItemsPerPage = IntSetting("dl_ItemsPerPage", 10);
                // The query parameter m overrides dl_ModeId, and only "c" selects categories; e.g.
                // ?m=c with no category restriction starts the grid at category -1.
                var categoryMode = (Request.QueryString["m"] ?? Setting("dl_ModeId")) == "c";
                _grid.FolderOrCategoryID = categoryMode ? restrictCategory : restrictFolder;
                _grid.IsFolderTree = !categoryMode;
                // May replace the start node with a folder or category named in the URL.
                OpenNamedFolderOrCategory();
                var sort = Setting("dl_SortByDocument");
                // Sort is stored as "Field|Direction", e.g. "Name|desc" gives field Name and
                // direction DESC; a value without a pipe leaves the grid's default sort.
                if (!string.IsNullOrEmpty(sort) && sort.Contains("|"))
                {
                    _grid.SortFieldName = sort.Split('|')[0];
                    _grid.SortFieldDirection = sort.Split('|')[1].ToUpperInvariant();
                }
            }

            ctlEditDocument.PortalId = PortalId;
            ctlEditDocument.ModuleId = ModuleId;
            ctlEditDocument.IsFlatView = flatView;
            ctlEditDocument.FolderIDRelativeRoot = restrictFolder;
            ctlEditDocument.VersioningEnabled = versioning;
            // The edit pane uses the folder tree unless a category restriction is set, whatever
            // the query mode.
            ctlEditDocument.IsFolderTree = restrictCategory == -1;
            ctlEditDocument.AllowListModeToggle = BoolSetting("dl_ModeToggle", true);

            ctlEditDocumentVersion.LocalResourceFile = LocalResourceFile;
            ctlEditDocumentVersion.PortalId = PortalId;
            ctlEditDocumentVersion.TabModuleId = TabModuleId;
            ctlEditDocumentVersion.ModuleId = ModuleId;
            ctlEditDocumentVersion.UserId = UserId;
            ctlEditDocumentVersion.UserAdministratorRoleName = PortalSettings.AdministratorRoleName;
            ctlEditDocumentVersion.IsFlatView = flatView;
            ctlEditDocumentVersion.FolderIDRelativeRoot = restrictFolder;

            ctlEditCategory.LocalResourceFile = LocalResourceFile;
            ctlEditCategory.PortalId = PortalId;
            ctlEditCategory.CategoryIDRelativeRoot = restrictCategory;

            ctlUploadDocument.StatusID = "dlStatus";
            ctlUploadDocument.PortalId = PortalId;
            ctlUploadDocument.IsFlatView = flatView;
            ctlUploadDocument.BigUploads = bigUploads;
        }

        /// <summary>
        /// The folder (fid) or category (cid) that the URL names, as the other screens' Back links and a category's direct URL
        /// give them; one shown by direct URL only opens with its key (fk, ck). The grid then shows it if the user may view it.
        /// </summary>
        private void OpenNamedFolderOrCategory()
        {
            // fid is checked first; once it parses, cid is ignored even if the folder is then
            // rejected.
            var controller = new DocumentLibraryController();
            int id;
            if (int.TryParse(Request.QueryString["fid"], out id))
            {
                var folder = controller.SelectFolder(id, UserId);
                // A missing folder, one from another portal or one whose direct key does not fit
                // is ignored silently, leaving the start node from SetupChildren.
                if (folder == null || folder.PortalId != PortalId || !KeyFits(folder.FolderDirectViewOnly, folder.FolderDirectKey, "fk")) return;
                _grid.FolderOrCategoryID = id;
                _grid.IsFolderTree = true;
            }
            else if (int.TryParse(Request.QueryString["cid"], out id))
            {
                var category = controller.SelectCategory(id);
                if (category == null || category.PortalId != PortalId || !KeyFits(category.CategoryDirectViewOnly, category.CategoryDirectKey, "ck")) return;
                _grid.FolderOrCategoryID = id;
                _grid.IsFolderTree = false;
            }
        }

        /// <summary>
        /// Items not marked direct-view-only always fit. Others need the URL parameter to equal the
        /// stored key exactly, letter case included, with null on either side counted as empty.
        /// </summary>
        private bool KeyFits(bool directViewOnly, string key, string parameter)
        {
            return !directViewOnly || (key ?? "") == (Request.QueryString[parameter] ?? "");
        }

        /// <summary>
        /// The folders the user may view, as nested lists whose links bind the grid.
        /// </summary>
        private string FolderTree()
        {
            // Emits one indented div per visible folder, in the order SelectFolderAll returns
            // them.
            var sb = new StringBuilder("<div class=\"dlTree\" id=\"dlFolderTree\">");
            foreach (DocumentLibraryInfoFolder folder in new DocumentLibraryController().SelectFolderAll(true, PortalId))
            {
                var security = Security.GetUserFolderSecurity(folder.FolderId);
                // Folders without a rights entry, without the view right, or marked
                // direct-view-only are left out; the last open only by URL with their key.
                if (security == null || !(bool)security["view"] || folder.FolderDirectViewOnly)
                {
                    continue;
                }
                // Indent grows 16px per level below the first, e.g. level 3 gives 32px; the click
                // passes "FOL|<id>" to selectTreeNode, and the name is HTML-encoded.
                sb.Append("<div style=\"padding-left:" + (folder.FolderLevel - 1) * 16 + "px\"><a href=\"javascript:void(0)\" id=\"dlNode_FOL_" + folder.FolderId + "\" onclick=\"selectTreeNode('FOL|" + folder.FolderId + "')\">" +
                          HttpUtility.HtmlEncode(folder.FolderName) + "</a></div>");
            }
            return sb.Append("</div>").ToString();
        }

        /// <summary>
        /// The categories the user may view; editors get the add, edit and delete links of the category pane.
        /// </summary>
        private string CategoryTree()
        {
            var sb = new StringBuilder("<div class=\"dlTree\" id=\"dlCategoryTree\">");
            foreach (DocumentLibraryInfoCategory category in new DocumentLibraryController().SelectCategoryAll(true, PortalId))
            {
                var security = Security.GetUserCategorySecurity(category.CategoryId);
                if (security == null || !(bool)security["view"] || category.CategoryDirectViewOnly)
                {
                    continue;
                }
                // Same layout as the folder tree, with "CAT|<id>" passed on click.
                sb.Append("<div style=\"padding-left:" + (category.CategoryLevel - 1) * 16 + "px\"><a href=\"javascript:void(0)\" id=\"dlNode_CAT_" + category.CategoryId + "\" onclick=\"selectTreeNode('CAT|" + category.CategoryId + "')\">" +
                          HttpUtility.HtmlEncode(category.CategoryName) + "</a>");
                // Each action link needs its own right. Add calls editCategory with -1 as the id
                // and this category as parent; edit and delete pass the category and its parent
                // with 'E' or 'D'.
                if ((bool)security["add"])
                {
                    sb.Append(" <a href=\"javascript:void(0)\" class=\"dlCatAdd\" onclick=\"editCategory(-1," + category.CategoryId + ",'A')\">+</a>");
                }
                if ((bool)security["edit"])
                {
                    sb.Append(" <a href=\"javascript:void(0)\" class=\"dlCatEdit\" onclick=\"editCategory(" + category.CategoryId + "," + category.CategoryParentId + ",'E')\">" +
                              Localization.GetString("cmdEditCategory.Text", LocalResourceFile) + "</a>");
                }
                if ((bool)security["delete"])
                {
                    sb.Append(" <a href=\"javascript:void(0)\" class=\"dlCatDelete\" onclick=\"editCategory(" + category.CategoryId + "," + category.CategoryParentId + ",'D')\">" +
                              Localization.GetString("cmdDeleteCategory.Text", LocalResourceFile) + "</a>");
                }
                sb.Append("</div>");
            }
            sb.Append("</div>");
            // Adding a top-level category, with -1 as both id and parent, is offered only to
            // administrators and superusers, outside the tree div.
            if (PortalSecurity.IsInRole(PortalSettings.AdministratorRoleName) || UserInfo.IsSuperUser)
            {
                sb.Append("<a href=\"javascript:void(0)\" id=\"dlAddRootCategory\" onclick=\"editCategory(-1,-1,'A')\">" +
                          Localization.GetString("cmdAddCategory.Text", LocalResourceFile) + "</a>");
            }
            return sb.ToString();
        }

        /// <summary>
        /// Moderate and Track need only View access, while the three statistics pages need Edit;
        /// each entry opens an edit control key through EditUrl.
        /// </summary>
        public ModuleActionCollection ModuleActions
        {
            get
            {
                var actions = new ModuleActionCollection();
                actions.Add(GetNextActionID(), Localization.GetString("Moderate.Action", LocalResourceFile), "", "", "", EditUrl("moderate"), false, SecurityAccessLevel.View, true, false);
                actions.Add(GetNextActionID(), Localization.GetString("Track.Action", LocalResourceFile), "", "", "", EditUrl("track"), false, SecurityAccessLevel.View, true, false);
                actions.Add(GetNextActionID(), Localization.GetString("StatsDoc.Action", LocalResourceFile), "", "", "", EditUrl("statsdoc"), false, SecurityAccessLevel.Edit, true, false);
                actions.Add(GetNextActionID(), Localization.GetString("StatsFol.Action", LocalResourceFile), "", "", "", EditUrl("statsfol"), false, SecurityAccessLevel.Edit, true, false);
                actions.Add(GetNextActionID(), Localization.GetString("StatsCat.Action", LocalResourceFile), "", "", "", EditUrl("statscat"), false, SecurityAccessLevel.Edit, true, false);
                return actions;
            }
        }
    }
}
