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
            using (var connection = Open(connectionString))
            {
                return Buffered(ProcedureCommand(connection, spName, parameterValues));
            }
        }

        public static IDataReader ExecuteReader(string connectionString, CommandType commandType, string commandText)
        {
            using (var connection = Open(connectionString))
            {
                return Buffered(new MySqlCommand(commandText, connection));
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

        // The rows of every result set, read at once: the connection goes back to the pool before the reader is
        // handed on, so readers that the caller binds and never closes hold no connection.
        private static IDataReader Buffered(MySqlCommand command)
        {
            var data = new DataSet();
            new MySqlDataAdapter(command).Fill(data);
            if (data.Tables.Count == 0)
            {
                data.Tables.Add();
            }
            return data.CreateDataReader();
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
