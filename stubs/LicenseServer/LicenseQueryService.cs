// Stand-in for the licence server's web service (LicenseQuery): it refuses every request.
using System;
using System.Web.Services;

namespace LicenseServer
{
    [WebService(Namespace = "urn:licensequery")]
    public class LicenseQueryService : WebService
    {
        private const string Refusal = "[ERROR][ACT2][This licence server activates no licence]";

        [WebMethod]
        public string ActivateNewLicence(string key, string vendor, string sku, string aliases)
        {
            return Refusal;
        }

        [WebMethod]
        public bool CanRenewLicense(string key, string vendor, string sku, DateTime serviceEndDate, string aliases)
        {
            return false;
        }

        [WebMethod]
        public string RenewExistingLicence(string key, string vendor, string sku)
        {
            return Refusal;
        }

        [WebMethod]
        public string DeactivateExistingLicence(string key, string vendor, string sku, string hostName)
        {
            return "[ERROR][DEA1][This licence server holds no licence]";
        }
    }
}
