using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Professional.LicenseActivation.Licensing
{
    /// <summary>The licence store (table Licenses of the module's install script).</summary>
    public class LicenseController
    {
        public static LicenseInfo GetLicense(int licenseID)
        {
            return CBO.FillObject<LicenseInfo>(DataProvider.Instance().ExecuteReader("GetLicense", licenseID));
        }

        public static List<LicenseInfo> GetLicenses()
        {
            return CBO.FillCollection<LicenseInfo>(DataProvider.Instance().ExecuteReader("GetLicenses"));
        }

        /// <summary>Adds the licence when it has no ID yet, else updates it; returns its ID.</summary>
        public static int SaveLicense(LicenseInfo license)
        {
            return System.Convert.ToInt32(DataProvider.Instance().ExecuteScalar("SaveLicense", license.LicenseID, license.Email,
                license.Invoice, license.HostName, license.DevLicense, license.LicenseKey));
        }

        public static void DeleteLicense(int licenseID)
        {
            DataProvider.Instance().ExecuteNonQuery("DeleteLicense", licenseID);
        }
    }
}
