// Stand-in for the platform's Log Viewer (admin page): the portal's latest event log entries, of one type with ?LogTypeKey=.
using System;
using System.Web.UI.WebControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Log.EventLog;

namespace DotNetNuke.Modules.Admin.LogViewer
{
    public partial class ViewLog : PortalModuleBase
    {
        protected Repeater rptLog;

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            int totalRecords = 0;
            rptLog.DataSource = new LogController().GetLogs(PortalId, Request.QueryString["LogTypeKey"] ?? "*", 50, 0, ref totalRecords);
            rptLog.DataBind();
        }
    }
}
