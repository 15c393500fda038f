// Stand-in for the platform's content workflow state (table ContentWorkflowStates).
using System;

namespace DotNetNuke.Entities.Content.Workflow.Entities
{
    [Serializable]
    public partial class WorkflowState
    {
        public int StateID { get; set; }
        public int WorkflowID { get; set; }
        public string StateName { get; set; }
        public int Order { get; set; }
        public bool IsSystem { get; set; }
        public bool IsActive { get; set; }
    }
}
