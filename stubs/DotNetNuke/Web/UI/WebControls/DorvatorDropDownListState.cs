// Stand-in for the platform's drop-down list state: the selected item.
using System.Runtime.Serialization;
using DotNetNuke.Common.Internal;

namespace DotNetNuke.Web.UI.WebControls
{
    [DataContract]
    public partial class DorvatorDropDownListState
    {
        [DataMember(Name = "selectedItem")]
        public SerializableKeyValuePair<string, string> SelectedItem { get; set; }
    }
}
