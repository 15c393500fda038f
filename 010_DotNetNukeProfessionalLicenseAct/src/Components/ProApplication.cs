using System;
using System.Configuration;
using System.Globalization;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Host;
using DotNetNuke.Professional.LicenseActivation.Licensing;
using DotNetNuke.Security;

namespace DotNetNuke.Professional.Application
{
    /// <summary>
    /// The running application of the professional edition: its licence and trial state.
    /// </summary>
    public class ProApplication : global::DotNetNuke.Application.Application
    {
        public override string Description
        {
            get { return "Professional Edition"; }
        }

        public override string SKU
        {
            get { return "DPE"; }
        }

        /// <summary>True while a licence stored for this server is valid.</summary>
        public bool HasValidLicense
        {
            get { return LicenseManager.Instance.ServerHasValidLicense(); }
        }

        /// <summary>
        /// True while the trial key in the appSetting TrialLicense is one issued for this host
        /// ("SKU,HostGUID,expiry date") and has not expired.
        /// </summary>
        public bool IsTrial
        {
            get
            {
                DateTime expires;
                return TryGetTrialExpiry(out expires) && DateTime.Now < expires;
            }
        }

        /// <summary>The days since the installation (appSetting InstallationDate), 0 when it is unknown.</summary>
        public int TrialDays
        {
            get
            {
                DateTime installed;
                if (!DateTime.TryParse(ConfigurationManager.AppSettings["InstallationDate"], CultureInfo.InvariantCulture, DateTimeStyles.None, out installed))
                {
                    return 0;
                }
                return Math.Max(0, (DateTime.Now - installed).Days);
            }
        }

        private bool TryGetTrialExpiry(out DateTime expires)
        {
            expires = DateTime.MinValue;
            try
            {
                string key = Config.GetSetting("TrialLicense");
                if (string.IsNullOrEmpty(key))
                {
                    return false;
                }
                string text = new PortalSecurity().Decrypt(Host.GUID, key);
                if (string.IsNullOrEmpty(text) || !text.StartsWith(SKU + ","))
                {
                    return false;
                }
                string[] fields = text.Split(',');
                return fields.Length > 2 && fields[1] == Host.GUID &&
                       DateTime.TryParse(fields[2], CultureInfo.InvariantCulture, DateTimeStyles.None, out expires);
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
