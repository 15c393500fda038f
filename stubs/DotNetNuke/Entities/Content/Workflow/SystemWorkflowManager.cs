// Stand-in for the platform's system workflows of a portal: Direct Publish, Save Draft and Content Approval.
using System;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Content.Workflow.Exceptions;
using DotNetNuke.Framework;

namespace DotNetNuke.Entities.Content.Workflow
{
    public partial class SystemWorkflowManager : ServiceLocator<ISystemWorkflowManager, SystemWorkflowManager>, ISystemWorkflowManager
    {
        public const string DirectPublishWorkflowKey = "DirectPublish";
        public const string SaveDraftWorkflowKey = "SaveDraft";
        public const string ContentAprovalWorkflowKey = "ContentApproval";

        public void CreateSystemWorkflows(int portalId)
        {
            CreateWorkflow(portalId, "Direct Publish", DirectPublishWorkflowKey, "Content is published at once.", "Published");
            CreateWorkflow(portalId, "Save Draft", SaveDraftWorkflowKey, "Content is saved as a draft, then published.", "Draft", "Published");
            CreateWorkflow(portalId, "Content Approval", ContentAprovalWorkflowKey, "Content is reviewed before it is published.", "Draft", "Ready for Review", "Published");
        }

        public Entities.Workflow GetDirectPublishWorkflow(int portalId)
        {
            return GetSystemWorkflow(portalId, DirectPublishWorkflowKey);
        }

        public Entities.Workflow GetSaveDraftWorkflow(int portalId)
        {
            return GetSystemWorkflow(portalId, SaveDraftWorkflowKey);
        }

        public Entities.Workflow GetContentApprovalWorkflow(int portalId)
        {
            return GetSystemWorkflow(portalId, ContentAprovalWorkflowKey);
        }

        private static Entities.Workflow GetSystemWorkflow(int portalId, string key)
        {
            return WorkflowManager.WithStates(CBO.FillObject<Entities.Workflow>(DataProvider.Instance().Query(
                WorkflowManager.WorkflowSelect + "WHERE PortalID = @p0 AND WorkflowKey = @p1 AND IsDeleted = 0", portalId, key)));
        }

        private static void CreateWorkflow(int portalId, string name, string key, string description, params string[] states)
        {
            if (Convert.ToInt32(DataProvider.Instance().QueryScalar("SELECT COUNT(*) FROM ContentWorkflows WHERE PortalID = @p0 AND WorkflowName = @p1", portalId, name)) > 0)
            {
                throw new WorkflowException("A workflow named " + name + " already exists in the portal.");
            }
            var workflowId = DataProvider.Instance().Execute(
                "INSERT INTO ContentWorkflows (PortalID, WorkflowName, Description, IsDeleted, StartAfterCreating, StartAfterEditing, DispositionEnabled, WorkflowKey) VALUES (@p0, @p1, @p2, 0, 1, 1, 0, @p3)",
                portalId, name, description, key);
            for (var i = 0; i < states.Length; i++)
            {
                DataProvider.Instance().Execute(
                    "INSERT INTO ContentWorkflowStates (WorkflowID, StateName, `Order`, IsActive, SendEmail, SendMessage, IsDisposalState, OnCompleteMessageSubject, OnCompleteMessageBody, OnDiscardMessageSubject, OnDiscardMessageBody, IsSystem) VALUES (@p0, @p1, @p2, 1, 0, 1, 0, '', '', '', '', @p3)",
                    workflowId, states[i], i + 1, i == 0 || i == states.Length - 1);
            }
        }

        protected override Func<ISystemWorkflowManager> GetFactory()
        {
            return () => new SystemWorkflowManager();
        }
    }
}
