// Stand-in for the platform's content workflow (table ContentWorkflows) with its states.
using System;
using System.Collections.Generic;
using System.Linq;

namespace DotNetNuke.Entities.Content.Workflow.Entities
{
    [Serializable]
    public partial class Workflow
    {
        public Workflow()
        {
            States = new List<WorkflowState>();
        }

        public int WorkflowID { get; set; }
        public string WorkflowName { get; set; }
        public string WorkflowKey { get; set; }
        public string Description { get; set; }
        public int PortalID { get; set; }
        public bool IsDeleted { get; set; }
        public bool IsSystem { get { return !string.IsNullOrEmpty(WorkflowKey); } }
        public IEnumerable<WorkflowState> States { get; set; }

        public WorkflowState FirstState
        {
            get { return States.OrderBy(s => s.Order).FirstOrDefault(); }
        }

        public WorkflowState LastState
        {
            get { return States.OrderBy(s => s.Order).LastOrDefault(); }
        }
    }
}
