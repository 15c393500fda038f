// Stand-in for the captions of Telerik's progress area.
namespace Telerik.Web.UI
{
    public partial class ProgressAreaStrings
    {
        public string Total { get; set; }
        public string TotalFiles { get; set; }
        public string Uploaded { get; set; }
        public string UploadedFiles { get; set; }
        public string CurrentFileName { get; set; }
    }
}
