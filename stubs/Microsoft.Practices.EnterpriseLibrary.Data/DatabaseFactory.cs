// Stand-in for the Enterprise Library data block's DatabaseFactory: connectionStrings[name] on MySqlConnector.
using System.Configuration;
using MySqlConnector;

namespace Microsoft.Practices.EnterpriseLibrary.Data
{
    public static partial class DatabaseFactory
    {
        public static Database CreateDatabase(string name)
        {
            var settings = ConfigurationManager.ConnectionStrings[name];
            if (settings == null)
            {
                throw new ConfigurationErrorsException("The connection string \"" + name + "\" is not configured.");
            }
            // providerName is ignored; Enterprise Library picks the Database type from it.
            return new GenericDatabase(settings.ConnectionString, MySqlConnectorFactory.Instance);
        }
    }
}
