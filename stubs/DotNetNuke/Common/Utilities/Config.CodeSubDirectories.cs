// Stand-in for the platform's Config, part 002: removes a code sub-folder from web.config's compilation section.
namespace DotNetNuke.Common.Utilities
{
    public partial class Config
    {
        public static void RemoveCodeSubDirectory(string name)
        {
            var doc = Load();
            var node = doc.SelectSingleNode("configuration/system.web/compilation/codeSubDirectories/add[@directoryName='" + name.Replace("'", "") + "']");
            if (node != null)
            {
                node.ParentNode.RemoveChild(node);
                doc.Save(MapConfigPath("web.config"));
            }
        }
    }
}
