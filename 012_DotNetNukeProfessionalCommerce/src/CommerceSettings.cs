using System;
using System.Collections;
using System.Xml.Serialization;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    public class CommerceSettings
    {
        private Hashtable _settings;
        private int _tabModuleId = -1;
        private int _portalId = -1;
        #region Constructors

        public CommerceSettings()
        {
        }

        public CommerceSettings(int PortalId, int TabModuleId)
        {
            _tabModuleId = -1;
            _portalId = PortalId;
            _settings = CommerceSettingsController.GetSettings(_portalId, _tabModuleId);
        }
        #endregion

        #region Properties
        public bool IsInstalled
        {
            get { return GetBoolean("IsInstalled"); }
        }
        public string Theme
        {
            get { return GetString("Theme"); }
        }

        public string Currency
        {
            get { return GetString("Currency"); }
        }
        public string DateFormat
        {
            get { return GetString("DateFormat"); }
        }

        public string TimeFormat
        {
            get { return GetString("TimeFormat"); }
        }
        public string CCLoginId
        {
            get { return GetString("CCLoginId"); }
        }

        public string CCPass
        {
            get { return GetString("CCPass"); }
        }

        public bool TestMode
        {
            get { return GetBoolean("TestMode"); }
        }
        public string FromEmail
        {
            get { return GetString("FromEmail"); }
        }
        public int ReceiptEmailTemplate
        {
            get { return GetInteger("ReceiptEmailTemplate"); }
        }
        public int OrderPendingEmailTemplate
        {
            get { return GetInteger("OrderPendingEmailTemplate"); }
        }

        public int CustomerWelcomeTemplate
        {
            get { return GetInteger("CustomerWelcomeTemplate"); }
        }
        public int AdminNotifyTemplate
        {
            get { return GetInteger("AdminNotifyTemplate"); }
        }

        public string AdminNotifyRoles
        {
            get { return GetString("AdminNotifyRoles"); }
        }
        public string PaymentOptions
        {
            get { return GetString("PaymentOptions"); }
        }
        public int OrderSeed
        {
            get { return GetInteger("OrderSeed"); }
        }
        public string Sources
        {
            get { return GetString("Sources"); }
        }
        public string SalesReps
        {
            get { return GetString("SalesReps"); }
        }
        public string PayPalId
        {
            get { return GetString("PayPalId"); }
        }
        public string PayPalURL
        {
            get { return GetString("PayPalURL"); }
        }
        public string PayPalLanguage
        {
            get { return GetString("PayPalLanguage"); }
        }
        public bool CollectTax
        {
            get { return GetBoolean("CollectTax"); }
        }
        public bool CollectShipping
        {
            get { return GetBoolean("CollectShipping"); }
        }

        public string PDSSource
        {
            get { return GetString("PDSSource"); }
        }
        public string PDSProductId
        {
            get { return GetString("PDSProductId"); }
        }
        public string PDSProductName
        {
            get { return GetString("PDSProductName"); }
        }

        public string PDSProductPrice
        {
            get { return GetString("PDSProductPrice"); }
        }

        public bool SSL
        {
            get { return GetBoolean("SSL"); }
        }

        public string IONKey
        {
            get { return GetString("IONKey"); }
        }

        public int CheckoutPage
        {
            get { return GetInteger("CheckoutTabId"); }
        }

        public string PaymentAssembly
        {
            get { return GetString("PaymentAssembly"); }
        }

        public string PaymentClass
        {
            get { return GetString("PaymentClass"); }
        }

        public string PaymentURL
        {
            get { return GetString("PaymentURL"); }
        }

        #endregion

        #region Helper Functions
        /// <summary>
        /// Gets a Boolean setting for the portal
        /// </summary>
        /// <param name="key">The key of the setting</param>
        /// <returns>The value portal setting (or DefaultValue if null)</returns>
        public bool GetBoolean(string key)
        {
            return GetBoolean(key, Null.NullBoolean);
        }

        /// <summary>
        /// Gets a Boolean setting for the portal
        /// </summary>
        /// <param name="key">The key of the setting</param>
        /// <param name="defaultValue">The default value to use if the setting is not set</param>
        /// <returns>The setting's value (or defaultValue if null)</returns>
        public bool GetBoolean(string key, bool defaultValue)
        {
            Requires.NotNullOrEmpty("key", key);

            bool retValue = false;
            try
            {
                string setting = string.Empty;
                if (_settings.ContainsKey(key))
                {
                    setting = _settings[key].ToString();
                }

                if (String.IsNullOrEmpty(setting))
                {
                    retValue = defaultValue;
                }
                else
                {
                    retValue = (setting.ToUpperInvariant().StartsWith("Y") || setting.ToUpperInvariant() == "TRUE");
                }
            }
            catch
            {
                //we just want to trap the error, as it's likely to be due to the fact that
                //the port has not been upgraded.
            }
            return retValue;
        }

        /// <summary>
        /// Gets a Double setting for the portal
        /// </summary>
        /// <param name="key">The key of the setting</param>
        /// <returns>The setting's value (or DefaultValue if null)</returns>
        public double GetDouble(string key)
        {
            return GetDouble(key, Null.NullDouble);
        }

        /// <summary>
        /// Gets a Double setting for the portal
        /// </summary>
        /// <param name="key">The key of the setting</param>
        /// <param name="defaultValue">The default value to use if the setting is not set</param>
        /// <returns>The setting's value (or defaultValue if null)</returns>
        public double GetDouble(string key, double defaultValue)
        {
            Requires.NotNullOrEmpty("key", key);

            double retValue;
            if (!_settings.ContainsKey(key) || !Double.TryParse(_settings[key].ToString(), out retValue))
            {
                retValue = defaultValue;
            }
            return retValue;
        }

        /// <summary>
        /// Gets an Integer setting for the portal
        /// </summary>
        /// <param name="key">The key of the setting</param>
        /// <returns>The setting's value (or DefaultValue if null)</returns>
        public int GetInteger(string key)
        {
            return GetInteger(key, Null.NullInteger);
        }

        /// <summary>
        /// Gets an Integer setting for the portal
        /// </summary>
        /// <param name="key">The key of the setting</param>
        /// <param name="defaultValue">The default value to use if the setting is not set</param>
        /// <returns>The setting's value (or defaultValue if null)</returns>
        public int GetInteger(string key, int defaultValue)
        {
            Requires.NotNullOrEmpty("key", key);

            int retValue;
            if (!_settings.ContainsKey(key) || !int.TryParse(_settings[key].ToString(), out retValue))
            {
                retValue = defaultValue;
            }
            return retValue;
        }

        /// <summary>
        /// Gets a String setting for the portal
        /// </summary>
        /// <param name="key">The key of the setting</param>
        /// <returns>The value of the setting (or DefaultValue if null)</returns>
        public string GetString(string key)
        {
            return GetString(key, string.Empty);
        }

        /// <summary>
        /// Gets a String setting for the portal
        /// </summary>
        /// <param name="key">The key of the setting</param>
        /// <param name="defaultValue">The default value to use if the setting is not set</param>
        /// <returns>The setting's value (or defaultValue if null)</returns>
        public string GetString(string key, string defaultValue)
        {
            Requires.NotNullOrEmpty("key", key);

            if (!_settings.ContainsKey(key) || _settings[key].ToString() == null)
            {
                return defaultValue;
            }
            return _settings[key].ToString();
        }
        #endregion
    }
}
