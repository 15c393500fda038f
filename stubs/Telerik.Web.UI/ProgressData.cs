// Stand-in for Telerik.Web.UI.ProgressData: the values a progress area shows (any type, shown as text).
namespace Telerik.Web.UI
{
    public partial class ProgressData
    {
        public object Speed { get; set; }
        public object PrimaryTotal { get; set; }
        public object PrimaryValue { get; set; }
        public object PrimaryPercent { get; set; }
        public object SecondaryTotal { get; set; }
        public object SecondaryValue { get; set; }
        public object SecondaryPercent { get; set; }
        public object CurrentOperationText { get; set; }
        public object TimeEstimated { get; set; }
    }
}
