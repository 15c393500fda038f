// Stand-in for the platform's file manager page (admin): the folders and files of a portal's folder
// mappings through the folder and file managers, and the mapping's settings (the access keys stored
// encrypted with the host GUID, as a folder provider's settings control stores them).
using System;
using System.Linq;
using System.Web;
using System.Web.UI.WebControls;
using DotNetNuke.Common;
using DotNetNuke.Entities.Host;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Security;
using DotNetNuke.Services.FileSystem;

namespace DotNetNuke.Modules.Admin.FileManagement
{
    public partial class ViewFileManager : PortalModuleBase
    {
        protected Label lblMessage;
        protected DropDownList ddlMapping;
        protected TextBox txtAccessKeyId;
        protected TextBox txtSecretAccessKey;
        protected TextBox txtBucket;
        protected TextBox txtProtocol;
        protected TextBox txtServiceUrl;
        protected LinkButton cmdSaveSettings;
        protected Label lblFolder;
        protected Repeater rptFolders;
        protected Repeater rptFiles;
        protected TextBox txtNewFolder;
        protected LinkButton cmdAddFolder;
        protected FileUpload fileUpload;
        protected LinkButton cmdUpload;
        protected TextBox txtFolderName;
        protected LinkButton cmdRenameFolder;
        protected LinkButton cmdDeleteFolder;
        protected TextBox txtCheckFile;
        protected LinkButton cmdCheckFile;

        private FolderMappingInfo _mapping;
        private IFolderInfo _folder;

        /// <summary>
        /// None of these handlers checks the folder's permissions before adding, uploading,
        /// renaming or deleting. The platform's file manager checks the current user's folder
        /// permissions, such as WRITE, before each action.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            ddlMapping.SelectedIndexChanged += (s, a) => Response.Redirect(Globals.NavigateURL(TabId, "", "mappingId=" + ddlMapping.SelectedValue), true);
            cmdSaveSettings.Click += (s, a) => Run(SaveSettings);
            cmdAddFolder.Click += (s, a) => Run(() => FolderManager.Instance.AddFolder(_mapping, _folder.FolderPath + txtNewFolder.Text));
            cmdUpload.Click += (s, a) => Run(() => FileManager.Instance.AddFile(_folder, System.IO.Path.GetFileName(fileUpload.PostedFile.FileName), fileUpload.PostedFile.InputStream));
            cmdRenameFolder.Click += (s, a) => Run(() =>
                                                       {
                                                           FolderManager.Instance.RenameFolder(_folder, txtFolderName.Text);
                                                           _folder = FolderManager.Instance.GetFolder(_folder.FolderID);
                                                       });
            cmdDeleteFolder.Click += (s, a) => Run(DeleteFolder);
            cmdCheckFile.Click += (s, a) => Run(() => lblMessage.Text = FileManager.Instance.FileExists(_folder, txtCheckFile.Text) ? "The file exists." : "The file does not exist.");
            rptFiles.ItemCommand += (s, a) => Run(() => OnFileCommand(a));
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            var mappings = FolderMappingController.Instance.GetFolderMappings(PortalId);
            int mappingId;
            _mapping = int.TryParse(Request.QueryString["mappingId"], out mappingId) ? mappings.FirstOrDefault(m => m.FolderMappingID == mappingId) : null;
            int folderId;
            if (int.TryParse(Request.QueryString["folderId"], out folderId))
            {
                _folder = FolderManager.Instance.GetFolder(folderId);
                _mapping = _folder == null ? _mapping : mappings.FirstOrDefault(m => m.FolderMappingID == _folder.FolderMappingID);
            }
            _mapping = _mapping ?? mappings.FirstOrDefault();
            if (_mapping == null)
            {
                lblMessage.Text = "This portal has no folder mapping.";
                return;
            }
            // A mapping's top folder is its folder with the shortest path.
            _folder = _folder ?? FolderManager.Instance.GetFolders(PortalId).Where(f => f.FolderMappingID == _mapping.FolderMappingID).OrderBy(f => f.FolderPath.Length).FirstOrDefault();
            if (!IsPostBack)
            {
                ddlMapping.DataSource = mappings;
                ddlMapping.DataBind();
                ddlMapping.SelectedValue = _mapping.FolderMappingID.ToString();
                txtBucket.Text = (string) _mapping.FolderMappingSettings["Bucket"];
                txtProtocol.Text = (string) _mapping.FolderMappingSettings["Protocol"];
                txtServiceUrl.Text = (string) _mapping.FolderMappingSettings["ServiceURL"];
            }
            if (_folder != null && Request.QueryString["download"] != null)
            {
                Run(Download);
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (_folder == null)
            {
                return;
            }
            lblFolder.Text = HttpUtility.HtmlEncode(_folder.FolderPath);
            Run(() =>
                    {
                        FolderProvider provider = FolderProvider.Instance(_mapping.FolderProviderType);
                        rptFolders.DataSource = FolderManager.Instance.GetFolders(_folder);
                        rptFolders.DataBind();
                        rptFiles.DataSource = provider.GetFiles(_folder).Select(name => FileManager.Instance.GetFile(_folder, name)).Select(file => new
                            {
                                file.FileName,
                                Size = provider.GetFileSize(file),
                                LastModificationTime = provider.GetLastModificationTime(file),
                                Url = FileManager.Instance.GetUrl(file),
                                StreamUrl = Globals.NavigateURL(TabId, "", "folderId=" + _folder.FolderID, "download=" + HttpUtility.UrlEncode(file.FileName))
                            }).ToList();
                        rptFiles.DataBind();
                    });
        }

