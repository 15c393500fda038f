// Stand-in for the platform's search item list (part 021): adding an item.
namespace DotNetNuke.Services.Search
{
    public partial class SearchItemInfoCollection
    {
        public int Add(SearchItemInfo value)
        {
            return List.Add(value);
        }

        public SearchItemInfo this[int index]
        {
            get { return (SearchItemInfo)List[index]; }
        }
    }
}
