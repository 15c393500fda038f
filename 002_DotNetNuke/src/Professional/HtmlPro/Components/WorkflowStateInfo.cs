namespace DotNetNuke.Professional.HtmlPro.Components
{
    /// <summary>
    /// A workflow of the HTML module with one of its states, as the GetWorkflows procedure returns it.
    /// </summary>
    public class WorkflowStateInfo
    {
        public int PortalID { get; set; }

        public int WorkflowID { get; set; }

        public string WorkflowName { get; set; }

        public string Description { get; set; }

        public bool IsDeleted { get; set; }

        public int StateID { get; set; }

        public string StateName { get; set; }

        public int Order { get; set; }

        public bool Notify { get; set; }

        public bool NotifyAdmin { get; set; }

        public bool IsActive { get; set; }
    }
}
