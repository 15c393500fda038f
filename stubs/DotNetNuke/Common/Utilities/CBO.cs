// Stand-in for the platform's CBO: fills business objects from a data reader by matching column and property names.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using System.Xml.Serialization;

namespace DotNetNuke.Common.Utilities
{
    public partial class CBO
    {
        public static T FillObject<T>(IDataReader dr)
        {
            return (T)FillObject(dr, typeof(T));
        }

        public static object FillObject(IDataReader dr, Type objType)
        {
            return FillObject(dr, objType, true);
        }

        public static object FillObject(IDataReader dr, Type objType, bool manageDataReader)
        {
            object result = null;
            try
            {
                if (!manageDataReader || dr.Read())
                {
                    result = CreateObject(objType, dr);
                }
            }
            finally
            {
                if (manageDataReader) CloseDataReader(dr);
            }
            return result;
        }

        public static List<T> FillCollection<T>(IDataReader dr)
        {
            var list = new List<T>();
            try
            {
                while (dr.Read())
                {
                    list.Add((T)CreateObject(typeof(T), dr));
                }
            }
            finally
            {
                CloseDataReader(dr);
            }
            return list;
        }

        public static ArrayList FillCollection(IDataReader dr, Type objType)
        {
            var list = new ArrayList();
            try
            {
                while (dr.Read())
                {
                    list.Add(CreateObject(objType, dr));
                }
            }
            finally
            {
                CloseDataReader(dr);
            }
            return list;
        }

        public static IList FillCollection(IDataReader dr, Type objType, ref IList objToFill)
        {
            try
            {
                while (dr.Read())
                {
                    objToFill.Add(CreateObject(objType, dr));
                }
            }
            finally
            {
                CloseDataReader(dr);
            }
            return objToFill;
        }

        public static object InitializeObject(object objObject, Type objType)
        {
            foreach (var property in objType.GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                if (property.CanWrite && property.GetIndexParameters().Length == 0)
                {
                    var value = Null.SetNull(property);
                    if (value != null || !property.PropertyType.IsValueType) property.SetValue(objObject, value, null);
                }
            }
            return objObject;
        }

        public static string SerializeObject(object source)
        {
            using (var writer = new StringWriter())
            {
                new XmlSerializer(source.GetType()).Serialize(writer, source);
                return writer.ToString();
            }
        }

        public static void CloseDataReader(IDataReader dr)
        {
            if (dr != null && !dr.IsClosed) dr.Close();
        }

        private static object CreateObject(Type objType, IDataReader dr)
        {
            if (objType.IsValueType || objType == typeof(string))
            {
                return ChangeType(dr.GetValue(0), objType);
            }
            // Unlike the platform's CBO, this stub never lets an object that implements
            // IHydratable fill itself from the reader; it always maps columns to properties by
            // name.
            var obj = Activator.CreateInstance(objType);
            var columns = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            for (var i = 0; i < dr.FieldCount; i++)
            {
                if (!columns.ContainsKey(dr.GetName(i))) columns.Add(dr.GetName(i), i);
            }
            foreach (var property in objType.GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                if (!property.CanWrite || property.GetIndexParameters().Length > 0) continue;
                int index;
                if (!columns.TryGetValue(property.Name, out index))
                {
                    var value = Null.SetNull(property);
                    if (value != null) property.SetValue(obj, value, null);
                    continue;
                }
                var raw = dr.GetValue(index);
                property.SetValue(obj, raw == DBNull.Value ? Null.SetNull(property) : ChangeType(raw, property.PropertyType), null);
            }
            return obj;
        }

        private static object ChangeType(object value, Type type)
        {
            if (value == null || value == DBNull.Value) return Null.SetNull(type);
            var target = Nullable.GetUnderlyingType(type) ?? type;
            if (target.IsInstanceOfType(value)) return value;
            if (target.IsEnum) return value is string ? Enum.Parse(target, (string)value) : Enum.ToObject(target, Convert.ToInt32(value));
            if (target == typeof(Guid)) return value is byte[] ? new Guid((byte[])value) : new Guid(value.ToString());
            if (target == typeof(bool) && value is string) return (string)value == "1" || ((string)value).ToLower() == "true";
            if (target == typeof(TimeSpan)) return value is TimeSpan ? value : TimeSpan.Parse(value.ToString());
            try
            {
                return Convert.ChangeType(value, target);
            }
            catch (InvalidCastException)
            {
                return Null.SetNull(type);
            }
        }
    }
}
