using System.Collections;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Professional.HtmlPro.Components
{
    /// <summary>
    /// Reads the HTML module's own workflows.
    /// </summary>
    public class WorkflowStateController
    {
        public ArrayList GetWorkflows(int portalId)
        {
            return CBO.FillCollection(DataProvider.Instance().GetWorkflows(portalId), typeof(WorkflowStateInfo));
        }
    }
}
