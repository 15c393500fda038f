// Stand-in for the platform's XmlUtils, part 020's members: sets an attribute; the settings for writing XML.
using System.Xml;

namespace DotNetNuke.Common.Utilities
{
    public partial class XmlUtils
    {
        public static void UpdateAttribute(XmlNode node, string attName, string attValue)
        {
            if (node != null)
            {
                ((XmlElement)node).SetAttribute(attName, attValue);
            }
        }

        public static XmlWriterSettings GetXmlWriterSettings(ConformanceLevel conformance)
        {
            return new XmlWriterSettings { ConformanceLevel = conformance, OmitXmlDeclaration = true, Indent = true };
        }
    }
}
