// Stand-in for the platform's CBO, part 020's member: writes an object as XML to a writer.
using System.Xml;
using System.Xml.Serialization;

namespace DotNetNuke.Common.Utilities
{
    public partial class CBO
    {
        public static void SerializeObject(object source, XmlWriter writer)
        {
            new XmlSerializer(source.GetType()).Serialize(writer, source);
            writer.Flush();
        }
    }
}
