// Stand-in for the platform's Null: the "null" values of value types and their database mapping.
using System;
using System.Reflection;

namespace DotNetNuke.Common.Utilities
{
    public partial class Null
    {
        public static int NullInteger { get { return -1; } }
        public static short NullShort { get { return -1; } }
        public static byte NullByte { get { return 255; } }
        public static float NullSingle { get { return float.MinValue; } }
        public static double NullDouble { get { return double.MinValue; } }
        public static decimal NullDecimal { get { return decimal.MinValue; } }
        public static DateTime NullDate { get { return DateTime.MinValue; } }
        public static string NullString { get { return ""; } }
        public static bool NullBoolean { get { return false; } }
        public static Guid NullGuid { get { return Guid.Empty; } }

        public static object SetNull(PropertyInfo objPropertyInfo)
        {
            return SetNull(objPropertyInfo.PropertyType);
        }

        public static object SetNull(Type type)
        {
            type = Nullable.GetUnderlyingType(type) ?? type;
            if (type.IsEnum) return Enum.ToObject(type, 0);
            switch (type.FullName)
            {
                case "System.Int32": return NullInteger;
                case "System.Int16": return NullShort;
                case "System.Int64": return (long)NullInteger;
                case "System.Byte": return NullByte;
                case "System.Single": return NullSingle;
                case "System.Double": return NullDouble;
                case "System.Decimal": return NullDecimal;
                case "System.DateTime": return NullDate;
                case "System.String": return NullString;
                case "System.Char": return char.MinValue;
                case "System.Boolean": return NullBoolean;
                case "System.Guid": return NullGuid;
            }
            return null;
        }

        public static object SetNull(object objValue, object objField)
        {
            return objValue == null || objValue == DBNull.Value ? (objField is DateTime ? (object)NullDate : SetNull(objField == null ? typeof(object) : objField.GetType())) : objValue;
        }

        public static object GetNull(object objField, object objDBNull)
        {
            return IsNull(objField) ? objDBNull : objField;
        }

        public static bool IsNull(object objField)
        {
            if (objField == null || objField == DBNull.Value) return true;
            if (objField is int) return (int)objField == NullInteger;
            if (objField is short) return (short)objField == NullShort;
            if (objField is byte) return (byte)objField == NullByte;
            if (objField is float) return (float)objField == NullSingle;
            if (objField is double) return (double)objField == NullDouble;
            if (objField is decimal) return (decimal)objField == NullDecimal;
            if (objField is DateTime) return ((DateTime)objField).Date == NullDate.Date;
            if (objField is string) return (string)objField == NullString;
            if (objField is Guid) return (Guid)objField == NullGuid;
            return false;
        }
    }
}
