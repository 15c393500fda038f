// Stand-in for SQL Server's client factory under ASP.NET's role store: MySqlConnector's connections and parameters, commands without the dbo. owner.
using System.Data.Common;
using MySqlConnector;

namespace MariaDbClient
{
    public sealed partial class MariaDbClientFactory : DbProviderFactory
    {
        public static readonly MariaDbClientFactory Instance = new MariaDbClientFactory();

        public override DbConnection CreateConnection()
        {
            return new MySqlConnection();
        }

        public override DbCommand CreateCommand()
        {
            return new OwnerlessCommand();
        }

        public override DbParameter CreateParameter()
        {
            return new MySqlParameter();
        }
    }
}
