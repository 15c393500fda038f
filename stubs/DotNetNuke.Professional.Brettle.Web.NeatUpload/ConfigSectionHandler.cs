// Stand-in for the NeatUpload library's web.config section handler: returns the section's node.
using System.Configuration;
using System.Xml;

namespace DotNetNuke.Professional.Brettle.Web.NeatUpload
{
    public partial class ConfigSectionHandler : IConfigurationSectionHandler
    {
        public object Create(object parent, object configContext, XmlNode section)
        {
            return section;
        }
    }
}
