// Stand-in for the ADODB COM library (ADO), which can't be had here: a Connection and a Command
// with the members SyncUtilLib calls. An OLE DB connection string is handed on to SqlClient for
// the SQL Server providers and to System.Data.OleDb for any other provider (Jet).
using System;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;

namespace ADODB
{
    public class Connection
    {
        private DbConnection m_Connection;

        public string ConnectionString { get; set; } = "";

        /// <summary>True when the provider named in the connection string is a SQL Server one.</summary>
        public bool IsSqlServer => IsSqlProvider(ConnectionString);

        public DbConnection DbConnection => m_Connection;

        public static bool IsSqlProvider(string connectionString)
        {
            var builder = new DbConnectionStringBuilder { ConnectionString = connectionString };
            string provider = builder.TryGetValue("Provider", out object value) ? Convert.ToString(value) : "";
            return provider.Length == 0 || provider.StartsWith("SQL", StringComparison.OrdinalIgnoreCase) || provider.StartsWith("MSOLEDBSQL", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>The connection string with the Provider key taken out, as SqlClient takes it.</summary>
        public static string SqlClientString(string connectionString)
        {
            var builder = new DbConnectionStringBuilder { ConnectionString = connectionString };
            builder.Remove("Provider");
            return builder.ConnectionString;
        }

        public void Open()
        {
            Close();
            m_Connection = IsSqlServer ? (DbConnection)new SqlConnection(SqlClientString(ConnectionString)) : new OleDbConnection(ConnectionString);
            m_Connection.Open();
        }

        public void Close()
        {
            m_Connection?.Dispose();
            m_Connection = null;
        }

        /// <summary>Runs a statement that returns no rows.</summary>
        public void Execute(string CommandText)
        {
            using (DbCommand command = m_Connection.CreateCommand())
            {
                command.CommandText = CommandText;
                command.ExecuteNonQuery();
            }
        }
    }

    public class Command
    {
        public string CommandText { get; set; } = "";
    }
}
