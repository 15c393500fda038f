/*
 * Loads and saves portal-wide commerce settings through the data provider and caches the loaded
 * table per portal. Every method overwrites moduleId with -1, so all modules of a portal share one
 * set of settings. Each save clears the cached table, so the next GetSettings call reads fresh
 * values from the database.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Data;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Professional.Commerce.Data;

namespace DotNetNuke.Professional.Commerce
{
    public class CommerceSettingsController
    {
        /// <summary>
        /// The constructor is internal and every member is static.
        /// </summary>
        internal CommerceSettingsController()
        {
        }
        #region Public Static Methods
        /// <summary>
        /// First fills the table with every CommerceSettings property name mapped to an empty
        /// value, so each property name is present as a key even when no row is stored for it.
        /// Stored rows then overwrite those values or add new keys. The cache key joins the portal
        /// ID and -1; for example, portal 0 gives "CommerceSettings0-1".
        /// </summary>
        public static Hashtable GetSettings(int PortalId, int moduleId)
        {
            moduleId = -1; //for this module we are not doing module settings
            string key = "CommerceSettings" + PortalId.ToString() + moduleId.ToString();
            Hashtable retValue = (Hashtable)DataCache.GetCache(key);
            if (retValue == null)
            {
                retValue = new Hashtable();

                Type objType = (new CommerceSettings()).GetType();
                PropertyInfo[] arrProperties = objType.GetProperties(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
                //set defaults
                string name = string.Empty;
                string value = String.Empty;
                foreach (PropertyInfo property in arrProperties)
                {
                    value = string.Empty;
                    name = property.Name;
                    retValue.Add(name, value);
                }

                // Rows whose names match no property are kept as well, so GetString and the other
                // readers can still reach them by name.
                using (IDataReader dr = DataProvider.Instance().Settings_List(PortalId, moduleId))
                {
                    while (dr.Read())
                    {
                        //check to see if the main settings are already in the hashtable.
                        if (retValue.ContainsKey(dr["SettingName"].ToString()))
                        {
                            retValue[dr["SettingName"]] = dr["SettingValue"].ToString();
                        }
                        else
                        {
                            retValue.Add(dr["SettingName"].ToString(), dr["SettingValue"].ToString());
                        }
                    }
                    dr.Close();
                }

                DataCache.SetCache(key, retValue);
            }
            return retValue;
        }

        public static void Update(Hashtable settings, int PortalId, int moduleId)
        {
            moduleId = -1; //for this module we are not doing module settings

            // Each per-key Update already clears the cache; the removal after the loop runs once
            // all keys have been written.
            foreach (string key in settings.Keys)
            {
                Update(key, settings[key].ToString(), PortalId, moduleId);
            }

            //Clear cache
            string key1 = "CommerceSettings" + PortalId.ToString() + moduleId.ToString();
            DataCache.RemoveCache(key1);
        }

        /// <summary>
        /// A failed save is logged and swallowed, so callers see no error and the cache entry stays
        /// in place.
        /// </summary>
        public static void Update(string key, string value, int PortalId, int moduleId)
        {
            moduleId = -1; //for this module we are not doing module settings
            try
            {
                DataProvider.Instance().Settings_Save(PortalId, moduleId, key, value);

                //Clear cache
                string key1 = "CommerceSettings" + PortalId.ToString() + moduleId.ToString();
                DataCache.RemoveCache(key1);
            }
            catch (Exception Exc)
            {
                Exceptions.LogException(Exc);
            }
        }

        /// <summary>
        /// Reads one setting straight from the data provider and bypasses the cached table; any
        /// exception returns an empty string.
        /// </summary>
        public static string GetSetting(int PortalId, int moduleId, string SettingName)
        {
            moduleId = -1; //for this module we are not doing module settings
            try
            {
                return DataProvider.Instance().Settings_Get(PortalId, moduleId, SettingName);
            }
            catch
            {
                return string.Empty;
            }
        }
        #endregion

    }
}
