// Stand-in for the platform's module communication event handler.
namespace DotNetNuke.Entities.Modules.Communications
{
    public delegate void ModuleCommunicationEventHandler(object sender, ModuleCommunicationEventArgs e);
}
