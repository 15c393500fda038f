using System;
using System.Linq;
using System.Reflection;

namespace DotNetNuke.Professional.SearchCrawler.SearchResults.Components
{
    /// <summary>
    /// Calls into an assembly that is loaded by path at run time, naming classes without their
    /// namespace: static or instance methods (an instance is made for the latter) and properties.
    /// </summary>
    public static class DynaInvoke
    {
        public static object InvokeMethod(string assemblyPath, string className, string methodName, params object[] args)
        {
            Type type = GetType(assemblyPath, className);
            MethodInfo method = type.GetMethods(BindingFlags.Public | BindingFlags.Static | BindingFlags.Instance)
                .First(m => m.Name == methodName && m.GetParameters().Length == args.Length);
            object instance = method.IsStatic ? null : Activator.CreateInstance(type);
            return method.Invoke(instance, args);
        }

        public static object GetProperty(string assemblyPath, string className, object instance, string propertyName)
        {
            return GetType(assemblyPath, className).GetProperty(propertyName).GetValue(instance, null);
        }

        public static void SetProperty(string assemblyPath, string className, string propertyName, object value)
        {
            GetType(assemblyPath, className).GetProperty(propertyName).SetValue(null, value, null);
        }

        private static Type GetType(string assemblyPath, string className)
        {
            // LoadFrom loads a path once and hands back the same assembly on later calls.
            return Assembly.LoadFrom(assemblyPath).GetTypes().First(t => t.Name == className);
        }
    }
}
