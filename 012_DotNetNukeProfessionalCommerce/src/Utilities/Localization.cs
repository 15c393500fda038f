/*
 * Looks up resource text through the DotNetNuke localization service and writes labels into the
 * shared resource file on disk. GetSharedResource adds a ".Text" suffix and, for control-panel
 * lookups, falls back from the admin file to the shared file. LocalizeControl runs that admin
 * lookup for each [RESX:...] token in a template. SaveResource edits the shared file's XML
 * directly.
 */
using System.IO;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Hosting;
using System.Xml;

namespace DotNetNuke.Professional.Commerce.Utilities
{
    /// <summary>
    /// The store's resources: the shared and control-panel resource files, [RESX:key] tokens in
    /// templates, and labels saved by the control panel.
    /// </summary>
    public class Localization
    {
        /// <summary>
        /// Application-relative path: SaveResource maps it to a disk path, while the lookups pass
        /// it on as it is.
        /// </summary>
        public const string SharedResourceFile = "~/DesktopModules/DrameTra/Commerce/App_LocalResources/SharedResources.resx";
        public const string AdminResourceFile = "~/DesktopModules/DrameTra/Commerce/App_LocalResources/ControlPanel.ascx.resx";

        public static string GetString(string key, string resourceFile)
        {
            return DotNetNuke.Services.Localization.Localization.GetString(key, resourceFile);
        }

        public static string GetSharedResource(string key)
        {
            return GetSharedResource(key, false);
        }

        public static string GetSharedResource(string key, bool isAdmin)
        {
            // The suffix is added only when missing, so "Save" and "Save.Text" read the same
            // entry; with isAdmin true, "Save" is looked up as "Save.Text" in the admin file
            // first.
            string value = GetString(key.EndsWith(".Text") ? key : key + ".Text", isAdmin ? AdminResourceFile : SharedResourceFile);
            // Only admin lookups fall back; a missing shared entry is returned as the null or
            // empty value it is.
            if (string.IsNullOrEmpty(value) && isAdmin)
            {
                value = GetString(key.EndsWith(".Text") ? key : key + ".Text", SharedResourceFile);
            }
            return value;
        }

        /// <summary>Replaces each [RESX:key] token with its text (the key's name when there is none).</summary>
        public static string LocalizeControl(string text)
        {
            // Null or empty text comes back unchanged, so a null template stays null.
            if (string.IsNullOrEmpty(text))
            {
                return text;
            }
            // The group stops at the first ']', so "[RESX:A] and [RESX:B]" gives two separate
            // tokens.
            return Regex.Replace(text, @"\[RESX:([^\]]+)\]", m =>
            {
                string value = GetSharedResource(m.Value, true);
                // With no text found, the bare key is shown, e.g. "[RESX:Cart]" becomes "Cart".
                return string.IsNullOrEmpty(value) ? m.Groups[1].Value : value;
            });
        }

        /// <summary>Adds or changes a label in the store's shared resource file.</summary>
        public void SaveResource(string key, string value, int portalId)
        {
            string path = HostingEnvironment.MapPath(SharedResourceFile);
            XmlDocument doc = new XmlDocument();
            doc.Load(path);
            // Finds the data element whose name attribute equals the key, with XPathLiteral
            // quoting the key so an apostrophe in it does not end the literal.
            XmlElement data = (XmlElement)doc.SelectSingleNode("/root/data[@name=" + XPathLiteral(key) + "]");
            // A new entry gets the usual resx shape: a data element with a name, xml:space
            // preserve and an empty value child, appended to the root.
            if (data == null)
            {
                data = doc.CreateElement("data");
                data.SetAttribute("name", key);
                data.SetAttribute("xml:space", "preserve");
                data.AppendChild(doc.CreateElement("value"));
                doc.DocumentElement.AppendChild(data);
            }
            // Sets the text of the first value child, then writes the whole document back over the
            // same file.
            data["value"].InnerText = value;
            doc.Save(path);
        }

        private static string XPathLiteral(string value)
        {
            // Double quotes are used when the value holds an apostrophe, single quotes otherwise.
            return value.Contains("'") ? "\"" + value + "\"" : "'" + value + "'";
        }
    }
}
