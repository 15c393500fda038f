// Stand-in for the platform's module communication sender.
namespace DotNetNuke.Entities.Modules.Communications
{
    public partial interface IModuleCommunicator
    {
        event ModuleCommunicationEventHandler ModuleCommunication;
    }
}
