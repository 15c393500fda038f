// Stand-in for the platform's handler of the dotnetnuke/<provider> web.config sections.
using System.Configuration;
using System.Xml;

namespace DotNetNuke.Framework.Providers
{
    public partial class ProviderConfigurationHandler : IConfigurationSectionHandler
    {
        public virtual object Create(object parent, object context, XmlNode node)
        {
            var configuration = new ProviderConfiguration();
            configuration.LoadValuesFromConfigurationXml(node);
            return configuration;
        }
    }
}
