// Stand-in for SQL Server Management Objects (Microsoft.SqlServer.Management.Smo and .Common): only the members
// DbSetup calls. The served SMO package takes a Microsoft.Data.SqlClient connection, while DbSetup hands over a
// System.Data.SqlClient.SqlConnection, so this small replacement runs its scripts instead: the script is split on
// GO lines and each batch is executed in turn on the caller's connection.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.SqlServer.Management.Common;

namespace Microsoft.SqlServer.Management.Common
{
    /// <summary>A connection to the server, over the caller's SqlConnection.</summary>
    public class ServerConnection
    {
        private readonly SqlConnection connection;

        public ServerConnection(SqlConnection sqlConnection)
        {
            connection = sqlConnection;
        }

        /// <summary>Runs each GO-separated batch of the script on the connection (opened when closed).</summary>
        public int ExecuteNonQuery(string sqlCommand)
        {
            if (connection.State != ConnectionState.Open) connection.Open();
            int rows = 0;
            foreach (string batch in SplitBatches(sqlCommand))
            {
                try
                {
                    using (SqlCommand cmd = new SqlCommand(batch, connection))
                    {
                        rows += cmd.ExecuteNonQuery();
                    }
                }
                catch (SqlException ex)
                {
                    throw new ExecutionFailureException("An exception occurred while executing a Transact-SQL statement or batch.", ex);
                }
            }
            return rows;
        }

        private static IEnumerable<string> SplitBatches(string script)
        {
            StringBuilder batch = new StringBuilder();
            foreach (string line in script.Replace("\r\n", "\n").Split('\n'))
            {
                if (Regex.IsMatch(line, @"^\s*GO\s*(--.*)?$", RegexOptions.IgnoreCase))
                {
                    if (batch.ToString().Trim().Length > 0) yield return batch.ToString();
                    batch.Clear();
                }
                else
                {
                    batch.AppendLine(line);
                }
            }
            if (batch.ToString().Trim().Length > 0) yield return batch.ToString();
        }
    }

    /// <summary>A batch of the script failed; the server's error is the inner exception.</summary>
    public class ExecutionFailureException : Exception
    {
        public ExecutionFailureException(string message, Exception innerException) : base(message, innerException) { }
    }
}

namespace Microsoft.SqlServer.Management.Smo
{
    /// <summary>The server reached through a ServerConnection.</summary>
    public class Server
    {
        public Server(ServerConnection serverConnection)
        {
            ConnectionContext = serverConnection;
        }

        public ServerConnection ConnectionContext { get; private set; }
    }
}
