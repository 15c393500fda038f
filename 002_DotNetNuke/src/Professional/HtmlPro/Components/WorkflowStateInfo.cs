namespace DotNetNuke.Professional.HtmlPro.Components
{
    /// <summary>
    /// A workflow of the HTML module, as the GetWorkflows procedure returns it.
    /// </summary>
    public class WorkflowStateInfo
    {
        public string WorkflowName { get; set; }

        public bool IsDeleted { get; set; }
    }
}
