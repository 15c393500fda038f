// Stand-in for the platform's Config, part 002: removes a code sub-folder from web.config's compilation section.
using System.IO;
using System.Xml;

namespace DotNetNuke.Common.Utilities
{
    public partial class Config
    {
        public static void RemoveCodeSubDirectory(string name)
        {
            var path = Path.Combine(Globals.ApplicationMapPath, "web.config");
            var doc = new XmlDocument();
            doc.Load(path);
            var node = doc.SelectSingleNode("configuration/system.web/compilation/codeSubDirectories/add[@directoryName='" + name.Replace("'", "") + "']");
            if (node != null)
            {
                node.ParentNode.RemoveChild(node);
                doc.Save(path);
            }
        }
    }
}
