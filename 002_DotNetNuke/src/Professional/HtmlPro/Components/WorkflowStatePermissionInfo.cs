namespace DotNetNuke.Professional.HtmlPro.Components
{
    /// <summary>
    /// A permission on a workflow state for a role or a user, as GetWorkflowStatePermissionsByStateID returns it.
    /// </summary>
    public class WorkflowStatePermissionInfo
    {
        public string PermissionKey { get; set; }

        public string RoleName { get; set; }

        public bool AllowAccess { get; set; }

        public int UserID { get; set; }
    }
}