        protected string FolderUrl(IFolderInfo folder)
        {
            return Globals.NavigateURL(TabId, "", "folderId=" + folder.FolderID);
        }

        private void Run(Action action)
        {
            try
            {
                action();
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception ex)
            {
                lblMessage.Text = HttpUtility.HtmlEncode(ex.Message);
            }
        }

        private void SaveSettings()
        {
            var security = new PortalSecurity();
            if (txtAccessKeyId.Text.Length > 0)
            {
                _mapping.FolderMappingSettings["AccessKeyId"] = security.Encrypt(Host.GUID, txtAccessKeyId.Text);
            }
            if (txtSecretAccessKey.Text.Length > 0)
            {
                _mapping.FolderMappingSettings["SecretAccessKey"] = security.Encrypt(Host.GUID, txtSecretAccessKey.Text);
            }
            _mapping.FolderMappingSettings["Bucket"] = txtBucket.Text;
            _mapping.FolderMappingSettings["Protocol"] = txtProtocol.Text;
            _mapping.FolderMappingSettings["ServiceURL"] = txtServiceUrl.Text;
            FolderMappingController.Instance.UpdateFolderMapping(_mapping);
            lblMessage.Text = "The settings are saved.";
        }

        private void OnFileCommand(RepeaterCommandEventArgs e)
        {
            IFileInfo file = FileManager.Instance.GetFile(_folder, (string) e.CommandArgument);
            if (e.CommandName == "Rename")
            {
                FileManager.Instance.RenameFile(file, ((TextBox) e.Item.FindControl("txtNewName")).Text);
            }
            else if (e.CommandName == "Delete")
            {
                FileManager.Instance.DeleteFile(file);
            }
        }

        private void DeleteFolder()
        {
            IFolderInfo parent = FolderManager.Instance.GetFolder(PortalId, FolderManager.ParentPath(_folder.FolderPath));
            FolderManager.Instance.DeleteFolder(_folder);
            Response.Redirect(parent == null ? Globals.NavigateURL(TabId) : FolderUrl(parent), true);
        }

        private void Download()
        {
            IFileInfo file = FileManager.Instance.GetFile(_folder, Request.QueryString["download"]);
            using (var content = FileManager.Instance.GetFileContent(file))
            {
                Response.Clear();
                Response.ContentType = MimeMapping.GetMimeMapping(file.FileName);
                Response.AddHeader("Content-Disposition", "attachment; filename=\"" + file.FileName + "\"");
                content.CopyTo(Response.OutputStream);
            }
            Response.End();
        }
    }
}
