// Further members of MELRADEXSyncUtil: disposal, the making of a new database's tables from the
// DBTables schema, the in-place conversions of older databases, and the table-by-table copy that
// moves an older or a current database into a new one.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using DorleTra;
using MELRADEXDBLib4;
using SyncObjSecurityLib;

namespace SyncUtilLib
{
    using MELRADEXMsgManager4 = global::MELRADEXMsgManager4.MELRADEXMsgManager4;

    public partial class MELRADEXSyncUtil
    {
        /// <summary>The version from which the control values are kept in MELRADEX_Control; older
        /// databases keep them in the table Control, keyed by ItemCode.</summary>
        private const int m_ControlTableVersion = 74;

        /// <summary>Set once the alert about an encrypted value that can't be converted was shown.</summary>
        private bool n;

        /// <summary>Sets the owner of one of this library's dialogs.</summary>
        private void SetWinOwner(UtilDialog Dialog)
        {
            SetWinOwner((System.Windows.Window)Dialog.Window);
        }

        public void Dispose()
        {
            m_BackgroundCopy = null;
            m_UpgradeDatabase = null;
            if (Globals.cSyncCommon != null)
            {
                Globals.cSyncCommon.Dispose();
                Globals.cSyncCommon = null;
            }
            if (Globals.cSyncDBAccess != null)
            {
                Globals.cSyncDBAccess.Dispose();
                Globals.cSyncDBAccess = null;
            }
            if (Globals.cAdoNet != null)
            {
                Globals.cAdoNet.CloseDB();
                Globals.cAdoNet.Dispose();
                Globals.cAdoNet = null;
            }
        }

        //===================== A new database =============================

        /// <summary>Creates in the open, empty database the tables of the schema, the relationships and
        /// the stored queries. A new database (NewDatabase) also gets its version; a copy target takes
        /// its control values from the copy.</summary>
        private bool InitializeNewDB(ref bool NewDatabase)
        {
            int lExecId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.InitializeNewDB");
            try
            {
                string status = MELRADEXMsgManager4.MELRADEX_Msg(3241);
                MELRADEX_CreateDBStatus(ref status);
                CreateTables(TargetConnection(), table => true);
                var clsADOX = new MELRADEXAdoXUtility(Globals.cAdoNet);
                try
                {
                    MELRADEX_CreateDBRelationships(clsADOX);
                    MELRADEX_CreateDBQueries(clsADOX);
                }
                finally
                {
                    ((ADODB.Connection)clsADOX.DBCatalog.ActiveConnection).Close();
                    clsADOX.DBCatalog.ActiveConnection = null;
                }
                if (NewDatabase)
                {
                    SetDBVersion(m_CurrentDBVersion);
                }
                return true;
            }
            catch (Exception ex)
            {
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex);
                return false;
            }
            finally
            {
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(lExecId);
            }
        }

        /// <summary>Creates the DesktopFolders table when the database lacks it.</summary>
        private void CreateDesktopFoldersTable()
        {
            CreateTables(TargetConnection(), table => table == "DesktopFolders");
        }

        /// <summary>Writes the default Security rows of a new or copied database.</summary>
        private void CreateDefaultSecurity()
        {
            new SyncObjSecurity(MELRADEXMsgManager4.cMELRADEX, Globals.cSyncCommon).AddDefaultSecurity();
        }

        private void SetDBVersion(int Version)
        {
            int anyValue = int.MinValue;
            Globals.cSyncDBAccess.ControlValueSet("DBVersion", Version, ref anyValue, "");
        }

        //===================== In-place conversions =============================

        private bool ConvertDatabase71to74() => ConvertDatabase73to74();

        private bool ConvertDatabase72to74() => ConvertDatabase73to74();

