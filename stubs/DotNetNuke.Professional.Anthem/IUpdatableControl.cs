// Stand-in for the Anthem callback library: a control whose HTML is sent back after a callback.
namespace DotNetNuke.Professional.Anthem
{
    public partial interface IUpdatableControl
    {
        bool UpdateAfterCallBack { get; set; }
    }
}
