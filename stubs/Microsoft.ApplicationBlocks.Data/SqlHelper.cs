// Stand-in for Microsoft.ApplicationBlocks.Data.SqlHelper (not served on NuGet): the members the parts
// call, handing on to MySqlConnector. A procedure name with values in order becomes CALL name(@p0, @p1, ...).
using System;
using System.Data;
using MySqlConnector;

namespace Microsoft.ApplicationBlocks.Data
{
    public static partial class SqlHelper
    {
        public static IDataReader ExecuteReader(string connectionString, string spName, params object[] parameterValues)
        {
            var connection = Open(connectionString);
            try
            {
                return ProcedureCommand(connection, spName, parameterValues).ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                connection.Dispose();
                throw;
            }
        }

        public static IDataReader ExecuteReader(string connectionString, CommandType commandType, string commandText)
        {
            var connection = Open(connectionString);
            try
            {
                return new MySqlCommand(commandText, connection).ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                connection.Dispose();
                throw;
            }
        }

        public static object ExecuteScalar(string connectionString, string spName, params object[] parameterValues)
        {
            using (var connection = Open(connectionString))
            {
                return ProcedureCommand(connection, spName, parameterValues).ExecuteScalar();
            }
        }

        public static int ExecuteNonQuery(string connectionString, string spName, params object[] parameterValues)
        {
            using (var connection = Open(connectionString))
            {
                return ProcedureCommand(connection, spName, parameterValues).ExecuteNonQuery();
            }
        }

        public static int ExecuteNonQuery(string connectionString, CommandType commandType, string commandText)
        {
            using (var connection = Open(connectionString))
            {
                return new MySqlCommand(commandText, connection).ExecuteNonQuery();
            }
        }

        private static MySqlConnection Open(string connectionString)
        {
            var connection = new MySqlConnection(connectionString);
            connection.Open();
            return connection;
        }

        private static MySqlCommand ProcedureCommand(MySqlConnection connection, string spName, object[] parameterValues)
        {
            var values = parameterValues ?? new object[0];
            var names = new string[values.Length];
            var command = new MySqlCommand { Connection = connection };
            for (var i = 0; i < values.Length; i++)
            {
                names[i] = "@p" + i;
                command.Parameters.AddWithValue(names[i], values[i] ?? DBNull.Value);
            }
            command.CommandText = "CALL " + spName + "(" + string.Join(", ", names) + ")";
            return command;
        }
    }
}
