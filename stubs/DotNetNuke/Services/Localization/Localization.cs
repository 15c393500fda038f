// Stand-in for the platform's Localization: strings from the parts' .resx files (default culture).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Web;
using System.Web.Hosting;
using System.Web.UI.WebControls;
using System.Xml;
using DotNetNuke.Common;

namespace DotNetNuke.Services.Localization
{
    public partial class Localization
    {
        public const string LocalResourceDirectory = "App_LocalResources";
        public const string LocalSharedResourceFile = "SharedResources.resx";
        public const string ApplicationResourceDirectory = "~/Resources";
        public const string GlobalResourceFile = "~/Resources/GlobalResources.resx";
        public const string SharedResourceFile = "~/Resources/SharedResources.resx";
        public const string ExceptionsResourceFile = "~/Resources/Exceptions.resx";

        private static readonly Dictionary<string, Dictionary<string, string>> files = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);

        public static string CurrentCulture
        {
            get { return CultureInfo.CurrentCulture.Name; }
        }

        public static string GetString(string name)
        {
            return GetString(name, SharedResourceFile);
        }

        public static string GetString(string name, string ResourceFileRoot)
        {
            if (string.IsNullOrEmpty(name)) return "";
            // Only the one default-culture file is read in this stub; the platform also tries the
            // current culture's file and the host and portal override files.
            var strings = Load(string.IsNullOrEmpty(ResourceFileRoot) ? SharedResourceFile : ResourceFileRoot);
            string value;
            if (!name.Contains(".") && strings.TryGetValue(name + ".Text", out value)) return value;
            if (strings.TryGetValue(name, out value)) return value;
            if (ResourceFileRoot != SharedResourceFile)
            {
                strings = Load(SharedResourceFile);
                if (!name.Contains(".") && strings.TryGetValue(name + ".Text", out value)) return value;
                if (strings.TryGetValue(name, out value)) return value;
            }
            return "";
        }

        public static string GetString(string name, string ResourceFileRoot, string strLanguage)
        {
            // This stub ignores strLanguage; the platform looks the string up in the resource file
            // for that language.
            return GetString(name, ResourceFileRoot);
        }

        public static string GetString(string name, System.Web.UI.Control parentControl)
        {
            var file = parentControl == null ? SharedResourceFile : parentControl.TemplateSourceDirectory + "/" + LocalResourceDirectory + "/" + Path.GetFileName(parentControl is System.Web.UI.TemplateControl ? ((System.Web.UI.TemplateControl)parentControl).AppRelativeVirtualPath ?? "" : "");
            return GetString(name, file);
        }

        public static string GetExceptionMessage(string key, string defaultValue)
        {
            var text = GetString(key, ExceptionsResourceFile);
            return string.IsNullOrEmpty(text) ? defaultValue : text;
        }

        public static string GetExceptionMessage(string key, string defaultValue, params object[] args)
        {
            return string.Format(GetExceptionMessage(key, defaultValue), args);
        }

        public static void LocalizeDataGrid(ref DataGrid grid, string ResourceFile)
        {
            foreach (DataGridColumn column in grid.Columns)
            {
                if (!string.IsNullOrEmpty(column.HeaderText))
                {
                    var text = GetString(column.HeaderText + ".Header", ResourceFile);
                    if (!string.IsNullOrEmpty(text)) column.HeaderText = text;
                }
            }
        }

        // Reads <data name="..."><value>...</value></data> of one .resx file, cached per file.
        private static Dictionary<string, string> Load(string resourceFile)
        {
            var file = resourceFile.EndsWith(".resx", StringComparison.OrdinalIgnoreCase) ? resourceFile : resourceFile + ".resx";
            lock (files)
            {
                Dictionary<string, string> strings;
                if (files.TryGetValue(file, out strings)) return strings;
                strings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                var path = MapPath(file);
                if (path != null && File.Exists(path))
                {
                    var doc = new XmlDocument();
                    doc.Load(path);
                    foreach (XmlNode node in doc.SelectNodes("/root/data"))
                    {
                        var value = node.SelectSingleNode("value");
                        if (node.Attributes["name"] != null) strings[node.Attributes["name"].Value] = value == null ? "" : value.InnerText;
                    }
                }
                files[file] = strings;
                return strings;
            }
        }

        private static string MapPath(string file)
        {
            if (file.StartsWith("~") || file.StartsWith("/"))
            {
                var virtualPath = file.StartsWith("~") ? file : (file.StartsWith(Globals.ApplicationPath + "/") ? "~" + file.Substring(Globals.ApplicationPath.Length) : "~" + file);
                try
                {
                    var mapped = HostingEnvironment.MapPath(virtualPath);
                    if (mapped != null) return mapped;
                }
                catch (HttpException)
                {
                }
                return Path.Combine(Globals.ApplicationMapPath, virtualPath.Substring(2));
            }
            return Path.IsPathRooted(file) ? file : Path.Combine(Globals.ApplicationMapPath, file);
        }
    }
}
