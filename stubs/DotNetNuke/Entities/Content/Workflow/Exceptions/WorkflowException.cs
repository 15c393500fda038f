// Stand-in for the platform's content workflow error.
using System;

namespace DotNetNuke.Entities.Content.Workflow.Exceptions
{
    public partial class WorkflowException : Exception
    {
        public WorkflowException(string message) : base(message)
        {
        }
    }
}
