// Stand-in for the ADOX COM library (ADO Extensions), which can't be had here: a Catalog that
// creates a database, lists its tables and adds or drops stored queries, through an
// ADODB.Connection. Create makes a SQL Server database (CREATE DATABASE through the server's
// master database); a Jet file can't be made without ADOX, so Create refuses other providers.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;

namespace ADOX
{
    public class Catalog
    {
        private ADODB.Connection m_Connection;

        public Catalog()
        {
            Views = new QueryCollection(this, "VIEW");
            Procedures = new QueryCollection(this, "PROCEDURE");
        }

        /// <summary>An ADODB.Connection, or a connection string that is opened; null releases it.</summary>
        public object ActiveConnection
        {
            get => m_Connection;
            set
            {
                if (value is string connectionString)
                {
                    m_Connection = new ADODB.Connection { ConnectionString = connectionString };
                    m_Connection.Open();
                }
                else
                {
                    m_Connection = (ADODB.Connection)value;
                }
            }
        }

        public QueryCollection Views { get; }
        public QueryCollection Procedures { get; }

        /// <summary>Creates the database the connection string names and connects to it.</summary>
        public object Create(string ConnectString)
        {
            if (!ADODB.Connection.IsSqlProvider(ConnectString))
            {
                throw new NotSupportedException("Only a SQL Server database can be created here: " + ConnectString);
            }
            var builder = new SqlConnectionStringBuilder(ADODB.Connection.SqlClientString(ConnectString));
            string database = builder.InitialCatalog;
            builder.InitialCatalog = "master";
            using (var master = new SqlConnection(builder.ConnectionString))
            using (SqlCommand command = master.CreateCommand())
            {
                master.Open();
                command.CommandText = "CREATE DATABASE [" + database.Replace("]", "]]") + "]";
                command.ExecuteNonQuery();
            }
            ActiveConnection = ConnectString;
            return m_Connection;
        }

        /// <summary>The tables, views and system tables of the database, as its schema lists them.</summary>
        public IEnumerable<Table> Tables
        {
            get
            {
                var tables = new List<Table>();
                foreach (DataRow row in m_Connection.DbConnection.GetSchema("Tables").Rows)
                {
                    string type = Convert.ToString(row["TABLE_TYPE"]);
                    tables.Add(new Table { Name = Convert.ToString(row["TABLE_NAME"]), Type = type == "BASE TABLE" ? "TABLE" : type });
                }
                return tables;
            }
        }

        internal void Execute(string sql) => m_Connection.Execute(sql);
    }

    public class Table
    {
        public string Name { get; set; }
        public string Type { get; set; }
    }

    /// <summary>The views or the procedures of a catalog: stored queries made from a command's text.</summary>
    public class QueryCollection
    {
        private readonly Catalog m_Catalog;
        private readonly string m_Kind;

        internal QueryCollection(Catalog catalog, string kind)
        {
            m_Catalog = catalog;
            m_Kind = kind;
        }

        public void Append(string Name, object Command)
        {
            m_Catalog.Execute("CREATE " + m_Kind + " [" + Name + "] AS " + ((ADODB.Command)Command).CommandText);
        }

        public void Delete(object Item)
        {
            m_Catalog.Execute("DROP " + m_Kind + " [" + Item + "]");
        }
    }
}
