using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Evoq.Common
{
    /// <summary>
    /// Finds the implementations of a contract among the loaded assemblies: one instance of each concrete class with a
    /// parameterless constructor, kept for the life of the application.
    /// </summary>
    public static class IocUtil
    {
        private static readonly ConcurrentDictionary<Type, object[]> Instances = new ConcurrentDictionary<Type, object[]>();

        public static IEnumerable<T> GetInstanceContracts<T>()
        {
            return Instances.GetOrAdd(typeof(T), contract => AppDomain.CurrentDomain.GetAssemblies()
                .Where(a => !a.IsDynamic)
                .SelectMany(GetLoadableTypes)
                .Where(t => contract.IsAssignableFrom(t) && t.IsClass && !t.IsAbstract && t.GetConstructor(Type.EmptyTypes) != null)
                .Select(Activator.CreateInstance)
                .ToArray()).Cast<T>();
        }

        private static IEnumerable<Type> GetLoadableTypes(Assembly assembly)
        {
            try
            {
                return assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException ex)
            {
                return ex.Types.Where(t => t != null);
            }
        }
    }
}
