namespace DotNetNuke.Professional.Commerce {
    
    
    public partial class _default {
    }
}
