// Stand-in for the platform's LocaleController, part 018: a portal's languages (its default language only).
using System.Collections.Generic;

namespace DotNetNuke.Services.Localization
{
    public partial class LocaleController
    {
        public Dictionary<string, Locale> GetLocales(int portalId)
        {
            var locale = GetDefaultLocale(portalId);
            return new Dictionary<string, Locale> { { locale.Code, locale } };
        }
    }
}
