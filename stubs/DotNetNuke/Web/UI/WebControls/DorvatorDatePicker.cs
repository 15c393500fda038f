// Stand-in for the platform's date picker: a date text box (yyyy-MM-dd) with SelectedDate.
using System;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DotNetNuke.Web.UI.WebControls
{
    [ValidationProperty("Text")]
    public partial class DorvatorDatePicker : TextBox
    {
        public DateTime? SelectedDate
        {
            get
            {
                DateTime value;
                return DateTime.TryParseExact(Text, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out value) ? value : (DateTime?)null;
            }
            set { Text = value.HasValue ? value.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) : ""; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute("type", "date");
            base.AddAttributesToRender(writer);
        }
    }
}
