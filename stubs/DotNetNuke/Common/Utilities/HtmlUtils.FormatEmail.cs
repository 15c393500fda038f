// Stand-in for the platform's HtmlUtils, part 007's member: an e-mail address as a mailto link.
using System.Web;

namespace DotNetNuke.Common.Utilities
{
    public partial class HtmlUtils
    {
        public static string FormatEmail(string Email)
        {
            if (string.IsNullOrEmpty(Email))
            {
                return "";
            }
            string encoded = HttpUtility.HtmlEncode(Email);
            return "<a href=\"mailto:" + encoded + "\">" + encoded + "</a>";
        }
    }
}
