// Stand-in for the platform's ListEntryInfo: one entry (value and text) of a list.
namespace DotNetNuke.Common.Lists
{
    public partial class ListEntryInfo
    {
        public int EntryID { get; set; }
        public string ListName { get; set; }
        public string Value { get; set; }
        public string Text { get; set; }
        public int ParentID { get; set; }
        public int SortOrder { get; set; }
        public int PortalID { get; set; }
    }
}
