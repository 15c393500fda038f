// Stand-in for the platform's Config, part 010/020: reads, backs up, changes and saves the site's web.config.
using System;
using System.IO;
using System.Xml;

namespace DotNetNuke.Common.Utilities
{
    public partial class Config
    {
        private static string MapConfigPath(string filename)
        {
            string relative = filename.Replace('\\', '/').TrimStart('/');
            return Path.Combine(Globals.ApplicationMapPath, relative.Replace('/', Path.DirectorySeparatorChar));
        }

        public static XmlDocument Load()
        {
            var doc = new XmlDocument();
            doc.Load(MapConfigPath("web.config"));
            return doc;
        }

        /// <summary>Saves the document as web.config; returns the error, or "" when saved.</summary>
        public static string Save(XmlDocument xmlDoc)
        {
            return Save(xmlDoc, "web.config");
        }

        /// <summary>Saves the document under the site's folder; returns the error, or "" when saved.</summary>
        public static string Save(XmlDocument xmlDoc, string filename)
        {
            try
            {
                string path = MapConfigPath(filename);
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                xmlDoc.Save(path);
                return "";
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>Copies web.config to Config/Backup_yyyyMMddHHmm/web_.config.</summary>
        public static void BackupConfig()
        {
            string path = MapConfigPath("Config/Backup_" + DateTime.Now.ToString("yyyyMMddHHmm") + "/web_.config");
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.Copy(MapConfigPath("web.config"), path, true);
        }

        public static XmlDocument AddAppSetting(XmlDocument xmlDoc, string key, string value)
        {
            XmlNode appSettings = xmlDoc.SelectSingleNode("configuration/appSettings");
            if (appSettings != null)
            {
                var node = (XmlElement)appSettings.SelectSingleNode("add[@key='" + key.Replace("'", "") + "']");
                if (node == null)
                {
                    node = xmlDoc.CreateElement("add");
                    node.SetAttribute("key", key);
                    appSettings.AppendChild(node);
                }
                node.SetAttribute("value", value);
            }
            return xmlDoc;
        }

        /// <summary>Marks web.config as changed, which restarts the application.</summary>
        public static void Touch()
        {
            File.SetLastWriteTime(MapConfigPath("web.config"), DateTime.Now);
        }
    }
}
