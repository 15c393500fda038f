// Stand-in for the platform's item list options: the entry shown first.
using System.Runtime.Serialization;
using DotNetNuke.Common.Internal;

namespace DotNetNuke.Web.UI.WebControls
{
    [DataContract]
    public partial class ItemListOptions
    {
        [DataMember(Name = "firstItem")]
        public SerializableKeyValuePair<string, string> FirstItem { get; set; }
    }
}
