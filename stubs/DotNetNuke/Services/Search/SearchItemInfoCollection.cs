// Stand-in for the platform's list of search items that a module hands to the indexer.
using System.Collections;

namespace DotNetNuke.Services.Search
{
    public partial class SearchItemInfoCollection : CollectionBase
    {
    }
}
