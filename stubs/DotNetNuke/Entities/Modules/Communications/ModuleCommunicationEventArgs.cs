// Stand-in for the platform's module communication message: who sends it and what it carries.
using System;

namespace DotNetNuke.Entities.Modules.Communications
{
    public partial class ModuleCommunicationEventArgs : EventArgs
    {
        public ModuleCommunicationEventArgs()
        {
        }

        public ModuleCommunicationEventArgs(string text)
        {
            Text = text;
        }

        public ModuleCommunicationEventArgs(string type, object value, string sender, string target)
        {
            Type = type;
            Value = value;
            Sender = sender;
            Target = target;
        }

        public string Sender { get; set; }

        public string Target { get; set; }

        public string Text { get; set; }

        public string Type { get; set; }

        public object Value { get; set; }
    }
}
