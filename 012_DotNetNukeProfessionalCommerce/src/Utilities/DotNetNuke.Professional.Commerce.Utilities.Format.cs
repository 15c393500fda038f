/*
 * Static helpers turn money amounts, numeric strings, dates and file sizes into display text or
 * numbers, and reduce names to hyphenated, URL-friendly text. The short overloads fill in defaults
 * and pass to the full-argument version. Money and date formatting read the portal and module's
 * CommerceSettings for the currency code or the date and time patterns. No state is kept between
 * calls, and each call builds its own CultureInfo.
 */
using System;
using System.Web;
using System.Data;
using System.Xml.XPath;
using System.Globalization;
using Microsoft.ApplicationBlocks.Data;

namespace DotNetNuke.Professional.Commerce.Utilities
{
    public class Format
    {
        public static string FormatMoney(decimal Amount, int PortalId, int ModuleId)
        {
            return FormatMoney(Amount, PortalId, ModuleId, true);
        }
        /// <summary>
        /// A new CommerceSettings is built on every call. Only its Currency code is passed on to
        /// the string-based overload.
        /// </summary>
        public static string FormatMoney(decimal Amount, int PortalId, int ModuleId, bool ShowSymbol)
        {
            CommerceSettings settings = new CommerceSettings(PortalId, ModuleId);
            return FormatMoney(Amount, settings.Currency, ShowSymbol);
        }
        public static string FormatMoney(decimal amount, string CurrencyType)
        {
            return FormatMoney(amount, CurrencyType, true);
        }
        /// <summary>
        /// A currency code picks the culture whose number pattern, separators and symbol position
        /// are used. The symbol is then replaced by the chosen one, or by an empty string when
        /// ShowSymbol is false.
        /// </summary>
        public static string FormatMoney(decimal amount, string CurrencyType, bool ShowSymbol)
        {
            String strSymbol = string.Empty;
            CultureInfo objCulture = new CultureInfo("en-US");
            // A null CurrencyType throws here. An unrecognised code keeps en-US with an empty
            // strSymbol, so no symbol appears even when ShowSymbol is true.
            switch (CurrencyType.ToUpper())
            {
                case "USD":
                    objCulture.NumberFormat.NumberDecimalDigits = 2;
                    objCulture.NumberFormat.CurrencyDecimalDigits = 2;
                    strSymbol = objCulture.NumberFormat.CurrencySymbol;
                    break;
                case "AUD":
                case "CAD":
                    objCulture = new CultureInfo("en-US");
                    strSymbol = "$";
                    break;
                case "GBP":
                    objCulture = new CultureInfo("en-GB");
                    strSymbol = objCulture.NumberFormat.CurrencySymbol;
                    break;
                case "EUR":
                    // de-DE swaps the separators, so 1234.5 renders as "1.234,50", with the symbol
                    // placed where that culture's currency pattern puts it.
                    objCulture = new CultureInfo("de-DE");
                    strSymbol = Convert.ToChar(8364).ToString();
                    break;
                case "JPY":
                    objCulture = new CultureInfo("ja-JP");
                    strSymbol = Convert.ToChar(165).ToString();
                    break;
            }
            if (ShowSymbol)
                objCulture.NumberFormat.CurrencySymbol = strSymbol;
            else
                objCulture.NumberFormat.CurrencySymbol = string.Empty;
            // Trim removes the space some patterns leave beside an emptied symbol.
            return amount.ToString("C", objCulture).Trim();
        }
        /// <summary>
        /// The string is parsed with the separators of the culture matching the currency code. For
        /// EUR, "1.234,56" yields 1234.56. Codes not listed parse as en-US with no rounding.
        /// </summary>
        public static decimal FormatDecimal(string amount, string CurrencyType)
        {
            CultureInfo objCulture = new CultureInfo("en-US", false);
            switch (CurrencyType.ToUpper())
            {
                case "USD":
                    // The USD input is first converted with en-US and rewritten with two
                    // decimal places, for example "12.345" becomes "12.35" before parsing.
                    amount = Convert.ToDecimal(amount, objCulture).ToString("F2", objCulture);
                    break;
                case "AUD":
                case "CAD":
                    objCulture = new CultureInfo("en-US", false);
                    break;
                case "GBP":
                    objCulture = new CultureInfo("en-GB", false);
                    break;
                case "EUR":
                    objCulture = new CultureInfo("de-DE", false);
                    break;
                case "JPY":
                    objCulture = new CultureInfo("ja-JP", false);
                    break;
            }
            objCulture.NumberFormat.CurrencySymbol = string.Empty;

            return decimal.Parse(amount, objCulture);
        }
        public static double FormatDouble(string amount)
        {
            // The en-US format is fixed, so "1,234.5" parses to 1234.5 whatever the thread's
            // current culture is.
            NumberFormatInfo numberFormat = new CultureInfo("en-US", false).NumberFormat;
            return double.Parse(amount, numberFormat);
        }
        #region FormatDateTime

