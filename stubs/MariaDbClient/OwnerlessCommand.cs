// Stand-in for SQL Server's command under ASP.NET's role store: a MySqlCommand whose text drops the dbo. owner, which MariaDB would read as a database.
using System.Data;
using System.Data.Common;
using MySqlConnector;

namespace MariaDbClient
{
    public sealed partial class OwnerlessCommand : DbCommand
    {
        private readonly MySqlCommand command = new MySqlCommand();

        public override string CommandText
        {
            get { return command.CommandText; }
            // Unlike SqlCommand, which keeps the text as set, a leading "dbo." in exactly that
            // case is cut, so "dbo.GetRoles" is stored and read back as "GetRoles".
            set { command.CommandText = value != null && value.StartsWith("dbo.") ? value.Substring(4) : value; }
        }

        public override int CommandTimeout
        {
            get { return command.CommandTimeout; }
            set { command.CommandTimeout = value; }
        }

        public override CommandType CommandType
        {
            get { return command.CommandType; }
            set { command.CommandType = value; }
        }

        /// <summary>
        /// Kept here and false by default, whereas SqlCommand starts with true.
        /// </summary>
        public override bool DesignTimeVisible { get; set; }

        public override UpdateRowSource UpdatedRowSource
        {
            get { return command.UpdatedRowSource; }
            set { command.UpdatedRowSource = value; }
        }

        protected override DbConnection DbConnection
        {
            get { return command.Connection; }
            set { command.Connection = (MySqlConnection)value; }
        }

        protected override DbParameterCollection DbParameterCollection
        {
            get { return command.Parameters; }
        }

        protected override DbTransaction DbTransaction
        {
            get { return command.Transaction; }
            set { command.Transaction = (MySqlTransaction)value; }
        }

        public override void Cancel()
        {
            command.Cancel();
        }

        public override int ExecuteNonQuery()
        {
            return command.ExecuteNonQuery();
        }

        public override object ExecuteScalar()
        {
            return command.ExecuteScalar();
        }

        public override void Prepare()
        {
            command.Prepare();
        }

        protected override DbParameter CreateDbParameter()
        {
            return command.CreateParameter();
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            return command.ExecuteReader(behavior);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                command.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
