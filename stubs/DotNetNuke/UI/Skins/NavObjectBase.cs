// Stand-in for the platform's NavObjectBase: the base of menu skin objects.
namespace DotNetNuke.UI.Skins
{
    public partial class NavObjectBase : SkinObjectBase
    {
    }
}
