// Stand-in for the platform's tab workflow settings: the portal's default tab workflow (portal setting DefaultTabWorkflowKey,
// the Direct Publish workflow when unset or -1).
using System;
using DotNetNuke.Entities.Content.Workflow;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Framework;

namespace DotNetNuke.Entities.Tabs
{
    public partial class TabWorkflowSettings : ServiceLocator<TabWorkflowSettings, TabWorkflowSettings>
    {
        public int GetDefaultTabWorkflowId(int portalId)
        {
            int workflowId;
            if (int.TryParse(PortalController.GetPortalSetting("DefaultTabWorkflowKey", portalId, "-1"), out workflowId) && workflowId > 0)
            {
                return workflowId;
            }
            var directPublish = SystemWorkflowManager.Instance.GetDirectPublishWorkflow(portalId);
            return directPublish == null ? -1 : directPublish.WorkflowID;
        }

        protected override Func<TabWorkflowSettings> GetFactory()
        {
            return () => new TabWorkflowSettings();
        }
    }
}
