namespace DotNetNuke.Professional.LicenseActivation.Licensing
{
    /// <summary>A licence as it is stored: the request's fields and the activation key that came back for it.</summary>
    public class LicenseInfo
    {
        public LicenseInfo()
        {
            LicenseID = -1;
        }

        public int LicenseID { get; set; }
        public string Email { get; set; }
        public string Invoice { get; set; }
        public string HostName { get; set; }
        public bool DevLicense { get; set; }
        public string LicenseKey { get; set; }
    }
}
