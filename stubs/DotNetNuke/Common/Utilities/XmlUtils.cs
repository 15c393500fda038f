// Stand-in for the platform's XML helpers.
using System.Security;

namespace DotNetNuke.Common.Utilities
{
    public partial class XmlUtils
    {
        /// <summary>The text with the characters that XML reserves escaped.</summary>
        public static string XMLEncode(string HTML)
        {
            return HTML == null ? string.Empty : SecurityElement.Escape(HTML);
        }
    }
}
