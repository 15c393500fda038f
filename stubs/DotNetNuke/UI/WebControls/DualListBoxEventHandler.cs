// Stand-in for the platform's dual list box event handler.
namespace DotNetNuke.UI.WebControls
{
    public delegate void DualListBoxEventHandler(object sender, DualListBoxEventArgs e);
}
