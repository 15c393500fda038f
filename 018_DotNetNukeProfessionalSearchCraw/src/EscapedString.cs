/*
 * Joins strings into one string and splits them back. Combine escapes each '\' and ';' with a '\'
 * before joining on ';'. Seperate walks the text one character at a time, undoing escapes and
 * cutting only at bare separators.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// Stores a list of strings in one setting: items joined by ';', with '\' escaping a ';' or a
    /// '\' inside an item.
    /// </summary>
    public static class EscapedString
    {
        private const char Separator = ';';
        private const char Escape = '\\';

        public static string Combine(IEnumerable<string> items)
        {
            // Backslashes are doubled before separators are escaped, e.g. "a;b\" becomes "a\;b\\".
            return string.Join(Separator.ToString(), items.Select(i => i.Replace(Escape.ToString(), Escape.ToString() + Escape).Replace(Separator.ToString(), Escape.ToString() + Separator)));
        }

        public static IEnumerable<string> Seperate(string combined)
        {
            var items = new List<string>();
            var item = new StringBuilder();
            for (int i = 0; i < combined.Length; i++)
            {
                // A trailing lone '\' has no following character, so it is kept as an ordinary
                // character.
                if (combined[i] == Escape && i + 1 < combined.Length)
                    item.Append(combined[++i]);
                else if (combined[i] == Separator)
                {
                    items.Add(item.ToString());
                    item.Length = 0;
                }
                else
                    item.Append(combined[i]);
            }
            // The last item is added even when empty: "" gives one empty item, and "a;" gives "a"
            // and "".
            items.Add(item.ToString());
            return items;
        }
    }
}
