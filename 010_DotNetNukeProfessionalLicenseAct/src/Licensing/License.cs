/*
 * Holds a licence record and its state derived from an activation key. The constructor parses any
 * stored key; ParseKey resets the flags, decodes the data and signature parts, checks the
 * signature against the embedded public key, then requires this host name and reads the expiry and
 * service end dates. IsValid needs the key activated and neither date passed. ToEncryptedString
 * builds the request sent for activation, and Save writes the record and clears the manager's
 * licence list.
 */
using System;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using DotNetNuke.Common;
using DotNetNuke.Entities.Host;
using DotNetNuke.Security;

namespace DotNetNuke.Professional.LicenseActivation.Licensing
{
    /// <summary>
    /// A licence of this installation. The licence server answers a request with an activation key: the
    /// licence's fields ("host,environment,expiry date,service end date") and the server's signature of them,
    /// both Base64 and joined by '.'; only a key that the server signed activates the licence.
    /// </summary>
    public class License
    {
        // The public half of the licence server's signing key. The server cannot be had and the private half
        // of this key exists nowhere, so no key made here verifies.
        private const string ServerPublicKey =
            "<RSAKeyValue><Modulus>x1KIdGxJy6RYNr6mLRvQxy+Pj+FoXVXjJAYTsJohT6GkkHr8g+QXNDrhb2cjjEoYf9OGxkEj0Gym2vxr06znYhWlbhPHemuXMqbiFsonPNwHjgEpV5FKUkCvAUAE23jLf2gf61omzts65LoJalWxrX47Nrgu3oZ+jrzS47gKaBE=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";

        /// <summary>
        /// Backing record: the editable properties read and write it directly, so changes reach
        /// storage only through Save.
        /// </summary>
        private readonly LicenseInfo _info;

        public License() : this(new LicenseInfo())
        {
        }

        public License(LicenseInfo info)
        {
            _info = info;
            // Status starts empty and stays so without a key; ParseKey overwrites it whenever a
            // key is present.
            Status = "";
            if (!string.IsNullOrEmpty(info.LicenseKey))
            {
                ParseKey(info.LicenseKey);
            }
        }

        public int LicenseID
        {
            get { return _info.LicenseID; }
        }

        public string Email
        {
            get { return _info.Email; }
            set { _info.Email = value; }
        }

        public string Invoice
        {
            get { return _info.Invoice; }
            set { _info.Invoice = value; }
        }

        public string HostName
        {
            get { return _info.HostName; }
            set { _info.HostName = value; }
        }

        public bool DevLicense
        {
            get { return _info.DevLicense; }
            set { _info.DevLicense = value; }
        }

        public LicenseType Environment
        {
            get
            {
                // An invoice of exactly "TRIAL" wins over DevLicense.
                if (Invoice == "TRIAL")
                {
                    return LicenseType.Trial;
                }
                return DevLicense ? LicenseType.Development : LicenseType.Production;
            }
        }

        public bool Activated { get; private set; }
        public bool Expired { get; private set; }
        public bool ServiceExceeded { get; private set; }
        public DateTime ExpiryDate { get; private set; }
        public DateTime ServiceEndDate { get; private set; }
        public string Status { get; private set; }

        public bool IsValid
        {
            get { return Activated && !Expired && !ServiceExceeded; }
        }

        /// <summary>Reads an activation key, or an error reply "[ERROR][code][detail]" of the licence server.</summary>
        public void ParseKey(string key)
        {
            _info.LicenseKey = key;
            // The flags are reset first, so a rejected key never leaves an earlier key's activated
            // state in place.
            Activated = Expired = ServiceExceeded = false;
            if (string.IsNullOrEmpty(key) || key.StartsWith("[ERROR]"))
            {
                // An error reply, or a null or empty key, becomes the Status itself and activates
                // nothing.
                Status = key ?? "";
                return;
            }
            // Example: "AAA.BBB" gives data from AAA and signature from BBB; a key with no dot or
            // more than one gets an empty signature, which is rejected below.
            string[] parts = key.Trim().Split('.');
            byte[] data, signature;
            try
            {
                data = Convert.FromBase64String(parts[0]);
                signature = Convert.FromBase64String(parts.Length == 2 ? parts[1] : "");
            }
            catch (FormatException)
            {
                Status = "Key could not be read";
                return;
            }
            using (var rsa = new RSACryptoServiceProvider())
            {
                rsa.FromXmlString(ServerPublicKey);
                // Verifies a SHA-1 hash of the data with PKCS#1 v1.5 padding, as
                // RSACryptoServiceProvider uses.
                if (signature.Length == 0 || !rsa.VerifyData(data, new SHA1CryptoServiceProvider(), signature))
                {
                    Status = "Key is not signed by the licence server";
                    return;
                }
            }
            string[] fields = Encoding.UTF8.GetString(data).Split(',');
            // Field 0 must match HostName ignoring case; field 1 is not read, and fields 2 and 3
            // are the dates.
            if (fields.Length < 4 || !string.Equals(fields[0], HostName, StringComparison.OrdinalIgnoreCase))
            {
                Status = "Key is for another server";
                return;
            }
            DateTime date;
            if (!DateTime.TryParse(fields[2], CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
            {
                Status = "Expiry date could not be parsed";
                return;
            }
            ExpiryDate = date;
            if (!DateTime.TryParse(fields[3], CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
            {
                Status = "Service date could not be parsed";
                return;
            }
            ServiceEndDate = date;
            Activated = true;
            // Both comparisons use local time and are strict, so a date equal to now is not yet
            // passed.
            Expired = ExpiryDate < DateTime.Now;
            ServiceExceeded = ServiceEndDate < DateTime.Now;
            // A key that verifies but has a passed date stays Activated with Status "Not valid".
            Status = IsValid ? "Valid" : "Not valid";
        }

        /// <summary>The licence request, as it is sent to the licence server or shown for manual activation.</summary>
        public string ToEncryptedString()
        {
            // Fields are joined by commas in fixed order; DevLicense gives "True" or "False", and
            // the host GUID ends the request.
            string request = string.Join(",", LicenseID.ToString(CultureInfo.InvariantCulture), Email, Invoice, HostName,
                                         DevLicense.ToString(), Host.GUID);
            // The application's SKU is the encryption key, for example "DPE" when the application
            // is ProApplication.
            return new PortalSecurity().Encrypt(DotNetNukeContext.Current.Application.SKU, request);
        }

        public void Save()
        {
            // The ID returned by SaveLicense is stored back, so a new record keeps its assigned
            // ID; then the manager's licence list is cleared.
            _info.LicenseID = LicenseController.SaveLicense(_info);
            LicenseManager.Instance.ClearLicenseList();
        }
    }
}
