/*
 * Static helpers open a new MariaDB connection for each call and bind the values in order as @p0,
 * @p1 and so on. Each helper runs one statement and disposes the connection afterwards. Scalar
 * gives the first column of the first row, Execute gives the affected row count, and Rows reads
 * every row into a dictionary.
 */
using System;
using System.Collections.Generic;
using MySqlConnector;

namespace TestSupport
{
    /// <summary>Looks into the running site's MariaDB database (dnn on 127.0.0.1:$DB_PORT) with parameterised SQL (@p0, @p1, ...).</summary>
    public static class SiteDatabase
    {
        public static string ConnectionString
        {
            // DB_PORT overrides the default port 3307. With Allow User Variables, MySqlConnector
            // accepts @names in the SQL that aren't bound parameters.
            get { return "Server=127.0.0.1;Port=" + (Environment.GetEnvironmentVariable("DB_PORT") ?? "3307") + ";Database=dnn;Uid=dnn;Pwd=dnn;Allow User Variables=true"; }
        }

        public static object Scalar(string sql, params object[] values)
        {
            using (var connection = Open())
            {
                var result = Command(connection, sql, values).ExecuteScalar();
                // ExecuteScalar gives null when there are no rows and DBNull for a SQL NULL, and
                // both reach the caller as null.
                return result == DBNull.Value ? null : result;
            }
        }

        public static int Execute(string sql, params object[] values)
        {
            using (var connection = Open())
            {
                return Command(connection, sql, values).ExecuteNonQuery();
            }
        }

        /// <summary>The rows of a query, each as column name to value.</summary>
        public static List<Dictionary<string, object>> Rows(string sql, params object[] values)
        {
            var rows = new List<Dictionary<string, object>>();
            using (var connection = Open())
            using (var reader = Command(connection, sql, values).ExecuteReader())
            {
                while (reader.Read())
                {
                    // Ignoring case lets row["username"] read the Username column.
                    var row = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    // Two result columns with the same name share one key, and the later column
                    // wins.
                    for (var i = 0; i < reader.FieldCount; i++) row[reader.GetName(i)] = reader.IsDBNull(i) ? null : reader.GetValue(i);
                    rows.Add(row);
                }
            }
            return rows;
        }

        private static MySqlConnection Open()
        {
            var connection = new MySqlConnection(ConnectionString);
            connection.Open();
            return connection;
        }

        private static MySqlCommand Command(MySqlConnection connection, string sql, object[] values)
        {
            var command = new MySqlCommand(sql, connection);
            // A null value is sent as DBNull, so SQL sees NULL. values[0] binds to @p0, values[1]
            // to @p1.
            for (var i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            return command;
        }
    }
}
