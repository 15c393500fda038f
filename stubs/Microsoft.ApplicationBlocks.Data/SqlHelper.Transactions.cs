// Stand-in for SqlHelper (part 021): text commands inside a caller's transaction, on whatever connection the transaction holds.
using System.Data;

namespace Microsoft.ApplicationBlocks.Data
{
    public static partial class SqlHelper
    {
        public static int ExecuteNonQuery(IDbTransaction transaction, CommandType commandType, string commandText, params IDataParameter[] commandParameters)
        {
            return TransactionCommand(transaction, commandType, commandText, commandParameters).ExecuteNonQuery();
        }

        public static DataSet ExecuteDataset(IDbTransaction transaction, CommandType commandType, string commandText)
        {
            var dataSet = new DataSet();
            var table = new DataTable();
            // Only the first result set is loaded, into one table, whereas SqlHelper fills the
            // data set with a table for each result set.
            using (var reader = TransactionCommand(transaction, commandType, commandText, null).ExecuteReader())
            {
                table.Load(reader);
            }
            dataSet.Tables.Add(table);
            return dataSet;
        }

        private static IDbCommand TransactionCommand(IDbTransaction transaction, CommandType commandType, string commandText, IDataParameter[] commandParameters)
        {
            var command = transaction.Connection.CreateCommand();
            command.Transaction = transaction;
            command.CommandType = commandType;
            command.CommandText = commandText;
            if (commandParameters != null)
            {
                foreach (var parameter in commandParameters)
                {
                    command.Parameters.Add(parameter);
                }
            }
            return command;
        }
    }
}
