/*
 * Keeps one shared instance holding the installation's licences, loaded from the licence store on
 * first use and cached until ClearLicenseList drops the list. The lookups match each licence's
 * host name against this machine's DNS host name, ignoring case.
 */
using System;
using System.Collections.Generic;
using System.Net;

namespace DotNetNuke.Professional.LicenseActivation.Licensing
{
    /// <summary>The licences of this installation.</summary>
    public class LicenseManager
    {
        /// <summary>
        /// The one instance every caller reaches through Instance.
        /// </summary>
        private static readonly LicenseManager _instance = new LicenseManager();
        /// <summary>
        /// Null until the first read of Licenses, and null again after ClearLicenseList.
        /// </summary>
        private List<License> _licenses;

        public static LicenseManager Instance
        {
            get { return _instance; }
        }

        public List<License> Licenses
        {
            get
            {
                // The local copy lets the getter return the list it read or built even if another
                // call clears the field in the meantime.
                var licenses = _licenses;
                if (licenses == null)
                {
                    licenses = new List<License>();
                    foreach (LicenseInfo info in LicenseController.GetLicenses())
                    {
                        licenses.Add(new License(info));
                    }
                    _licenses = licenses;
                }
                return licenses;
            }
        }

        /// <summary>
        /// The next read of Licenses queries the store again, so changes saved since the last load
        /// show up.
        /// </summary>
        public void ClearLicenseList()
        {
            _licenses = null;
        }

        /// <summary>
        /// The licence being added for this server: the one stored and not yet activated, or a new one.
        /// </summary>
        public License GetLicense()
        {
            // When several unactivated licences match this host, the first in the stored order is
            // returned.
            foreach (License license in Licenses)
            {
                if (!license.Activated && IsThisServer(license.HostName))
                {
                    return license;
                }
            }
            // This fallback is only built here, not stored, and carries nothing but this machine's
            // host name.
            return new License { HostName = Dns.GetHostName() };
        }

        public bool ServerHasValidLicense()
        {
            foreach (License license in Licenses)
            {
                if (license.IsValid && IsThisServer(license.HostName))
                {
                    return true;
                }
            }
            return false;
        }

        private static bool IsThisServer(string hostName)
        {
            // For example, "WEB01" matches "web01"; a null host name never matches.
            return string.Equals(hostName, Dns.GetHostName(), StringComparison.OrdinalIgnoreCase);
        }
    }
}