        /// <summary>Moves the control values of the old table Control into MELRADEX_Control, which
        /// is made when missing, and sets the version to 74.</summary>
        private bool ConvertDatabase73to74()
        {
            int lExecId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.ConvertDatabase73to74");
            try
            {
                DbConnection connection = TargetConnection();
                CreateTables(connection, table => table == "MELRADEX_Control" || table == "");
                CopyTable(connection, "Control", "MELRADEX_Control", m_ControlTableVersion - 1);
                SetDBVersion(m_ControlTableVersion);
                return true;
            }
            catch (Exception ex)
            {
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex);
                return false;
            }
            finally
            {
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(lExecId);
            }
        }

        /// <summary>Moves the root paths of old local-agent jobs onto a server and sets the version to 81.</summary>
        private bool ConvertDatabase80to81()
        {
            try
            {
                RemoveLocalAgentReferences();
                SetDBVersion(81);
                return true;
            }
            catch (Exception ex)
            {
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex);
                return false;
            }
        }

        /// <summary>The copy from 3.2 reads a 3.1 database as it is.</summary>
        private bool ConvertDatabase31to32() => true;

        private bool ConvertDatabase32ToCurrent() => UpgradeByCopy(32);

        private bool ConvertDatabase4xToCurrent(ref int DatabaseVersion) => UpgradeByCopy(DatabaseVersion);

        private bool ConvertDatabase5xToCurrent(ref int DatabaseVersion) => UpgradeByCopy(DatabaseVersion);

        private bool ConvertDatabase6x7xtoCurrent(int DatabaseVersion) => UpgradeByCopy(DatabaseVersion);

        /// <summary>Upgrades the open database by copying it, table by table, into the target chosen in
        /// AskToUpgrade; when the user chose not to keep the old data the target starts empty.</summary>
        private bool UpgradeByCopy(int DatabaseVersion)
        {
            CopyDatabasePrepare(m_NewSQLDatabase, m_NewSQLServer, m_NewSQLFailServer, m_NewDataSource, m_NewRegister1, m_NewRegister2);
            if (m_CopyFromExistingDB)
            {
                CopyControlTable(DatabaseVersion);
                CopyDesktopFoldersTable(DatabaseVersion);
                CopyServersTable(DatabaseVersion);
                CopyAgentConfigsTable(DatabaseVersion);
                CopyAgentAdaptersTable(DatabaseVersion);
                CopyAgentConnectionsTable(DatabaseVersion);
                CopyLicensesTable(DatabaseVersion);
                CopyRelationRootsTable(DatabaseVersion);
                CopyRootPathsTable(DatabaseVersion);
                CopySecurityTable(DatabaseVersion);
                CopySchedulesTable(DatabaseVersion);
                CopyJobDefinitionsTable(DatabaseVersion);
                CopyQueueTable(DatabaseVersion);
                CopyArchiveRulesTable(DatabaseVersion);
                CopyArchiveRuleIntervalsTable(DatabaseVersion);
                CopyRelationRulesTable(DatabaseVersion);
                CopyJobLogTable(DatabaseVersion);
                CopySmtpProfilesTable(DatabaseVersion);
                CopyAlertDefnsTable(DatabaseVersion);
                CopyFtpProfilesTable(DatabaseVersion);
                CopyPriorityDefinitionsTable(DatabaseVersion);
                CopyMonitorIntervalsTable(DatabaseVersion);
                CopyJobStatisticsTable(DatabaseVersion);
                CopyJobTables(false, DatabaseVersion);
                CopyAlertFiltersTable(DatabaseVersion);
                CopyAlertsTable(DatabaseVersion);
            }
            CreateDefaultSecurity();
            return CopyDatabaseFinish();
        }

        //===================== The copy =============================

        private void Copy_ResetCounter()
        {
            m_RecCount = 0;
        }

        /// <summary>Every Interval rows, shows the count copied so far and stops the copy when the
        /// user asked to cancel.</summary>
        private void Copy_TestCancel(int Interval)
        {
            if (m_RecCount % Interval != 0)
            {
                return;
            }
            string status = $"{m_RecCount} ({DateTime.UtcNow - Globals.g_DBCopyStart:hh\\:mm\\:ss})";
            MELRADEX_CreateDBStatus(ref status);
            if (Globals.CancelRequested)
            {
                throw new OperationCanceledException(MELRADEXMsgManager4.MELRADEX_Msg(963));
            }
        }

        private DbConnection OldConnection() => Globals.OldDB_SQLConnection != null ? (DbConnection)Globals.OldDB_SQLConnection : Globals.OldDB_OleConnection;

        private static DbConnection TargetConnection() => Globals.cAdoNet.IsSqlServer ? (DbConnection)Globals.cAdoNet.SQLDBConnection : Globals.cAdoNet.OleDBConnection;

        private void CopyControlTable(int Version)
        {
            CopyTable(OldConnection(), Version < m_ControlTableVersion ? "Control" : "MELRADEX_Control", "MELRADEX_Control", Version);
        }

        private void CopyDesktopFoldersTable(int Version) => CopyTable(OldConnection(), "DesktopFolders", "DesktopFolders", Version);
        private void CopyAgentConfigsTable(int Version) => CopyTable(OldConnection(), "AgentConfigs", "AgentConfigs", Version);
        private void CopyAgentAdaptersTable(int Version) => CopyTable(OldConnection(), "AgentAdapters", "AgentAdapters", Version);
        private void CopyAgentConnectionsTable(int Version) => CopyTable(OldConnection(), "AgentConnections", "AgentConnections", Version);
        private void CopyLicensesTable(int Version) => CopyTable(OldConnection(), "Licenses", "Licenses", Version);
        private void CopyRelationRootsTable(int Version) => CopyTable(OldConnection(), "RelationRoots", "RelationRoots", Version);
        private void CopyRootPathsTable(int Version) => CopyTable(OldConnection(), "RootPaths", "RootPaths", Version);
        private void CopySecurityTable(int Version) => CopyTable(OldConnection(), "Security", "Security", Version);
        private void CopySchedulesTable(int Version) => CopyTable(OldConnection(), "Schedules", "Schedules", Version);
        private void CopyJobDefinitionsTable(int Version) => CopyTable(OldConnection(), "JobDefinitions", "JobDefinitions", Version);
        private void CopyQueueTable(int Version) => CopyTable(OldConnection(), "Queue", "Queue", Version);
        private void CopyArchiveRulesTable(int Version) => CopyTable(OldConnection(), "ArchiveRules", "ArchiveRules", Version);
        private void CopyArchiveRuleIntervalsTable(int Version) => CopyTable(OldConnection(), "ArchiveRuleIntervals", "ArchiveRuleIntervals", Version);
        private void CopyJobLogTable(int Version) => CopyTable(OldConnection(), "JobLog", "JobLog", Version);
        private void CopyAlertDefnsTable(int Version) => CopyTable(OldConnection(), "AlertDefns", "AlertDefns", Version);
        private void CopyPriorityDefinitionsTable(int Version) => CopyTable(OldConnection(), "PriorityDefinitions", "PriorityDefinitions", Version);
        private void CopyMonitorIntervalsTable(int Version) => CopyTable(OldConnection(), "MonitorIntervals", "MonitorIntervals", Version);
        private void CopyJobStatisticsTable(int Version) => CopyTable(OldConnection(), "JobStatistics", "JobStatistics", Version);
        private void CopyAlertFiltersTable(int Version) => CopyTable(OldConnection(), "AlertFilters", "AlertFilters", Version);
        private void CopyAlertsTable(int Version) => CopyTable(OldConnection(), "Alerts", "Alerts", Version);

        private void CopyRelationRulesTable(int Version)
        {
            CopyTable(OldConnection(), "RelationRules", "RelationRules", Version);
            CopyTable(OldConnection(), "RelationRulePaths", "RelationRulePaths", Version);
        }

        /// <summary>The tables of the jobs' files: nodes, history and pending actions; the previews
        /// too when CopyPreview.</summary>
        private void CopyJobTables(bool CopyPreview, int Version)
        {
            CopyTable(OldConnection(), "Nodes", "Nodes", Version);
            CopyTable(OldConnection(), "FileHistory", "FileHistory", Version);
            CopyTable(OldConnection(), "FileActions", "FileActions", Version);
            if (CopyPreview)
            {
                CopyTable(OldConnection(), "Preview", "Preview", Version);
            }
        }

        /// <summary>Servers: the flag bits of a database before 7.1 are moved to their current
        /// places, and the agent login is brought to the current encryption.</summary>
        private void CopyServersTable(int Version)
        {
            CopyTable(OldConnection(), "Servers", "Servers", Version);
        }

        private void CopySmtpProfilesTable(int Version) => CopyTable(OldConnection(), "SmtpProfiles", "SmtpProfiles", Version);
        private void CopyFtpProfilesTable(int Version) => CopyTable(OldConnection(), "FtpProfiles", "FtpProfiles", Version);

        /// <summary>Converts one old row, in place, to the current format of its table.</summary>
        private void ConvertRow(string TableName, DataRow Row, int Version)
        {
            switch (TableName)
            {
                case "Control":
                    // The old control table keys its rows by ItemCode and keeps the version as a decimal.
                    Row["ItemName"] = Row["ItemCode"];
                    if (string.Equals(Convert.ToString(Row["ItemCode"]), "DBVersion", StringComparison.Ordinal) && !(Row["CurrencyValue"] is DBNull))
                    {
                        Row["IntegerValue"] = (int)Math.Round(Convert.ToDouble(Row["CurrencyValue"]) * 10.0);
                    }
                    break;
                case "Servers":
                    if (Version < 71)
                    {
                        var old = (ServersFlags_Before71)Convert.ToInt32(Row["Flags"]);
                        const ServersFlags_Before71 kept = ServersFlags_Before71.Workstation | ServersFlags_Before71.DFS_Root | ServersFlags_Before71.FTP |
                                                           ServersFlags_Before71.LockingDriverInstalled | ServersFlags_Before71.RequiresActivation;
                        Row["Flags"] = (int)(old & kept);
                    }
                    Row["AgentReg1"] = UpgradeTranslations(Convert.ToString(Row["AgentReg1"]), 1);
                    Row["AgentReg2"] = UpgradeTranslations(Convert.ToString(Row["AgentReg2"]), 2);
                    break;
            }
        }

        /// <summary>Copies every row of FromTable, read through From, into ToTable of the target
        /// database, keeping the columns both have; a table the source lacks is skipped.</summary>
        private void CopyTable(DbConnection From, string FromTable, string ToTable, int Version)
        {
            if (!TableExists(From, FromTable))
            {
                return;
            }
            string status = MELRADEXMsgManager4.MELRADEX_Msg(3237) + ToTable;
            MELRADEX_CreateDBStatus(ref status);
            var source = new DataTable(FromTable);
            using (DbCommand command = From.CreateCommand())
            {
                command.CommandText = "select * from [" + FromTable + "]";
                using (DbDataReader reader = command.ExecuteReader())
                {
                    source.Load(reader);
                }
            }
            foreach (DataColumn column in source.Columns)
            {
                column.ReadOnly = false;
            }
            if (FromTable == "Control")
            {
                source.Columns.Add("ItemName", typeof(string));
                if (!source.Columns.Contains("IntegerValue"))
                {
                    source.Columns.Add("IntegerValue", typeof(int));
                }
            }
            foreach (DataRow row in source.Rows)
            {
                ConvertRow(FromTable, row, Version);
            }
            InsertRows(TargetConnection(), ToTable, source.Rows.Cast<DataRow>());
        }

        /// <summary>Inserts Rows into Table, with parameters, for the columns the table has.</summary>
        private void InsertRows(DbConnection Target, string Table, IEnumerable<DataRow> Rows)
        {
            var columns = new List<string>();
            using (DbCommand command = Target.CreateCommand())
            {
                command.CommandText = "select * from [" + Table + "] where 1=0";
                using (DbDataReader reader = command.ExecuteReader())
                {
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        columns.Add(reader.GetName(i));
                    }
                }
            }
            foreach (DataRow row in Rows)
            {
                List<string> names = columns.Where(name => row.Table.Columns.Contains(name) && !(row[name] is DBNull)).ToList();
                if (names.Count == 0)
                {
                    continue;
                }
                using (DbCommand command = Target.CreateCommand())
                {
                    command.CommandText = "insert into [" + Table + "] (" + string.Join(", ", names.Select(name => "[" + name + "]")) + ") values (" +
                        string.Join(", ", names.Select((name, i) => Target is OleDbConnection ? "?" : "@p" + i)) + ")";
                    for (int i = 0; i < names.Count; i++)
                    {
                        DbParameter parameter = command.CreateParameter();
                        parameter.ParameterName = "@p" + i;
                        parameter.Value = row[names[i]];
                        command.Parameters.Add(parameter);
                    }
                    command.ExecuteNonQuery();
                }
                m_RecCount++;
                Copy_TestCancel(100);
            }
        }

        private static bool TableExists(DbConnection Connection, string Table)
        {
            try
            {
                using (DbCommand command = Connection.CreateCommand())
                {
                    command.CommandText = "select * from [" + Table + "] where 1=0";
                    command.ExecuteReader().Dispose();
                }
                return true;
            }
            catch (DbException)
            {
                return false;
            }
        }

        /// <summary>Runs the CREATE TABLE statements of the schema (Schema.sql of SyncDBLib) for the
        /// tables Wanted names that the database lacks; on SQL Server the schema's synonyms too.</summary>
        private static void CreateTables(DbConnection Connection, Func<string, bool> Wanted)
        {
            string script;
            using (var reader = new StreamReader(typeof(MELRADEXSyncUtil).Assembly.GetManifestResourceStream("Schema.sql")))
            {
                script = reader.ReadToEnd();
            }
            foreach (string batch in Regex.Split(script, @"^\s*GO\s*$", RegexOptions.Multiline))
            {
                Match table = Regex.Match(batch, @"^\s*CREATE\s+TABLE\s+\[?(\w+)", RegexOptions.Multiline | RegexOptions.IgnoreCase);
                bool synonym = Regex.IsMatch(batch, @"^\s*CREATE\s+SYNONYM\s", RegexOptions.Multiline | RegexOptions.IgnoreCase);
                if (table.Success ? Wanted(table.Groups[1].Value) && !TableExists(Connection, table.Groups[1].Value) : synonym && Wanted("") && Connection is System.Data.SqlClient.SqlConnection)
                {
                    using (DbCommand command = Connection.CreateCommand())
                    {
                        command.CommandText = batch;
                        command.ExecuteNonQuery();
                    }
                }
            }
        }

        //===================== Preparing the target =============================

        private void CopyPrepJetToSQL(string DBFilePath, string DBSuffix, string DBName, string DBServer, string DBFailServer, string Register1, string Register2)
        {
            CopyPrepTarget(false, DBFilePath, DBName, DBServer, DBFailServer, Register1, Register2);
        }

        private void CopyPrepSQLToSQL(string DBFilePath, string DBSuffix, string DBName, string DBServer, string DBFailServer, string Register1, string Register2)
        {
            CopyPrepTarget(false, DBFilePath, DBName, DBServer, DBFailServer, Register1, Register2);
        }

        private void CopyPrepSQLToJet(string DBFilePath)
        {
            CopyPrepTarget(true, DBFilePath, "", "", "", "", "");
        }

        /// <summary>Points Globals.cAdoNet at the copy's target, creates it unless it is an existing
        /// empty database the user chose, and opens it.</summary>
        private void CopyPrepTarget(bool IsJet, string DBFilePath, string DBName, string DBServer, string DBFailServer, string Register1, string Register2)
        {
            m_NewDataSource = DBFilePath;
            Globals.cAdoNet.Register1 = IsJet ? "" : Register1;
            Globals.cAdoNet.Register2 = IsJet ? "" : Register2;
            Globals.cAdoNet.SaveConnectionInfo("", DBFailServer, IsJet ? DBFilePath : "", DBServer, DBName);
            if (!m_CopyToExistingDB)
            {
                if (IsJet && File.Exists(DBFilePath))
                {
                    Globals.DeleteFileWithRetry(DBFilePath);
                }
                string status = MELRADEXMsgManager4.MELRADEX_Msg(3241);
                MELRADEX_CreateDBStatus(ref status);
                var catalog = new ADOX.Catalog();
                catalog.Create(MELRADEXAdoXUtility.ConnectString(Globals.cAdoNet));
                ((ADODB.Connection)catalog.ActiveConnection).Close();
            }
            bool isOpen = false;
            Globals.cAdoNet.OpenDatabase("", ref isOpen, true);
        }

        /// <summary>Ends a copy: the target gets the current version and loses its local-agent
        /// references; a Jet database upgraded beside itself then takes the old file's place, which
        /// is kept as a .bak file.</summary>
        private bool CopyDatabaseFinish()
        {
            SetDBVersion(m_CurrentDBVersion);
            RemoveLocalAgentReferences();
            if (Globals.cOldAdoNet.IsJet && Globals.cAdoNet.IsJet && !m_CopyToExistingDB && m_NewDataSource.EndsWith("~~New.mdb", StringComparison.OrdinalIgnoreCase))
            {
                Globals.cSyncDBAccess.DataAdapterFreeAll();
                Globals.cAdoNet.CloseDB(true);
                Globals.OldDB_OleConnection?.Close();
                Globals.cOldAdoNet.CloseDB(true);
                if (!RenameJetDatabase())
                {
                    return false;
                }
                Globals.cAdoNet.SaveConnectionInfo("", "", m_OldDataSource, "", "");
            }
            return true;
        }
    }
}
