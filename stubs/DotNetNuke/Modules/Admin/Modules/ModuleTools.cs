// Stand-in for the platform's host tools of a module's business controller (host only): export a module's content, import it
// into another module, list the search documents changed since a date, run the controller's upgrade for a version, and publish,
// roll back or delete a version of the module's content (page versioning).
using System;
using System.Globalization;
using System.Linq;
using System.Web.UI.WebControls;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Framework;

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
