// Stand-in for the platform's data provider: stored procedures go to MariaDB through the SqlHelper stand-in;
// the platform's own tables are read and written with parameterised SQL (@p0, @p1, ...).
using System;
using System.Collections.Generic;
using System.Data;
using DotNetNuke.Common.Utilities;
using Microsoft.ApplicationBlocks.Data;
using MySqlConnector;

namespace DotNetNuke.Data
{
    public partial class DataProvider
    {
        private static readonly DataProvider instance = new DataProvider();

        public static DataProvider Instance()
        {
            return instance;
        }

        public virtual string ConnectionString
        {
            get { return Config.GetConnectionString(); }
        }

        /// <summary>
        /// Fixed empty here, while the platform takes the owner from its data provider settings, so
        /// procedure names and the {databaseOwner} token in scripts get no prefix.
        /// </summary>
        public virtual string DatabaseOwner
        {
            get { return ""; }
        }

        /// <summary>
        /// Also fixed empty, unlike the platform, which reads the object qualifier from its data
        /// provider settings, so table and procedure names are used as written.
        /// </summary>
        public virtual string ObjectQualifier
        {
            get { return ""; }
        }

        public virtual IDataReader ExecuteReader(string procedureName, params object[] commandParameters)
        {
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + procedureName, commandParameters);
        }

        public virtual object ExecuteScalar(string procedureName, params object[] commandParameters)
        {
            return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner + ObjectQualifier + procedureName, commandParameters);
        }

        public virtual T ExecuteScalar<T>(string procedureName, params object[] commandParameters)
        {
            var value = ExecuteScalar(procedureName, commandParameters);
            if (value == null || value == DBNull.Value)
            {
                return default(T);
            }
            return (T)Convert.ChangeType(value, Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T));
        }

        public virtual void ExecuteNonQuery(string procedureName, params object[] commandParameters)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + procedureName, commandParameters);
        }

        public virtual IDataReader ExecuteSQL(string sql)
        {
            return SqlHelper.ExecuteReader(ConnectionString, CommandType.Text, ReplaceTokens(sql));
        }

        public virtual object GetNull(object field)
        {
            return DotNetNuke.Common.Utilities.Null.GetNull(field, DBNull.Value);
        }

        private string ReplaceTokens(string sql)
        {
            return sql.Replace("{databaseOwner}", DatabaseOwner).Replace("{objectQualifier}", ObjectQualifier);
        }

        // The stand-in's own queries: plain SQL text with values as @p0, @p1, ...
        internal IDataReader Query(string sql, params object[] values)
        {
            var connection = new MySqlConnection(ConnectionString);
            connection.Open();
            try
            {
                return Command(connection, sql, values).ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                connection.Dispose();
                throw;
            }
        }

        internal object QueryScalar(string sql, params object[] values)
        {
            using (var connection = new MySqlConnection(ConnectionString))
            {
                connection.Open();
                return Command(connection, sql, values).ExecuteScalar();
            }
        }

        internal int Execute(string sql, params object[] values)
        {
            using (var connection = new MySqlConnection(ConnectionString))
            {
                connection.Open();
                var command = Command(connection, sql, values);
                var count = command.ExecuteNonQuery();
                return command.LastInsertedId > 0 ? (int)command.LastInsertedId : count;
            }
        }

        private static MySqlCommand Command(MySqlConnection connection, string sql, object[] values)
        {
            var command = new MySqlCommand(sql, connection);
            for (var i = 0; i < values.Length; i++)
            {
                command.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            }
            return command;
        }
    }
}
