// Stand-in for the platform's content workflow manager: workflows and their states in MariaDB.
using System;
using System.Collections.Generic;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Content.Workflow.Exceptions;
using DotNetNuke.Framework;

namespace DotNetNuke.Entities.Content.Workflow
{
    public partial class WorkflowManager : ServiceLocator<IWorkflowManager, WorkflowManager>, IWorkflowManager
    {
        internal const string WorkflowSelect = "SELECT WorkflowID, WorkflowName, WorkflowKey, Description, IFNULL(PortalID, -1) AS PortalID, IsDeleted FROM ContentWorkflows ";

        public Entities.Workflow GetWorkflow(int workflowId)
        {
            return WithStates(CBO.FillObject<Entities.Workflow>(DataProvider.Instance().Query(WorkflowSelect + "WHERE WorkflowID = @p0", workflowId)));
        }

        public IEnumerable<Entities.Workflow> GetWorkflows(int portalId)
        {
            return CBO.FillCollection<Entities.Workflow>(DataProvider.Instance().Query(WorkflowSelect + "WHERE PortalID = @p0 AND IsDeleted = 0 ORDER BY WorkflowID", portalId))
                      .Select(WithStates).ToList();
        }

        public void UpdateWorkflow(Entities.Workflow workflow)
        {
            if (Convert.ToInt32(DataProvider.Instance().QueryScalar("SELECT COUNT(*) FROM ContentWorkflows WHERE PortalID = @p0 AND WorkflowName = @p1 AND WorkflowID <> @p2", workflow.PortalID, workflow.WorkflowName, workflow.WorkflowID)) > 0)
            {
                throw new WorkflowException("A workflow named " + workflow.WorkflowName + " already exists in the portal.");
            }
            DataProvider.Instance().Execute("UPDATE ContentWorkflows SET WorkflowName = @p1, Description = @p2, IsDeleted = @p3 WHERE WorkflowID = @p0",
                workflow.WorkflowID, workflow.WorkflowName, workflow.Description, workflow.IsDeleted);
            DataCache.RemoveCache(string.Format("ContentWorkflows:{0}", workflow.WorkflowID));
        }

        internal static Entities.Workflow WithStates(Entities.Workflow workflow)
        {
            if (workflow != null)
            {
                workflow.States = CBO.FillCollection<Entities.WorkflowState>(DataProvider.Instance().Query(
                    "SELECT StateID, WorkflowID, StateName, `Order`, IsSystem, IsActive FROM ContentWorkflowStates WHERE WorkflowID = @p0 ORDER BY `Order`", workflow.WorkflowID));
            }
            return workflow;
        }

        protected override Func<IWorkflowManager> GetFactory()
        {
            return () => new WorkflowManager();
        }
    }
}
