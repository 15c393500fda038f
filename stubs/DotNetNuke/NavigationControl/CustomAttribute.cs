// Stand-in for the platform's custom attribute of a navigation provider (set on the skin object).
namespace DotNetNuke.NavigationControl
{
    public partial class CustomAttribute
    {
        public string Name { get; set; }

        public string Value { get; set; }
    }
}
