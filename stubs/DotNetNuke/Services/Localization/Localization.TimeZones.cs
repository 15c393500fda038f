// Stand-in for the platform's Localization (part 006): the time zone list, one item a UTC offset, valued in minutes.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI.WebControls;

namespace DotNetNuke.Services.Localization
{
    public partial class Localization
    {
        /// <summary>
        /// Here language is ignored and each offset shows a system zone id; the platform shows zone
        /// names localized for language.
        /// </summary>
        public static void LoadTimeZoneDropDownList(DropDownList list, string language, string selectedValue)
        {
            var offsets = new SortedDictionary<int, string>();
            foreach (var zone in TimeZoneInfo.GetSystemTimeZones().OrderBy(z => z.Id))
            {
                var minutes = (int)zone.BaseUtcOffset.TotalMinutes;
                if (!offsets.ContainsKey(minutes)) offsets.Add(minutes, zone.Id);
            }
            list.Items.Clear();
            foreach (var offset in offsets)
            {
                var span = TimeSpan.FromMinutes(Math.Abs(offset.Key));
                var text = string.Format("(UTC{0}{1:00}:{2:00}) {3}", offset.Key < 0 ? "-" : "+", span.Hours, span.Minutes, offset.Value);
                list.Items.Add(new ListItem(text, offset.Key.ToString()));
            }
            var selected = list.Items.FindByValue(selectedValue);
            if (selected != null) list.SelectedIndex = list.Items.IndexOf(selected);
        }
    }
}
