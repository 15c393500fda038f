// Stand-in for the platform's provider entry: name, type and the other attributes of <add/>.
using System.Collections.Specialized;
using System.Xml;

namespace DotNetNuke.Framework.Providers
{
    public partial class Provider
    {
        private readonly NameValueCollection _attributes = new NameValueCollection();

        public Provider(XmlAttributeCollection attributes)
        {
            Name = attributes["name"].Value;
            Type = attributes["type"].Value;
            foreach (XmlAttribute attribute in attributes)
            {
                if (attribute.Name != "name" && attribute.Name != "type")
                {
                    _attributes.Add(attribute.Name, attribute.Value);
                }
            }
        }

        public string Name { get; private set; }

        public string Type { get; private set; }

        public NameValueCollection Attributes
        {
            get { return _attributes; }
        }
    }
}
