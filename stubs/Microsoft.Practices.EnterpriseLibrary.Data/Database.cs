// Stand-in for the Enterprise Library data block's Database: a connection string and a provider factory.
using System.Data;
using System.Data.Common;

namespace Microsoft.Practices.EnterpriseLibrary.Data
{
    public abstract partial class Database
    {
        private readonly DbProviderFactory dbProviderFactory;

        protected Database(string connectionString, DbProviderFactory dbProviderFactory)
        {
            ConnectionString = connectionString;
            this.dbProviderFactory = dbProviderFactory;
        }

        public string ConnectionString { get; private set; }

        public DbConnection CreateConnection()
        {
            var connection = dbProviderFactory.CreateConnection();
            connection.ConnectionString = ConnectionString;
            return connection;
        }

        /// <summary>The reader closes its connection when it is closed.</summary>
        public IDataReader ExecuteReader(CommandType commandType, string commandText)
        {
            var connection = CreateConnection();
            try
            {
                connection.Open();
                return Command(connection, commandType, commandText).ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                connection.Dispose();
                throw;
            }
        }

        public int ExecuteNonQuery(CommandType commandType, string commandText)
        {
            using (var connection = CreateConnection())
            {
                connection.Open();
                return Command(connection, commandType, commandText).ExecuteNonQuery();
            }
        }

        private static DbCommand Command(DbConnection connection, CommandType commandType, string commandText)
        {
            var command = connection.CreateCommand();
            command.CommandType = commandType;
            command.CommandText = commandText;
            return command;
        }
    }
}
