/*
 * Gathers fixed values into three classes of constants: a count sentinel, a cache-key format
 * string and readable labels for order-processing action types.
 */
namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Use this class to save all magic number|strings used anywhere in the application.
    /// </summary>
    public class Globals
    {
        public const int SiteCount = -1;
    }

    public class CacheKeys
    {
        /// <summary>
        /// Composite format string with two placeholders: both values must be supplied to
        /// String.Format, and each distinct pair yields its own key.
        /// </summary>
        public const string MainSettings = "apms{0}{1}";
    }

    public class ActionTypes
    {
        /// <summary>
        /// The labels are plain text constants, so changing one changes any value that is compared
        /// against it or stored with it.
        /// </summary>
        public const string ProcessCreditCard = "Process Credit Card";
        public const string UserCreation = "Create User Account";
        public const string EmailSent = "Email Sent";
        public const string AddUserToRoles = "Add User To Roles";
        public const string ProcessCustomAction = "Process Custom Action";
        public const string TransferToPayPal = "Send User to PayPal";
        public const string PayPalIPN = "PayPal IPN Received";
        public const string IONOrder = "ION Order Created";
        public const string IONFailed = "ION Order Failed";
        public const string ProcessSubscription = "Process Subscription Options";
        public const string CreateSubscription = "Create Subscription";
        public const string CreateLicense = "Create License";
        public const string CreateAgreement = "Create Agreement";        
    }
}
