// Stand-in for the platform's TabInfo (part 009's additions): the page's name as shown (one culture here).
namespace DotNetNuke.Entities.Tabs
{
    public partial class TabInfo
    {
        public string LocalizedTabName
        {
            get { return TabName; }
        }
    }
}
