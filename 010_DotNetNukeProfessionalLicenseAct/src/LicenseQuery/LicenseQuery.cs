/*
 * SOAP client for the licence server. Each method sends its arguments, in the order given, to the
 * operation of the same name under the urn:licensequery namespace, and returns the first value of
 * the reply. The address used is the inherited Url; the new Url property resolves site-relative
 * paths against the current request before storing it.
 */
using System;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;

namespace DotNetNuke.Professional.LicenseActivation.LicenseQuery
{
    /// <summary>Client of the licence server's SOAP web service.</summary>
    [WebServiceBinding(Name = "LicenseQuerySoap", Namespace = "urn:licensequery")]
    public class LicenseQuery : SoapHttpClientProtocol
    {
        /// <summary>The service address; an address relative to this site ("~/...") is made absolute.</summary>
        public new string Url
        {
            // Because Url is declared new, a caller holding this object as SoapHttpClientProtocol
            // sets the base Url directly and skips the rewriting below.
            get { return base.Url; }
            set
            {
                // Only "~/" paths are rewritten, and only during a web request; outside one the
                // value is stored unchanged. Example: "~/Services/Query.asmx" on a site under /dnn
                // becomes the request's scheme and host plus "/dnn/Services/Query.asmx".
                if (!string.IsNullOrEmpty(value) && value.StartsWith("~/") && HttpContext.Current != null)
                {
                    value = new Uri(HttpContext.Current.Request.Url, VirtualPathUtility.ToAbsolute(value)).ToString();
                }
                base.Url = value;
            }
        }

        [SoapDocumentMethod("urn:licensequery/ActivateNewLicence", RequestNamespace = "urn:licensequery", ResponseNamespace = "urn:licensequery")]
        public string ActivateNewLicence(string key, string vendor, string sku, string aliases)
        {
            // Invoke returns the reply's output values; index 0 is the method's return value, cast
            // to the declared type.
            return (string)Invoke("ActivateNewLicence", new object[] { key, vendor, sku, aliases })[0];
        }

        [SoapDocumentMethod("urn:licensequery/CanRenewLicense", RequestNamespace = "urn:licensequery", ResponseNamespace = "urn:licensequery")]
        public bool CanRenewLicense(string key, string vendor, string sku, DateTime serviceEndDate, string aliases)
        {
            return (bool)Invoke("CanRenewLicense", new object[] { key, vendor, sku, serviceEndDate, aliases })[0];
        }

        [SoapDocumentMethod("urn:licensequery/RenewExistingLicence", RequestNamespace = "urn:licensequery", ResponseNamespace = "urn:licensequery")]
        public string RenewExistingLicence(string key, string vendor, string sku)
        {
            return (string)Invoke("RenewExistingLicence", new object[] { key, vendor, sku })[0];
        }

        [SoapDocumentMethod("urn:licensequery/DeactivateExistingLicence", RequestNamespace = "urn:licensequery", ResponseNamespace = "urn:licensequery")]
        public string DeactivateExistingLicence(string key, string vendor, string sku, string hostName)
        {
            return (string)Invoke("DeactivateExistingLicence", new object[] { key, vendor, sku, hostName })[0];
        }
    }
}
