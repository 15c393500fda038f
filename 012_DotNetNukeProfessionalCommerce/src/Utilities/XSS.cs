/*
 * Static text filters that return null or empty input unchanged. Two of them hand input to the
 * DotNetNuke PortalSecurity input filter, one strips SQL comment and statement markers, and one
 * tests for tag-like markup.
 */
using System.Text.RegularExpressions;
using DotNetNuke.Security;

namespace DotNetNuke.Professional.Commerce.Utilities
{
    /// <summary>
    /// Filters for user input: script and markup removal, SQL comment and separator removal.
    /// </summary>
    public class XSS
    {
        public static string FilterInput(string input)
        {
            if (string.IsNullOrEmpty(input))
            {
                return input;
            }
            // Both flags together remove script and markup alike.
            return new PortalSecurity().InputFilter(input, PortalSecurity.FilterFlag.NoScripting | PortalSecurity.FilterFlag.NoMarkup);
        }

        public static string FilterScripts(string input)
        {
            if (string.IsNullOrEmpty(input))
            {
                return input;
            }
            return new PortalSecurity().InputFilter(input, PortalSecurity.FilterFlag.NoScripting);
        }

        public static string CheckSqlString(string input)
        {
            if (string.IsNullOrEmpty(input))
            {
                return input;
            }
            return Regex.Replace(input, @"--|;|/\*|\*/|\bxp_\w*", string.Empty, RegexOptions.IgnoreCase);
        }

        public static bool HasHTML(string input)
        {
            // A '<' must be followed, after an optional '/', by a letter and then a '>', so "</p>"
            // counts but "a < b" alone does not.
            return !string.IsNullOrEmpty(input) && Regex.IsMatch(input, @"<\s*/?\s*[a-zA-Z][^>]*>");
        }
    }
}
