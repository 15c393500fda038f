// Stand-in for the platform's Reflection helper: types by name from the site's assemblies.
using System;
using System.Web.Compilation;

namespace DotNetNuke.Framework
{
    public partial class Reflection
    {
        public static Type CreateType(string TypeName)
        {
            if (string.IsNullOrEmpty(TypeName)) return null;
            Type type = null;
            try
            {
                type = BuildManager.GetType(TypeName, false, true);
            }
            catch (Exception)
            {
            }
            if (type == null) type = Type.GetType(TypeName, false, true);
            if (type == null)
            {
                foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
                {
                    type = assembly.GetType(TypeName.Split(',')[0].Trim(), false, true);
                    if (type != null) break;
                }
            }
            return type;
        }

        public static object CreateObject(Type objType)
        {
            return Activator.CreateInstance(objType);
        }

        /// <summary>
        /// CacheKey is ignored here, so the type is looked up again on every call. The platform
        /// instead caches the resolved type under that key.
        /// </summary>
        public static object CreateObject(string TypeName, string CacheKey)
        {
            var type = CreateType(TypeName);
            return type == null ? null : Activator.CreateInstance(type);
        }
    }
}
