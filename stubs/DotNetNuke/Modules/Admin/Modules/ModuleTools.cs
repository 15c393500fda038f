// Stand-in for the platform's host tools of a module's business controller (host only): export a module's content, import it
// into another module, list the search documents changed since a date, run the controller's upgrade for a version, and publish,
// roll back or delete a version of the module's content (page versioning); an ISearchable module's items go to the SearchItem table.
using System;
using System.Globalization;
using System.Linq;
using System.Web.UI.WebControls;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Framework;
using DotNetNuke.Services.Search;

namespace DotNetNuke.Modules.Admin.Modules
{
    public partial class ModuleTools : PortalModuleBase
    {
        protected TextBox txtModuleId;
        protected TextBox txtContent;
        protected TextBox txtVersion;
        protected TextBox txtBeginDate;
        protected LinkButton cmdExport;
        protected LinkButton cmdImport;
        protected LinkButton cmdIndex;
        protected LinkButton cmdUpgrade;
        protected LinkButton cmdPublish;
        protected LinkButton cmdRollBack;
        protected LinkButton cmdDeleteVersion;
        protected Label lblMessage;
        protected Repeater rptDocuments;

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            cmdExport.Click += (s, a) => Run(c => txtContent.Text = ((IPortable)c).ExportModule(TargetModule.ModuleID));
            cmdImport.Click += (s, a) => Run(c => ((IPortable)c).ImportModule(TargetModule.ModuleID, txtContent.Text, txtVersion.Text, UserId));
            cmdIndex.Click += (s, a) => Run(c =>
            {
                if (c is ISearchable)
                {
                    return StoreSearchItems(((ISearchable)c).GetSearchItems(TargetModule));
                }
                var documents = ((ModuleSearchBase)c).GetModifiedSearchDocuments(TargetModule, DateTime.Parse(txtBeginDate.Text, CultureInfo.InvariantCulture));
                rptDocuments.DataSource = documents;
                rptDocuments.DataBind();
                return documents.Count.ToString(CultureInfo.InvariantCulture) + " document(s).";
            });
            cmdUpgrade.Click += (s, a) => Run(c => ((IUpgradeable)c).UpgradeModule(txtVersion.Text));
            cmdPublish.Click += (s, a) => Run(c => ((IVersionable)c).PublishVersion(TargetModule.ModuleID, Version));
            cmdRollBack.Click += (s, a) => Run(c => "New version " + ((IVersionable)c).RollBackVersion(TargetModule.ModuleID, Version) + ".");
            cmdDeleteVersion.Click += (s, a) => Run(c => ((IVersionable)c).DeleteVersion(TargetModule.ModuleID, Version));
        }

        private ModuleInfo TargetModule
        {
            get { return ModuleController.Instance.GetModule(int.Parse(txtModuleId.Text.Trim(), CultureInfo.InvariantCulture)); }
        }

        /// <summary>The host's indexer for an ISearchable module: each item replaces the one stored under its module and key.</summary>
        private static string StoreSearchItems(SearchItemInfoCollection items)
        {
            if (items == null)
            {
                return "No search items.";
            }
            foreach (SearchItemInfo item in items)
            {
                DataProvider.Instance().Execute("REPLACE INTO SearchItem (ModuleID, SearchKey, Title, Description, Author, PubDate, Content, GUID, ImageFileID) " +
                    "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", item.ModuleId, item.SearchKey, item.Title, item.Description, item.Author, item.PubDate, item.Content, item.GUID, item.ImageFileId);
            }
            return items.Count.ToString(CultureInfo.InvariantCulture) + " search item(s).";
        }

        private int Version
        {
            get { return int.Parse(txtVersion.Text.Trim(), CultureInfo.InvariantCulture); }
        }

        private void Run(Action<object> action)
        {
            Run(c => { action(c); return null; });
        }

        private void Run(Func<object, string> action)
        {
            try
            {
                var module = TargetModule;
                var desktopModule = module == null ? null : DesktopModuleController.GetDesktopModule(module.DesktopModuleID, module.PortalID);
                if (desktopModule == null || string.IsNullOrEmpty(desktopModule.BusinessControllerClass))
                {
                    lblMessage.Text = "The module has no business controller.";
                    return;
                }
                var controller = Reflection.CreateObject(Reflection.CreateType(desktopModule.BusinessControllerClass));
                var result = action(controller);
                lblMessage.Text = string.IsNullOrEmpty(result) ? "Done." : result;
            }
            catch (Exception ex)
            {
                lblMessage.Text = "Error: " + ex.Message;
            }
        }
    }
}
