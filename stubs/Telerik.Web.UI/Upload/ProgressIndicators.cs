// Stand-in for Telerik.Web.UI.Upload.ProgressIndicators: which parts a progress area shows.
using System;

namespace Telerik.Web.UI.Upload
{
    [Flags]
    public enum ProgressIndicators
    {
        None = 0,
        SelectedFilesCount = 1,
        TimeEstimated = 2,
        TransferSpeed = 4
    }
}
