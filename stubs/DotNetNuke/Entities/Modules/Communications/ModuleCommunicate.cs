// Stand-in for the platform's module communication relay: the host loads each module control of a page into it,
// and every message a communicator sends reaches every listener.
using System.Collections.Generic;
using System.Web.UI;

namespace DotNetNuke.Entities.Modules.Communications
{
    public partial class ModuleCommunicate
    {
        private readonly List<IModuleListener> listeners = new List<IModuleListener>();

        public void LoadCommunicator(Control ctrl)
        {
            var communicator = ctrl as IModuleCommunicator;
            if (communicator != null) communicator.ModuleCommunication += Relay;
            var listener = ctrl as IModuleListener;
            if (listener != null) listeners.Add(listener);
        }

        private void Relay(object sender, ModuleCommunicationEventArgs e)
        {
            foreach (var listener in listeners)
            {
                listener.OnModuleCommunication(sender, e);
            }
        }
    }
}
