// Stand-in for the platform's ListInfo: a list's name, key and portal.
namespace DotNetNuke.Common.Lists
{
    public partial class ListInfo
    {
        public string Name { get; set; }
        public string Key { get; set; }
        public int PortalID { get; set; }
        public int EntryCount { get; set; }
    }
}
