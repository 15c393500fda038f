// Stand-in for the platform's scheduler page (host only): the schedule items, their last runs, and "Run Now".
using System;
using System.Data;
using System.Web.UI.WebControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Scheduling;

namespace DotNetNuke.Modules.Admin.Scheduler
{
    public partial class ViewSchedule : PortalModuleBase
    {
        protected Repeater rptSchedule;
        protected Label lblMessage;

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            rptSchedule.ItemCommand += OnScheduleItemCommand;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (!IsPostBack)
            {
                BindSchedule();
            }
        }

        protected DataTable GetHistory(int scheduleId)
        {
            return SchedulingProvider.Instance().GetScheduleHistory(scheduleId);
        }

        private void OnScheduleItemCommand(object source, RepeaterCommandEventArgs e)
        {
            if (e.CommandName == "RunNow")
            {
                ScheduleItem item = SchedulingProvider.Instance().GetSchedule(int.Parse((string)e.CommandArgument));
                SchedulingProvider.Instance().RunScheduleItemNow(item);
                lblMessage.Text = item.FriendlyName + " was started.";
            }
            BindSchedule();
        }

        private void BindSchedule()
        {
            rptSchedule.DataSource = SchedulingProvider.Instance().GetSchedule();
            rptSchedule.DataBind();
        }
    }
}
