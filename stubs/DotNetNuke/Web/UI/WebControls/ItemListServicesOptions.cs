// Stand-in for the platform's item list service options: the Web API methods a tree drop-down calls.
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace DotNetNuke.Web.UI.WebControls
{
    [DataContract]
    public partial class ItemListServicesOptions
    {
        public ItemListServicesOptions()
        {
            Parameters = new Dictionary<string, string>();
        }

        [DataMember(Name = "serviceRoot")]
        public string ServiceRoot { get; set; }

        [DataMember(Name = "getTreeMethod")]
        public string GetTreeMethod { get; set; }

        [DataMember(Name = "getNodeDescendantsMethod")]
        public string GetNodeDescendantsMethod { get; set; }

        [DataMember(Name = "searchTreeMethod")]
        public string SearchTreeMethod { get; set; }

        [DataMember(Name = "getTreeWithNodeMethod")]
        public string GetTreeWithNodeMethod { get; set; }

        [DataMember(Name = "sortTreeMethod")]
        public string SortTreeMethod { get; set; }

        [DataMember(Name = "parameters")]
        public Dictionary<string, string> Parameters { get; set; }
    }
}
