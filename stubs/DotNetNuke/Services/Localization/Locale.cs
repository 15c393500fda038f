// Stand-in for the platform's Locale: a language of the site.
using System;

namespace DotNetNuke.Services.Localization
{
    [Serializable]
    public partial class Locale
    {
        public string Code { get; set; }
        public string Text { get; set; }
    }
}