        public static string FormatDateTime(string dt, int PortalId, int moduleId)
        {
            return FormatDateTime(dt, PortalId, moduleId, false);
        }
        public static string FormatDateTime(string dt, int PortalId, int moduleId, bool ShortDate)
        {
            // Convert.ToDateTime reads the string using the current thread culture. Text that
            // cannot be read as a date throws before any settings are loaded.
            return FormatDateTime(Convert.ToDateTime(dt), PortalId, moduleId, ShortDate);
        }
        public static string FormatDateTime(DateTime dt, int PortalId, int moduleId)
        {
            return FormatDateTime(dt, PortalId, moduleId, false);
        }
        public static string FormatDateTime(DateTime dt, int PortalId, int moduleId, bool ShortDate)
        {
            CommerceSettings settings = new CommerceSettings(PortalId, moduleId);
            string dtFormat = settings.DateFormat;
            string tmFormat = settings.TimeFormat;
            // If either pattern is missing or set to "0", both are ignored and the runtime's
            // current-culture defaults are used instead.
            if (string.IsNullOrEmpty(dtFormat) | string.IsNullOrEmpty(tmFormat) | dtFormat == "0" | tmFormat == "0")
            {
                if (ShortDate)
                    return dt.ToShortDateString();
                // empty Format
                return dt.ToString();
            }
            else
            {
                // A short date uses only the date pattern. Otherwise the two patterns are joined
                // with a space, so "MM/dd/yyyy" and "HH:mm" give "MM/dd/yyyy HH:mm".
                if (ShortDate)
                    return dt.ToString(dtFormat);
                else
                    return dt.ToString(dtFormat + " " + tmFormat);
            }
        }
        #endregion FormatDateTime
        #region FormatFileSize
        /// <summary>
        /// The thresholds are 1024³, 1024² and 1024, and the largest one that fits is used, shown
        /// to two decimals. For example, 1536 becomes "1.50 KB" and 3145728 becomes "3.00 MB".
        /// </summary>
        public static string FormatFileSize(int FileSize)
        {
            try
            {
                if (FileSize >= 1073741824)
                    return string.Format("{0} GB", string.Format("{0:#0.00}", FileSize / 1024.0 / 1024 / 1024));
                if (FileSize >= 1048576)
                    return string.Format("{0} MB", string.Format("{0:#0.00}", FileSize / 1024.0 / 1024));
                if (FileSize >= 1024)
                    return string.Format("{0} KB", string.Format("{0:#0.00}", FileSize / 1024.0));
                // Negative sizes land here as well. Sign times the floor of the absolute value
                // returns the integer unchanged, so -5 gives "-5 Bytes".
                if (FileSize < 1024)
                    return string.Format("{0} Bytes", Math.Sign(FileSize) * Math.Floor((decimal)Math.Abs(FileSize)));
            }
            catch
            {
                return "0 Bytes";
            }
            return "0 Bytes";
        }
        #endregion FormatFileSize
        #region String Manipulation
        internal static string CleanName(string name)
        {
            // The untouched input is kept so it can be returned when cleaning leaves nothing.
            string returnName = name;
            /* this is used to remove any special chartacters that suck for apache. Change this 
             * to reflect any characters that you don't want in your url.
             */
            if (name == "-1")
                return "-1";

            // "-1" has already been returned as is. Null or empty input gives an empty string.
            if (String.IsNullOrEmpty(name))
                return string.Empty;

            name = name.Trim();
            char[] badchars = "_$%#@!*?;:~`+=()[]{}|\\'<>,/^&\".".ToCharArray();
            // Spaces around dots and hyphens are removed before dots and spaces become hyphens. So
            // "Red . Shoes" becomes "Red.Shoes", then "Red-Shoes", and "A - B" becomes "A-B".
            name = name.Replace(". ", ".");
            name = name.Replace(" .", ".");
            name = name.Replace("- ", "-");
            name = name.Replace(" -", "-");
            name = name.Replace(".", "-");
            name = name.Replace(" ", "-");
            // Each listed punctuation character is deleted outright, underscores included, so
            // "Tom's_Hat" becomes "TomsHat".
            for (int x = 0; x <= badchars.Length - 1; x++)
            {
                string sSymbol = badchars.GetValue(x).ToString();
                if (name.Contains(sSymbol))
                    name = name.Replace(sSymbol, string.Empty);
            }
            //we do this twice to get rid of references that had " - " in them
            name = name.Replace("--", "-");
            name = name.Replace("---", "-");
            name = name.Replace("----", "-");
            name = name.Replace("-----", "-");
            name = name.Replace("----", "-");
            name = name.Replace("---", "-");
            name = name.Replace("--", "-");
            // Leading and trailing hyphens are stripped, so "-Shoes-" becomes "Shoes".
            name = name.Trim(new char[] { Convert.ToChar("-") });

            // If every character was removed, as with "!!!", the original untrimmed input is
            // returned rather than an empty string.
            if (name.Length > 0)
                return name;
            else
                return returnName;
        }
        #endregion String Manipulation
    }

}
