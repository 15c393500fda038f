// Stand-in for the platform's drop-down list options, serialized for the client script.
using System.Runtime.Serialization;

namespace DotNetNuke.Web.UI.WebControls
{
    [DataContract]
    public partial class DorvatorDropDownListOptions
    {
        public DorvatorDropDownListOptions()
        {
            Services = new ItemListServicesOptions();
            ItemList = new ItemListOptions();
        }

        [DataMember(Name = "selectItemDefaultText")]
        public string SelectItemDefaultText { get; set; }

        [DataMember(Name = "services")]
        public ItemListServicesOptions Services { get; set; }

        [DataMember(Name = "itemList")]
        public ItemListOptions ItemList { get; set; }

        [DataMember(Name = "initialState")]
        public DorvatorDropDownListState InitialState { get; set; }
    }
}
