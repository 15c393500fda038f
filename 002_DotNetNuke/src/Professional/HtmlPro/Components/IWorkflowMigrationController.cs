using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Professional.HtmlPro.Components
{
    /// <summary>
    /// Steps that move HTML workflows into content workflows (see <see cref="WorkflowMigrationController"/>).
    /// </summary>
    public interface IWorkflowMigrationController
    {
        void RenameExistingWorkflows(PortalInfo portal);

        void MigrateWorkflows();

        void PromoteModuleWorkflowToTabs();

        void DeleteNotifications();
    }
}
