// Stand-in for the platform's Reflection helper (part 021): a provider object of the configured default provider, by namespace.
using DotNetNuke.Framework.Providers;

namespace DotNetNuke.Framework
{
    public partial class Reflection
    {
        public static object CreateObject(string ObjectProviderType, string ObjectNamespace, string ObjectAssemblyName)
        {
            var configuration = ProviderConfiguration.GetProviderConfiguration(ObjectProviderType);
            var typeName = ObjectNamespace + "." + configuration.DefaultProvider;
            if (!string.IsNullOrEmpty(ObjectAssemblyName))
            {
                typeName += ", " + ObjectAssemblyName;
            }
            return CreateObject(typeName, typeName);
        }
    }
}
