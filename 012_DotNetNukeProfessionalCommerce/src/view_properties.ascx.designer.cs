namespace DotNetNuke.Professional.Commerce {
    
    
    public partial class view_properties {
    }
}
