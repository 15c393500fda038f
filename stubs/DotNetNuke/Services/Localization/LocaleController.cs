// Stand-in for the platform's LocaleController: a portal's default language is its DefaultLanguage (en-US when unset).
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Services.Localization
{
    public partial class LocaleController
    {
        private static readonly LocaleController instance = new LocaleController();

        public static LocaleController Instance
        {
            get { return instance; }
        }

        public Locale GetDefaultLocale(int portalId)
        {
            var portal = PortalController.Instance.GetPortal(portalId);
            var code = portal == null || string.IsNullOrEmpty(portal.DefaultLanguage) ? "en-US" : portal.DefaultLanguage;
            return new Locale { Code = code, Text = code };
        }
    }
}
