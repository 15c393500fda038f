// Stand-in for the platform's provider configuration: a web.config section dotnetnuke/<name> with a
// default provider and <providers><add name= type= .../></providers>.
using System.Collections;
using System.Configuration;
using System.Xml;

namespace DotNetNuke.Framework.Providers
{
    public partial class ProviderConfiguration
    {
        private readonly Hashtable _providers = new Hashtable();

        public string DefaultProvider { get; private set; }

        public Hashtable Providers
        {
            get { return _providers; }
        }

        public static ProviderConfiguration GetProviderConfiguration(string strProvider)
        {
            return (ProviderConfiguration) ConfigurationManager.GetSection("dotnetnuke/" + strProvider);
        }

        internal void LoadValuesFromConfigurationXml(XmlNode node)
        {
            XmlAttribute defaultProvider = node.Attributes["defaultProvider"];
            DefaultProvider = defaultProvider == null ? null : defaultProvider.Value;
            foreach (XmlNode child in node.ChildNodes)
            {
                if (child.Name != "providers")
                {
                    continue;
                }
                foreach (XmlNode provider in child.ChildNodes)
                {
                    switch (provider.Name)
                    {
                        case "add":
                            // Here a second add with a name already present replaces the first
                            // entry. The platform adds with Hashtable.Add, which throws on a
                            // repeated name.
                            _providers[provider.Attributes["name"].Value] = new Provider(provider.Attributes);
                            break;
                        case "remove":
                            _providers.Remove(provider.Attributes["name"].Value);
                            break;
                        case "clear":
                            _providers.Clear();
                            break;
                    }
                }
            }
        }
    }
}
