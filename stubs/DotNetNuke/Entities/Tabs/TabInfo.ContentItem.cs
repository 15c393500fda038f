// Stand-in for the platform's TabInfo, part 002: a tab is a content item (its workflow state and content item id).
using DotNetNuke.Entities.Content;

namespace DotNetNuke.Entities.Tabs
{
    public partial class TabInfo : ContentItem
    {
    }
}
