// Builds the parts of a new database that go through its ADOX catalog: the foreign-key
// relationships between its tables, one CreateRelationshipStart / Column / Finish at a time.
using System.Collections.Generic;
using System.Data.Common;
using MELRADEXDBLib4;

namespace SyncUtilLib
{
    internal class MELRADEXAdoXUtility
    {
        private string m_Table;
        private string m_KeyName;
        private string m_RelatedTable;
        private int m_UpdateRule;
        private int m_DeleteRule;
        private readonly List<string> m_Columns = new List<string>();
        private readonly List<string> m_RelatedColumns = new List<string>();

        /// <summary>Opens a catalog on the database the connection settings of AdoNet name.</summary>
        public MELRADEXAdoXUtility(MELRADEXAdoNet AdoNet)
        {
            var connection = new ADODB.Connection { ConnectionString = ConnectString(AdoNet) };
            connection.Open();
            DBCatalog = new ADOX.Catalog { ActiveConnection = connection };
        }

        public ADOX.Catalog DBCatalog { get; }

        /// <summary>The OLE DB connection string (SQLOLEDB or Jet) of the database AdoNet names.</summary>
        internal static string ConnectString(MELRADEXAdoNet AdoNet)
        {
            var builder = new DbConnectionStringBuilder();
            if (AdoNet.IsSqlServer)
            {
                builder["Provider"] = "SQLOLEDB";
                builder["Server"] = AdoNet.SQLServerName;
                builder["Database"] = AdoNet.SQLDBName;
                if (AdoNet.Register1.Length == 0)
                {
                    builder["Trusted_Connection"] = "Yes";
                }
                else
                {
                    builder["uid"] = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(AdoNet.Register1, 1);
                    builder["pwd"] = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(AdoNet.Register2, 2);
                }
            }
            else
            {
                builder["Provider"] = "Microsoft.Jet.OLEDB.4.0";
                builder["Data Source"] = AdoNet.JetPath;
            }
            return builder.ConnectionString;
        }

        /// <summary>Starts a foreign key KeyName on Table referring to RelatedTable; KeyType 2 is a
        /// foreign key, and a rule of 1 cascades updates or deletes.</summary>
        public void CreateRelationshipStart(ref string Table, ref string KeyName, ref int KeyType, ref string RelatedTable, ref int UpdateRule, ref int DeleteRule)
        {
            m_Table = Table;
            m_KeyName = KeyName;
            m_RelatedTable = RelatedTable;
            m_UpdateRule = UpdateRule;
            m_DeleteRule = DeleteRule;
            m_Columns.Clear();
            m_RelatedColumns.Clear();
        }

        public void CreateRelationshipColumn(ref string Column, ref string RelatedColumn)
        {
            m_Columns.Add("[" + Column + "]");
            m_RelatedColumns.Add("[" + RelatedColumn + "]");
        }

        public void CreateRelationshipFinish()
        {
            ((ADODB.Connection)DBCatalog.ActiveConnection).Execute(
                $"ALTER TABLE [{m_Table}] ADD CONSTRAINT [{m_KeyName}] FOREIGN KEY ({string.Join(", ", m_Columns)}) " +
                $"REFERENCES [{m_RelatedTable}] ({string.Join(", ", m_RelatedColumns)})" +
                (m_UpdateRule == 1 ? " ON UPDATE CASCADE" : "") + (m_DeleteRule == 1 ? " ON DELETE CASCADE" : ""));
        }
    }
}
