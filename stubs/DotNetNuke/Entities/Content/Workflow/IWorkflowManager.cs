// Stand-in for the platform's content workflow manager contract.
using System.Collections.Generic;

namespace DotNetNuke.Entities.Content.Workflow
{
    public partial interface IWorkflowManager
    {
        Entities.Workflow GetWorkflow(int workflowId);
        IEnumerable<Entities.Workflow> GetWorkflows(int portalId);
        void UpdateWorkflow(Entities.Workflow workflow);
    }
}
