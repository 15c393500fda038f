// Stand-in for the platform dashboard's exporter contract: a dashboard control writes its data as XML.
using System.Xml;

namespace DotNetNuke.Modules.Dashboard.Components
{
    public partial interface IDashboardData
    {
        void ExportData(XmlWriter writer);
    }
}
