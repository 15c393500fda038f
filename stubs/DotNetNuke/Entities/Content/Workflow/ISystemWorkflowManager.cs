// Stand-in for the platform's system workflows contract (Direct Publish, Save Draft, Content Approval).
namespace DotNetNuke.Entities.Content.Workflow
{
    public partial interface ISystemWorkflowManager
    {
        void CreateSystemWorkflows(int portalId);
        Entities.Workflow GetDirectPublishWorkflow(int portalId);
        Entities.Workflow GetSaveDraftWorkflow(int portalId);
        Entities.Workflow GetContentApprovalWorkflow(int portalId);
    }
}
