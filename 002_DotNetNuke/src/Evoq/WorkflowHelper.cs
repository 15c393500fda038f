using DotNetNuke.Data;
using DotNetNuke.Entities.Content.Workflow;
using DotNetNuke.Security.Roles;

namespace Evoq.Content.Library.Components.Workflow
{
    /// <summary>
    /// Workflow set-up of the content library.
    /// </summary>
    public static class WorkflowHelper
    {
        public const string ContentManagersRoleName = "Content Managers";
        private const string ReviewPermissionKey = "REVIEW";

        /// <summary>
        /// Gives the portal's Content Managers role the review permission on every state of the portal's workflows that is
        /// neither the first nor the last (those are not reviewed).
        /// </summary>
        public static void AddReviewPermissionToContentManagerRole(int portalId)
        {
            var role = new RoleController().GetRoleByName(portalId, ContentManagersRoleName);
            if (role == null)
            {
                return;
            }
            foreach (var workflow in WorkflowManager.Instance.GetWorkflows(portalId))
            {
                foreach (var state in workflow.States)
                {
                    if (state.StateID != workflow.FirstState.StateID && state.StateID != workflow.LastState.StateID)
                    {
                        DataProvider.Instance().ExecuteNonQuery("AddContentWorkflowStatePermission", state.StateID, ReviewPermissionKey, role.RoleID);
                    }
                }
            }
        }
    }
}
