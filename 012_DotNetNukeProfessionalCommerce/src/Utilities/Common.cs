#region Usings

using System;
using System.Globalization;
using System.IO;
using System.Web.UI;

using DotNetNuke.Services.Localization;

#endregion

namespace DotNetNuke.Professional.Commerce.Utilities
{
    /// <summary>
    /// A class for common functions.
    /// </summary>
    public class Common
    {
        /// <summary>
        /// Parses with the invariant culture and any number style, so "1,000" and "(5)" count as
        /// numeric while "1,5" is parsed as 15.
        /// </summary>
        public static bool IsNumeric(object expression)
        {
            if (expression == null)
                return false;

            double test;
            return double.TryParse(
                Convert.ToString(expression, CultureInfo.InvariantCulture),
                NumberStyles.Any,
                NumberFormatInfo.InvariantInfo,
                out test);
        }

        /// <summary>
        /// This function is used to pull a localized resource for the pro modules shared resource file
        /// </summary>
        /// <param name="key">the key string to pull from the local resource file</param>
        /// <returns>returns the localized string from resource</returns>
        public static string GetSharedResource(string key)
        {
            return GetSharedResource(key, false);
        }

        /// <summary>
        /// This function is used to pull a localized resource for the pro modules admin resource file
        /// </summary>
        /// <param name="key">the key string to pull from the local resource file</param>
        /// <returns>returns the localized string from resource</returns>
        public static string GetSharedResource(string key, bool isAdmin)
        {
            if (isAdmin)
            {
                return Localization.GetString(key, "~/DesktopModules/PRO_Commerce/App_LocalResources/ControlPanel.ascx.resx");
            }
            else
            {
                return Localization.GetString(key, "~/DesktopModules/PRO_Commerce/App_LocalResources/SharedResources.resx");
            }
        }
        /// <summary>
        /// Gets the data in a file
        /// </summary>
        /// <param name="FilePath"></param>
        /// <returns></returns>
        public static string GetFile(string FilePath)
        {
            string functionReturnValue = string.Empty;
            if (File.Exists(FilePath))
            {
                try
                {
                    using (StreamReader sr = new StreamReader(FilePath))
                    {
                        functionReturnValue = sr.ReadToEnd();
                        sr.Close();
                    }
                }
                catch (Exception ex)
                {
                    functionReturnValue = ex.Message;
                }
            }
            return functionReturnValue;
        }

    }
}
