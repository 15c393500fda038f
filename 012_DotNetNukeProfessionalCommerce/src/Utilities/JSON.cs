/*
 * Builds and reads JSON for the store's list and form code. Pair writes one name/value fragment,
 * and Value picks raw or quoted output by the value's type, so the object, list and Hashtable
 * writers share its rules. Incoming text goes through JavaScriptSerializer into case-insensitive
 * Hashtables. ConvertFromHashTableToObject then uses ConvertValue to copy those entries onto an
 * object's writable properties.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Text;
using System.Web;
using System.Web.Script.Serialization;

namespace DotNetNuke.Professional.Commerce.Utilities
{
    /// <summary>
    /// The store's JSON helpers: name/value pairs, objects to JSON (money in the store's currency,
    /// dates in its format), JSON to Hashtables and Hashtables back into objects.
    /// </summary>
    public class JSON
    {
        public static string Pair(string name, string value)
        {
            return Pair(name, value, false);
        }

        /// <summary>
        /// With rawValue, the value is written unquoted and unescaped, and a null or empty value
        /// becomes null, so it must already be valid JSON. Pair("Qty", "3", true) gives "Qty":3.
        /// Otherwise the value is escaped and quoted.
        /// </summary>
        public static string Pair(string name, string value, bool rawValue)
        {
            if (rawValue)
            {
                return "\"" + Escape(name) + "\":" + (string.IsNullOrEmpty(value) ? "null" : value);
            }
            return "\"" + Escape(name) + "\":\"" + Escape(value) + "\"";
        }

        public static string ConvertFromObjectToJSON(object obj)
        {
            return ConvertFromObjectToJSON(obj, null, null);
        }

        public static string ConvertFromObjectToJSON(object obj, string currency)
        {
            return ConvertFromObjectToJSON(obj, currency, null);
        }

        public static string ConvertFromObjectToJSON(object obj, string currency, string dateFormat)
        {
            if (obj == null)
            {
                return "null";
            }
            StringBuilder sb = new StringBuilder("{");
            // Every public readable, non-indexed property is read, so getters run here. For an
            // order, this loads its lines and rebuilds its addresses.
            foreach (PropertyInfo p in obj.GetType().GetProperties())
            {
                if (p.GetIndexParameters().Length > 0 || !p.CanRead)
                {
                    continue;
                }
                object value = p.GetValue(obj, null);
                if (sb.Length > 1)
                {
                    sb.Append(",");
                }
                sb.Append(Value(p.Name, value, currency, dateFormat));
            }
            return sb.Append("}").ToString();
        }

        /// <summary>A JSON array of the objects, each as ConvertFromObjectToJSON writes it.</summary>
        public static string ConvertFromListToJSON(IEnumerable list, string currency)
        {
            StringBuilder sb = new StringBuilder("[");
            foreach (object item in list)
            {
                if (sb.Length > 1)
                {
                    sb.Append(",");
                }
                sb.Append(ConvertFromObjectToJSON(item, currency));
            }
            return sb.Append("]").ToString();
        }

        public static string HashtableToJSON(Hashtable table)
        {
            StringBuilder sb = new StringBuilder("{");
            // Entries come out in the Hashtable's own order, not in insertion order.
            foreach (DictionaryEntry entry in table)
            {
                if (sb.Length > 1)
                {
                    sb.Append(",");
                }
                sb.Append(Value(Convert.ToString(entry.Key), entry.Value, null, null));
            }
            return sb.Append("}").ToString();
        }

        public static Hashtable JSONToHashTable(string json)
        {
            if (string.IsNullOrEmpty(json))
            {
                return new Hashtable();
            }
            // Objects come back as dictionaries and arrays as object arrays, so a top-level array
            // or scalar yields an empty table. Malformed text is not caught here, so the
            // serializer's exception reaches the caller.
            object parsed = new JavaScriptSerializer().DeserializeObject(json);
            return parsed is IDictionary<string, object> ? (Hashtable)ToTable(parsed) : new Hashtable();
        }

        /// <summary>Sets each property of the object whose name is a key of the table.</summary>
        public static object ConvertFromHashTableToObject(Hashtable table, object obj)
        {
            if (table == null)
            {
                return obj;
            }
            // Keys are copied into a case-insensitive table, so "orderid" matches OrderId. If two
            // keys differ only by case, the one the source table enumerates last wins.
            Hashtable keys = new Hashtable(StringComparer.OrdinalIgnoreCase);
            foreach (DictionaryEntry entry in table)
            {
                keys[entry.Key.ToString()] = entry.Value;
            }
            foreach (PropertyInfo p in obj.GetType().GetProperties())
            {
                // Properties that are read-only, indexed, absent from the table or given null keep
                // their current values.
                if (!p.CanWrite || p.GetIndexParameters().Length > 0 || !keys.ContainsKey(p.Name) || keys[p.Name] == null)
                {
                    continue;
                }
                try
                {
                    // Each value is turned back into invariant text and converted without a
                    // currency. Only format errors are swallowed, leaving that property unchanged;
                    // other conversion exceptions reach the caller.
                    p.SetValue(obj, ConvertValue(Convert.ToString(keys[p.Name], CultureInfo.InvariantCulture), p.PropertyType, null), null);
                }
                catch (FormatException)
                {
                }
            }
            return obj;
        }

        /// <summary>Turns a posted text into a value of the property's type.</summary>
        public static object ConvertValue(string value, Type type, string currency)
        {
            if (type == typeof(string)) return value;
            if (type == typeof(decimal))
            {
                if (string.IsNullOrEmpty(value)) return 0m;
                // Empty text gives 0. Without a currency, the text is parsed as invariant with any
                // number style, so "1,234.50" becomes 1234.50. With a currency,
                // Format.FormatDecimal reads it.
                return string.IsNullOrEmpty(currency) ? decimal.Parse(value, NumberStyles.Any, CultureInfo.InvariantCulture) : Format.FormatDecimal(value, currency);
            }
            // True only for "1", "on" or "true" in any case; "yes" or "0" give false.
            if (type == typeof(bool)) return value == "1" || value.Equals("on", StringComparison.OrdinalIgnoreCase) || value.Equals("true", StringComparison.OrdinalIgnoreCase);
            if (type == typeof(Guid)) return string.IsNullOrEmpty(value) ? Guid.Empty : new Guid(value);
            if (type == typeof(DateTime)) return string.IsNullOrEmpty(value) ? DateTime.MinValue : DateTime.Parse(value, CultureInfo.InvariantCulture);
            // Names match ignoring case, so "subscription" parses to OrderType.Subscription.
            if (type.IsEnum) return Enum.Parse(type, value, true);
            // Other value types given empty text get their default, so an int becomes 0. Anything
            // else goes through an invariant Convert.ChangeType, turning "42" into 42.
            if (string.IsNullOrEmpty(value) && type.IsValueType) return Activator.CreateInstance(type);
            return Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }

        private static string Value(string name, object value, string currency, string dateFormat)
        {
            if (value == null || value is DBNull)
            {
                return Pair(name, null, true);
            }
            if (value is bool)
            {
                return Pair(name, ((bool)value) ? "true" : "false", true);
            }
            if (value is decimal)
            {
                // Decimals are quoted text: 12.5 becomes "12.50" with no currency, or the
                // currency-formatted text from Format.FormatMoney.
                return Pair(name, string.IsNullOrEmpty(currency) ? ((decimal)value).ToString("0.00", CultureInfo.InvariantCulture) : Format.FormatMoney((decimal)value, currency, false));
            }
            if (value is DateTime)
            {
                // Uses the given pattern, or "yyyy-MM-dd HH:mm:ss" when none, in the invariant
                // culture.
                return Pair(name, ((DateTime)value).ToString(string.IsNullOrEmpty(dateFormat) ? "yyyy-MM-dd HH:mm:ss" : dateFormat, CultureInfo.InvariantCulture));
            }
            // These numbers are written raw in invariant form, so 1.5 stays 1.5 under any server
            // culture. Guids, enums and strings fall through to quoted text.
            if (value is int || value is long || value is short || value is double || value is float)
            {
                return Pair(name, Convert.ToString(value, CultureInfo.InvariantCulture), true);
            }
            if (value is Hashtable)
            {
                return "\"" + Escape(name) + "\":" + HashtableToJSON((Hashtable)value);
            }
            return Pair(name, Convert.ToString(value, CultureInfo.InvariantCulture));
        }

        private static object ToTable(object parsed)
        {
            IDictionary<string, object> dict = parsed as IDictionary<string, object>;
            if (dict != null)
            {
                // Nested objects become case-insensitive Hashtables and arrays become ArrayLists,
                // recursively. Strings, numbers, booleans and null pass through unchanged.
                Hashtable table = new Hashtable(StringComparer.OrdinalIgnoreCase);
                foreach (KeyValuePair<string, object> pair in dict)
                {
                    table[pair.Key] = ToTable(pair.Value);
                }
                return table;
            }
            object[] list = parsed as object[];
            if (list != null)
            {
                ArrayList items = new ArrayList();
                foreach (object item in list)
                {
                    items.Add(ToTable(item));
                }
                return items;
            }
            return parsed;
        }

        private static string Escape(string value)
        {
            // Escapes quotes, backslashes and control characters without adding surrounding
            // quotes; Pair adds those itself.
            return HttpUtility.JavaScriptStringEncode(value);
        }
    }
}
