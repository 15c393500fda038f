// Stand-in for the platform dashboard's control registration (table DashboardControls).
using DotNetNuke.Services.Localization;

namespace DotNetNuke.Modules.Dashboard.Components
{
    public partial class DashboardControl
    {
        public int DashboardControlID { get; set; }

        public string DashboardControlKey { get; set; }

        public bool IsEnabled { get; set; }

        public string DashboardControlSrc { get; set; }

        public string DashboardControlLocalResources { get; set; }

        public string ControllerClass { get; set; }

        public int ViewOrder { get; set; }

        /// <summary>The "{key}.Title" text of the control's resource file, else the key.</summary>
        public string LocalizedTitle
        {
            get
            {
                var title = string.IsNullOrEmpty(DashboardControlLocalResources) ? null : Localization.GetString(DashboardControlKey + ".Title", DashboardControlLocalResources);
                return string.IsNullOrEmpty(title) ? DashboardControlKey : title;
            }
        }
    }
}
