// Stand-in for the platform's menu click actions: a node links to its page, or is plain content.
namespace DotNetNuke.UI.WebControls
{
    public enum eClickAction
    {
        Navigate,
        NoAction
    }
}
