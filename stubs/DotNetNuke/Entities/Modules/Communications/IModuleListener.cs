// Stand-in for the platform's module communication receiver.
namespace DotNetNuke.Entities.Modules.Communications
{
    public partial interface IModuleListener
    {
        void OnModuleCommunication(object s, ModuleCommunicationEventArgs e);
    }
}
