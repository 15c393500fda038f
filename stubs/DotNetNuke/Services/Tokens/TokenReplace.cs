// Stand-in for the platform's token replacement: [Portal:Name], [Tab:Name], [Module:ModuleId], [DateTime:Now] and the like
// are replaced by the values of the portal, the active tab, the module and the clock; unknown tokens stay (or show an error
// with DebugMessages).
using System;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Services.Tokens
{
    public partial class TokenReplace
    {
        private static readonly Regex TokenRegex = new Regex(@"\[(?<object>[A-Za-z]+):(?<property>[A-Za-z0-9_]+)(\|(?<format>[^\]]*))?\]", RegexOptions.Compiled);

        public TokenReplace()
        {
            ModuleId = -1;
        }

        public UserInfo AccessingUser { get; set; }
        public bool DebugMessages { get; set; }
        public int ModuleId { get; set; }
        public PortalSettings PortalSettings { get; set; }

        /// <summary>Replaces the portal, tab, module and date tokens; user tokens are left as they are.</summary>
        public string ReplaceEnvironmentTokens(string sourceText)
        {
            if (string.IsNullOrEmpty(sourceText))
            {
                return sourceText;
            }
            return TokenRegex.Replace(sourceText, match =>
            {
                var objectName = match.Groups["object"].Value.ToLowerInvariant();
                var property = match.Groups["property"].Value;
                var format = match.Groups["format"].Value;
                switch (objectName)
                {
                    case "portal":
                        return PropertyValue(PortalSettings, property, format) ?? Unknown(match);
                    case "tab":
                        return PropertyValue(PortalSettings == null ? null : PortalSettings.ActiveTab, property, format) ?? Unknown(match);
                    case "module":
                        // Only [Module:ModuleId] is answered in this stub; the platform's
                        // TokenReplace also answers other module properties, such as
                        // [Module:ModuleTitle].
                        return string.Equals(property, "ModuleId", StringComparison.OrdinalIgnoreCase) ? ModuleId.ToString(CultureInfo.InvariantCulture) : Unknown(match);
                    case "date":
                    case "datetime":
                        return string.Equals(property, "Now", StringComparison.OrdinalIgnoreCase)
                                   ? DateTime.Now.ToString(string.IsNullOrEmpty(format) ? "g" : format, CultureInfo.CurrentCulture)
                                   : Unknown(match);
                    case "culture":
                        return PropertyValue(CultureInfo.CurrentUICulture, property, format) ?? Unknown(match);
                    default:
                        return match.Value;
                }
            });
        }

        private string Unknown(Match match)
        {
            return DebugMessages ? "Error accessing [" + match.Groups["object"].Value + ":" + match.Groups["property"].Value + "], not found." : match.Value;
        }

        private static string PropertyValue(object source, string propertyName, string format)
        {
            if (source == null)
            {
                return null;
            }
            // The most derived property of that name (a tab's TabID hides its content item's).
            var property = source.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance)
                                 .FirstOrDefault(p => string.Equals(p.Name, propertyName, StringComparison.OrdinalIgnoreCase));
            if (property == null || property.GetIndexParameters().Length > 0)
            {
                return null;
            }
            var value = property.GetValue(source, null);
            var formattable = value as IFormattable;
            return formattable != null && !string.IsNullOrEmpty(format) ? formattable.ToString(format, CultureInfo.CurrentCulture) : Convert.ToString(value, CultureInfo.CurrentCulture);
        }
    }
}
