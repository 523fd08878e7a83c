/*
 * Drives the setup stage of a database upgrade or copy, and builds the keys and stored queries a
 * new database needs. AskToUpgrade walks the user through a chain of confirmations and records the
 * chosen target in the m_New* fields and the m_CopyFromExistingDB/m_CopyToExistingDB flags.
 * CopyDatabasePrepare reads those fields afterwards, so AskToUpgrade must run first. Both methods
 * briefly swap a fresh object into Globals.cAdoNet so the OpenDatabase form can fill it in, then
 * restore the old one. CopyDatabasePrepare keeps the source connection in Globals.cOldAdoNet and
 * leaves the new target in Globals.cAdoNet. MELRADEX_CreateDBRelationships and
 * MELRADEX_CreateDBQueries add foreign keys and stored procedures through an ADOX helper.
 */
using System;
using System.Data;
using System.Linq;
using SyncDBLib;
using SyncCommonLib;
using MELRADEXLicenseLib4;
using DorleTra;
using System.IO;
using MELRADEXEnumLib;
using MELRADEXDBLib4;
using System.Windows.Forms;
using System.Windows;

namespace SyncUtilLib
{
    using MELRADEXMsgManager4 = global::MELRADEXMsgManager4.MELRADEXMsgManager4;

    partial class MELRADEXSyncUtil
    {
        /// <summary>
        /// Returns true only when the user accepts every prompt and a usable target has been
        /// settled. Every decline, rejected target or exception returns false. With NewDatabase
        /// false, the current database itself becomes the target and only one confirmation is
        /// shown.
        /// </summary>
        bool AskToUpgrade(int UpgradeFrom, bool NewDatabase = true)
        {
            // Each routine pushes its name on entry and pops the returned id in finally, so the
            // push/pop pair stays balanced on every return path.
            int lExecID = 0;
            bool Result = false;
            try
            {
                lExecID = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SPISyncUtil.AskToUpgrade");

                // Cleared on every call so a choice from an earlier run cannot carry over. Only
                // the prompts below or an accepted empty target set it again.
                m_CopyFromExistingDB = false;

                if (NewDatabase)
                {
                    m_CopyToExistingDB = false;
                    
                    //open a new DB first
                    if (Globals.g_WPFThemes.DisplayConfirm(string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3254), MELRADEXMsgManager4.cMELRADEX.ProductName) + MELRADEXMsgManager4.MELRADEX_Msg(5615) + MELRADEXMsgManager4.MELRADEX_Msg(6242) + "\r\n\r\n" + MELRADEXMsgManager4.MELRADEX_Msg(5617)) == false)
                    {
                        return Result;
                    }
                    // The offer to copy the current data is made only when the old version is
                    // below m_CurrentDBVersion. For example, upgrading from 4 when the current
                    // version is 5 shows the prompt, but upgrading from 5 skips it and leaves the
                    // flag false.
                    if(UpgradeFrom< m_CurrentDBVersion)
                    {
                        m_CopyFromExistingDB = Globals.g_WPFThemes.DisplayConfirm(MELRADEXMsgManager4.MELRADEX_Msg(6243) + "\r\n\r\n" + MELRADEXMsgManager4.MELRADEX_Msg(6244) + MELRADEXMsgManager4.MELRADEX_Msg(6245));
                    }
                    // Accepting this prompt means the user wants to point at an existing database
                    // rather than have one created.
                    if (Globals.g_WPFThemes.DisplayConfirm(MELRADEXMsgManager4.MELRADEX_Msg(5618) + "\r\n\r\n" + MELRADEXMsgManager4.MELRADEX_Msg(6246) + MELRADEXMsgManager4.MELRADEX_Msg(6247) + MELRADEXMsgManager4.MELRADEX_Msg(6248)))
                    {
                        // Holds the application's live connection so a blank one can sit in
                        // Globals.cAdoNet while the form runs. The settings read back below come
                        // from that blank object. The original is put back right after those
                        // settings are taken.
                        MELRADEXAdoNet mycAdoNet = Globals.cAdoNet;
                        Globals.cAdoNet = new MELRADEXAdoNet(MELRADEXMsgManager4.cMELRADEX);
                        OpenDatabase frmOpenDatabase = new OpenDatabase();
                        SetWinOwner(frmOpenDatabase);
                        frmOpenDatabase.OpenExistingDB();
                        frmOpenDatabase = null;
                        // Jet and SQL targets use disjoint fields: Jet keeps only the file path,
                        // and SQL keeps server, failover partner, database and both register
                        // values. The unused fields are blanked so nothing from an earlier choice
                        // is left in them.
                        if (Globals.cAdoNet.IsJet)
                        {
                            m_NewDBFormat = "Jet";
                            m_NewDataSource = Globals.cAdoNet.JetPath;
                            m_NewSQLServer = "";
                            m_NewSQLFailServer = "";
                            m_NewSQLDatabase = "";
                            m_NewRegister1 = "";
                            m_NewRegister2 = "";
                        }
                        else
                        {
                            m_NewDBFormat = "SQL";
                            m_NewDataSource = "";
                            m_NewSQLServer = Globals.cAdoNet.SQLServerName;
                            m_NewSQLFailServer = Globals.cAdoNet.SQLFailoverPartner;
                            m_NewSQLDatabase = Globals.cAdoNet.SQLDBName;
                            m_NewRegister1 = Globals.cAdoNet.Register1;
                            m_NewRegister2 = Globals.cAdoNet.Register2;
                        }
                        MELRADEXAdoNet myNewAdoNet = Globals.cAdoNet;
                        Globals.cAdoNet = mycAdoNet;
                        // Both locations empty means the form produced no target, for example
                        // because the user cancelled it. The temporary connection is disposed and
                        // the method returns false.
                        if (string.IsNullOrEmpty(m_NewDataSource) && string.IsNullOrEmpty(m_NewSQLDatabase))
                        {
                            myNewAdoNet.Dispose(); myNewAdoNet = null;
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("No Connect String returned from form.", true, true);
                            return Result;
                        }

                        //Make sure that was an old DB was selected
                        string strError = "";
                        try
                        {
                            DataTable Tables = null;
                            bool WasOpen = false;
                            // An existing database is accepted only if it holds no tables that
                            // count. The checks differ by format: Jet ignores rows whose
                            // TABLE_SCHEMA is null, while SQL rejects any table at all.
                            if (myNewAdoNet.IsJet)
                            {
                                myNewAdoNet.Register1 = "";
                                myNewAdoNet.Register2 = "";
                                myNewAdoNet.SaveConnectionInfo(m_NewDataSource, m_NewSQLServer, m_NewSQLDatabase);
                                myNewAdoNet.OpenDatabase("", ref WasOpen, true); 
                                Tables = myNewAdoNet.OleDBConnection.GetSchema("Tables");
                                if (Tables.Rows.Count <= 0)
                                {
                                    m_CopyToExistingDB = true;
                                }
                                else
                                {
                                    //if default Jet DB is empty, then set m_CopyToExistingDB
                                    foreach (DataRow MyRow in Tables.Rows)
                                    {
                                        // The first row with a non-null TABLE_SCHEMA sets the
                                        // error text and ends the scan. A Jet file whose rows all
                                        // have a null schema still counts as empty.
                                        if (!Microsoft.VisualBasic.Information.IsDBNull(MyRow["TABLE_SCHEMA"]))
                                        {
                                            strError = MELRADEXMsgManager4.MELRADEX_Msg(5612);
                                            break;
                                        }
                                    }
                                    m_CopyToExistingDB = (strError.Length == 0);
                                }
                            }
                            else
                            {
                                myNewAdoNet.Register1 = m_NewRegister1;
                                myNewAdoNet.Register2 = m_NewRegister2;
                                myNewAdoNet.SaveConnectionInfo("", m_NewSQLFailServer, "", m_NewSQLServer, m_NewSQLDatabase);
                                myNewAdoNet.OpenDatabase("", ref WasOpen, true);
                                // For SQL, any row in the Tables schema, whatever its kind, is
                                // enough to reject the database with message 5612.
                                if(myNewAdoNet.SQLDBConnection.GetSchema("Tables").Rows.Count<=0)
                                {
                                    m_CopyToExistingDB = true;
                                }
                                else
                                {
                                    strError = MELRADEXMsgManager4.MELRADEX_Msg(5612);
                                }
                            }
                            // Writing into an empty existing database implies moving the current
                            // data into it, so the copy-from flag is forced on.
                            if (m_CopyToExistingDB)
                            {
                                m_CopyFromExistingDB = true;
                            }
                        }
                        catch (Exception Ex)
                        {
                            // An open or schema failure leaves m_CopyToExistingDB false. The alert
                            // below then shows message 5613 with the exception text attached.
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Unable to use existing database", true, true);
                            strError = MELRADEXMsgManager4.MELRADEX_Msg(5613) + MELRADEXException.MELRADEX_ExceptionMessage(Ex);
                        }
                        finally
                        {
                            // The probe connection is always released here, whether or not the
                            // target was accepted. Later steps reconnect from the m_New* fields.
                            myNewAdoNet.Dispose();
                            myNewAdoNet = null;
                        }

                        // False at this point covers both a non-empty database and a failed probe.
                        // strError carries whichever message applies.
                        if (m_CopyToExistingDB==false)
                        {
                            Globals.g_WPFThemes.DisplayAlert(strError);
                            return Result;
                        }
                    }
                    else if (m_CopyFromExistingDB)
                    {
                        // The empty true branch simply carries on. Declining this final
                        // confirmation of the copy returns false.
                        if (Globals.g_WPFThemes.DisplayConfirm(MELRADEXMsgManager4.MELRADEX_Msg(6249) + MELRADEXMsgManager4.MELRADEX_Msg(6250) + MELRADEXMsgManager4.MELRADEX_Msg(6251) + "\r\n\r\n" + MELRADEXMsgManager4.MELRADEX_Msg(957) + "\r\n\r\n" + MELRADEXMsgManager4.MELRADEX_Msg(5617)))
                        {
                        }
                        else
                        {
                            return Result;
                        }
                    }
                    else
                    {
                        // Chooses between the Jet and SQL wording of the final warning, based on
                        // whatever format m_NewDBFormat holds at this point.
                        if (m_NewDBFormat == "Jet")
                        {
                            if (Globals.g_WPFThemes.DisplayConfirm(MELRADEXMsgManager4.MELRADEX_Msg(5619) + MELRADEXMsgManager4.MELRADEX_Msg(956) + MELRADEXMsgManager4.MELRADEX_Msg(957) + string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3255), MELRADEXMsgManager4.cMELRADEX.ProductName) + "\r\n\r\n" + MELRADEXMsgManager4.MELRADEX_Msg(5617)))
                            {
                            }
                            else
                            {
                                return Result;
                            }
                        }
                        else if (Globals.g_WPFThemes.DisplayConfirm(MELRADEXMsgManager4.MELRADEX_Msg(5621) + MELRADEXMsgManager4.MELRADEX_Msg(5622) + MELRADEXMsgManager4.MELRADEX_Msg(957) + string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3255), MELRADEXMsgManager4.cMELRADEX.ProductName) + "\r\n\r\n" + MELRADEXMsgManager4.MELRADEX_Msg(5617)))
                        {
                        }
                        else
                        {
                            return Result;
                        }
                    }
                }
                else
                {
                    // With NewDatabase false, the data stays in place. Marking the target as
                    // existing keeps the creation block below from running.
                    m_CopyToExistingDB = true;
                    if (Globals.g_WPFThemes.DisplayConfirm(string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3254), MELRADEXMsgManager4.cMELRADEX.ProductName) + MELRADEXMsgManager4.MELRADEX_Msg(960) + string.Format(MELRADEXMsgManager4.MELRADEX_Msg(5623), MELRADEXMsgManager4.cMELRADEX.ProductName) + "\r\n\r\n" + MELRADEXMsgManager4.MELRADEX_Msg(959)) == false)
                    {
                        return Result;
                    }
                }

                // The user wants the current data copied but has no existing target yet, so a new
                // database is created through the form.
                if (m_CopyFromExistingDB && !m_CopyToExistingDB)
                {
                    //Create the new database and header information.
                    MELRADEXAdoNet mycAdoNet = Globals.cAdoNet;
                    // The blank connection is seeded with the current server, failover partner,
                    // file path and register values, so CreateNewDB starts from the present
                    // settings.
                    Globals.cAdoNet = new MELRADEXAdoNet(MELRADEXMsgManager4.cMELRADEX);
                    Globals.cAdoNet.Register1 = mycAdoNet.Register1;
                    Globals.cAdoNet.Register2 = mycAdoNet.Register2;
                    Globals.cAdoNet.SaveConnectionInfo("", mycAdoNet.SQLFailoverPartner, mycAdoNet.JetPath, mycAdoNet.SQLServerName, mycAdoNet.SQLDBName);
                    OpenDatabase frmOpenDatabase = new OpenDatabase();
                    SetWinOwner(frmOpenDatabase);
                    frmOpenDatabase.CreateNewDB();
                    frmOpenDatabase.Close();
                    frmOpenDatabase = null;

                    MELRADEXAdoNet myNewAdoNet = Globals.cAdoNet;
                    Globals.cAdoNet = mycAdoNet;
                    // The same empty-target check as above. If the form returned neither a Jet
                    // path nor a SQL database name, the method aborts and returns false.
                    if (string.IsNullOrEmpty(myNewAdoNet.JetPath) && string.IsNullOrEmpty(myNewAdoNet.SQLDBName))
                    {
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("No Connect String returned from form.", true, true);
                        myNewAdoNet.Dispose(); myNewAdoNet = null;
                        return Result;
                    }
                    if (myNewAdoNet.IsJet)
                    {
                        m_NewDBFormat = "Jet";
                        m_NewDataSource = myNewAdoNet.JetPath;
                        m_NewSQLServer = "";
                        m_NewSQLFailServer = "";
                        m_NewSQLDatabase = "";
                        m_NewRegister1 = "";
                        m_NewRegister2 = "";
                    }
                    else
                    {
                        m_NewDBFormat = "SQL";
                        m_NewDataSource = "";
                        m_NewSQLServer = myNewAdoNet.SQLServerName;
                        m_NewSQLFailServer = myNewAdoNet.SQLFailoverPartner;
                        m_NewSQLDatabase = myNewAdoNet.SQLDBName;
                        m_NewRegister1 = myNewAdoNet.Register1;
                        m_NewRegister2 = myNewAdoNet.Register2;
                    }
                    // The form left this connection open, so it is closed before being disposed.
                    // Only the settings copied into m_New* survive.
                    myNewAdoNet.CloseDB(true);
                    myNewAdoNet.Dispose();
                    myNewAdoNet = null;
                    // The database now exists, so later steps treat it as an existing target
                    // rather than creating another.
                    m_CopyToExistingDB = true;
                }

                Result = true;
            }
            catch (Exception Ex)
            {
                // Any unexpected exception is shown to the user as critical. Result stays false
                // and is returned after the finally block runs.
                MELRADEXMsgManager4.MELRADEX_AssertNotify(Ex, "", "", Microsoft.VisualBasic.MsgBoxStyle.Critical);
            }
            finally
            {
                // Clears the status line on the welcome form on every exit path.
                m_WelcomeForm.SetMessage("");
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(lExecID);
            }
            return Result;
        }

        /// <summary>
        /// Passes through the error description held by the shared cMELRADEX object. It reports the
        /// last error recorded there, which may come from another routine.
        /// </summary>
        public string LastErrorMessage
        {
            get
            {
                return MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_Description;
            }
        }

        /// <summary>
        /// Adds seven foreign-key relationships, each with the same call sequence:
        /// CreateRelationshipStart names the child table, key name, key type, parent table and
        /// update/delete rules; CreateRelationshipColumn pairs a child column with a parent column;
        /// CreateRelationshipFinish commits the key. The arguments are passed by ref, so every
        /// field is reassigned before each Start. Any failure is attached to the error chain and
        /// rethrown, leaving the keys already finished in place.
        /// </summary>
        private void MELRADEX_CreateDBRelationships(MELRADEXAdoXUtility clsADOX)
        {
            int lExecId = 0;
                try
                {
                lExecId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SPISyncUtil.SPI_CreateDBRelationships");
                string strTable = null;
                string strKeyName = null;
                int lKeyType = 0;
                string strRelatedTable = null;
                int lUpdateRule = 0;
                int lDeleteRule = 0;
                string strColumn = null;
                string strRelatedColumn = null;

                // Message 2137 plus the table name is posted to the welcome form before each
                // table's keys are built, so progress shows table by table.
                string strStatus = MELRADEXMsgManager4.MELRADEX_Msg(2137) + "AgentConfigs";
                MELRADEX_CreateDBStatus(ref strStatus);
                strTable = "AgentConfigs";
                strKeyName = "ServersAgentConfigs";
                lKeyType = 2;
                strRelatedTable = "Servers";
                lUpdateRule = 1;
                lDeleteRule = 1;
                clsADOX.CreateRelationshipStart(ref strTable, ref strKeyName, ref lKeyType, ref strRelatedTable, ref lUpdateRule, ref lDeleteRule);
                strColumn = "AgentId";
                strRelatedColumn = "ServerId";
                clsADOX.CreateRelationshipColumn(ref strColumn, ref strRelatedColumn);
                clsADOX.CreateRelationshipFinish();

                strStatus = MELRADEXMsgManager4.MELRADEX_Msg(2137) + "ArchiveRuleIntervals";
                MELRADEX_CreateDBStatus(ref strStatus);
                strTable = "ArchiveRuleIntervals";
                strKeyName = "ArchiveRulesArchiveRuleIntervals";
                lKeyType = 2;
                strRelatedTable = "ArchiveRules";
                lUpdateRule = 1;
                lDeleteRule = 1;
                clsADOX.CreateRelationshipStart(ref strTable, ref strKeyName, ref lKeyType, ref strRelatedTable, ref lUpdateRule, ref lDeleteRule);
                strColumn = "ArchiveRuleId";
                strRelatedColumn = "ArchiveRuleId";
                clsADOX.CreateRelationshipColumn(ref strColumn, ref strRelatedColumn);
                clsADOX.CreateRelationshipFinish();

                strStatus = MELRADEXMsgManager4.MELRADEX_Msg(2137) + "JobDefinitions";
                MELRADEX_CreateDBStatus(ref strStatus);
                strTable = "JobDefinitions";
                strKeyName = "{58229F12-ACF9-11D3-9BE8-0050DA6BFA5E}";
                lKeyType = 2;
                strRelatedTable = "RelationRoots";
                lUpdateRule = 1;
                lDeleteRule = 1;
                clsADOX.CreateRelationshipStart(ref strTable, ref strKeyName, ref lKeyType, ref strRelatedTable, ref lUpdateRule, ref lDeleteRule);
                strColumn = "RelationId";
                strRelatedColumn = "RelationId";
                clsADOX.CreateRelationshipColumn(ref strColumn, ref strRelatedColumn);
                clsADOX.CreateRelationshipFinish();


                // The second JobDefinitions key, to Schedules, posts no new status and reuses the
                // JobDefinitions line shown just above.
                strTable = "JobDefinitions";
                strKeyName = "{58229F16-ACF9-11D3-9BE8-0050DA6BFA5E}";
                lKeyType = 2;
                strRelatedTable = "Schedules";
                lUpdateRule = 1;
                lDeleteRule = 1;
                clsADOX.CreateRelationshipStart(ref strTable, ref strKeyName, ref lKeyType, ref strRelatedTable, ref lUpdateRule, ref lDeleteRule);
                strColumn = "ScheduleId";
                strRelatedColumn = "ScheduleId";
                clsADOX.CreateRelationshipColumn(ref strColumn, ref strRelatedColumn);
                clsADOX.CreateRelationshipFinish();

                strStatus = MELRADEXMsgManager4.MELRADEX_Msg(2137) + "MonitorIntervals";
                MELRADEX_CreateDBStatus(ref strStatus);
                strTable = "MonitorIntervals";
                strKeyName = "{58229F17-ACF9-11D3-9BE8-0050DA6BFA5E}";
                lKeyType = 2;
                strRelatedTable = "Schedules";
                lUpdateRule = 1;
                lDeleteRule = 1;
                clsADOX.CreateRelationshipStart(ref strTable, ref strKeyName, ref lKeyType, ref strRelatedTable, ref lUpdateRule, ref lDeleteRule);
                strColumn = "ScheduleId";
                strRelatedColumn = "ScheduleId";
                clsADOX.CreateRelationshipColumn(ref strColumn, ref strRelatedColumn);
                clsADOX.CreateRelationshipFinish();

                strStatus = MELRADEXMsgManager4.MELRADEX_Msg(2137) + "RelationRulePaths";
                MELRADEX_CreateDBStatus(ref strStatus);
                strTable = "RelationRulePaths";
                strKeyName = "{58229F13-ACF9-11D3-9BE8-0050DA6BFA5E}";
                lKeyType = 2;
                strRelatedTable = "RelationRoots";
                lUpdateRule = 1;
                lDeleteRule = 1;
                clsADOX.CreateRelationshipStart(ref strTable, ref strKeyName, ref lKeyType, ref strRelatedTable, ref lUpdateRule, ref lDeleteRule);
                strColumn = "RelationId";
                strRelatedColumn = "RelationId";
                clsADOX.CreateRelationshipColumn(ref strColumn, ref strRelatedColumn);
                clsADOX.CreateRelationshipFinish();

                strStatus = MELRADEXMsgManager4.MELRADEX_Msg(2137) + "RelationRules";
                MELRADEX_CreateDBStatus(ref strStatus);
                strTable = "RelationRules";
                strKeyName = "{58229F14-ACF9-11D3-9BE8-0050DA6BFA5E}";
                lKeyType = 2;
                strRelatedTable = "RelationRoots";
                lUpdateRule = 1;
                lDeleteRule = 1;
                clsADOX.CreateRelationshipStart(ref strTable, ref strKeyName, ref lKeyType, ref strRelatedTable, ref lUpdateRule, ref lDeleteRule);
                strColumn = "RelationId";
                strRelatedColumn = "RelationId";
                clsADOX.CreateRelationshipColumn(ref strColumn, ref strRelatedColumn);
                clsADOX.CreateRelationshipFinish();

                strStatus = MELRADEXMsgManager4.MELRADEX_Msg(2137) + "RootPaths";
                MELRADEX_CreateDBStatus(ref strStatus);
                strTable = "RootPaths";
                strKeyName = "{58229F15-ACF9-11D3-9BE8-0050DA6BFA5E}";
                lKeyType = 2;
                strRelatedTable = "RelationRoots";
                lUpdateRule = 1;
                lDeleteRule = 1;
                clsADOX.CreateRelationshipStart(ref strTable, ref strKeyName, ref lKeyType, ref strRelatedTable, ref lUpdateRule, ref lDeleteRule);
                strColumn = "RelationId";
                strRelatedColumn = "RelationId";
                clsADOX.CreateRelationshipColumn(ref strColumn, ref strRelatedColumn);
                clsADOX.CreateRelationshipFinish();
            }
            catch (Exception Ex)
            {
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(Ex, "", "");
                throw;
            }
            finally
            {
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(lExecId);
            }
        }

        /// <summary>
        /// Creates eight stored procedures in the catalog of the supplied ADOX helper. Each call
        /// passes the procedure name, the SQL text id from SureSyncSQL, and two parallel arrays of
        /// parameter names and type names, which must have matching lengths and order.
        /// SchedulesNext takes no parameters and passes null for both arrays. A failure attaches
        /// the error and rethrows, with no rollback of procedures already created.
        /// </summary>
        private void MELRADEX_CreateDBQueries(MELRADEXAdoXUtility clsADOX)
        {
            int lExecId = 0;
            ADOX.Catalog DBCatalog;
            try
            {
                lExecId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SPISyncUtil.SPI_CreateDBQueries");
                // The catalog is taken once and passed by ref to every CreateStoredProcedure call,
                // so all procedures land in the same database.
                DBCatalog = clsADOX.DBCatalog;
                var ntextLength = "NText(" + Globals.cAdoNet.get_MaxTextLengthNum(false) + ")";
                SyncCommon.SureSyncSQL sqlQuery;

                sqlQuery = SyncCommon.SureSyncSQL.DelJobLogByExecId;
                CreateStoredProcedure(ref DBCatalog, "DelJobLogByExecId", ref sqlQuery, new string[] { "paramExecId" }, new string[] { "Long" });
                sqlQuery = SyncCommon.SureSyncSQL.DelObsoleteJobStatistics_46;
                CreateStoredProcedure(ref DBCatalog, "DelObsoleteJobStatistics", ref sqlQuery, new string[] { "paramDate" }, new string[] { "Date" });

                sqlQuery = SyncCommon.SureSyncSQL.DelJobLog;
                CreateStoredProcedure(ref DBCatalog, "DelJobLog", ref sqlQuery, new string[] { "paramDate", "paramEventSeverity" }, new string[] { "Date", "Integer" });
                //DelJobLogAndUnsched
                sqlQuery = SyncCommon.SureSyncSQL.DelJobLogAndUnsched_47;
                CreateStoredProcedure(ref DBCatalog, "DelJobLogAndUnsched", ref sqlQuery, new string[] { "paramDate", "paramEventSeverity" }, new string[] { "Date", "Integer" });
                //DelJobLogForFilter
                sqlQuery = SyncCommon.SureSyncSQL.DelJobLogForFilter_48;
                CreateStoredProcedure(ref DBCatalog, "DelJobLogForFilter", ref sqlQuery, new string[] { "paramExecId", "paramEventSeverity" }, new string[] { "Long", "Integer" });

                sqlQuery = SyncCommon.SureSyncSQL.SchedulesNext_50;
                CreateStoredProcedure(ref DBCatalog, "SchedulesNext", ref sqlQuery, null, null);
                sqlQuery = SyncCommon.SureSyncSQL.JobLogSummary_53;
                CreateStoredProcedure(ref DBCatalog, "JobLogSummary", ref sqlQuery, new string[] { "JobScheduleFilter", "JobRelationFilter", "JobStartDateFilter", "JobEndDateFilter" }, new string[] { "Integer", "Integer", "Date", "Date" });
                //DelJobLogStartLines
                sqlQuery = SyncCommon.SureSyncSQL.DelJobLogStartLines;
                CreateStoredProcedure(ref DBCatalog, "DelJobLogStartLines", ref sqlQuery, new string[] { "paramDate" }, new string[] { "Date" });
            }
            catch (Exception Ex)
            {
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(Ex, "", "");
                throw;
            }
            finally
            {
                // Only this local reference is dropped. The catalog itself still belongs to
                // clsADOX.
                DBCatalog = null;
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(lExecId);
            }
        }
        /// <summary>
        /// Shows progress text on the welcome form when one exists. With no form, the call does
        /// nothing, so the creation routines can also run without a UI.
        /// </summary>
        private void MELRADEX_CreateDBStatus(ref string StatusMsg)
        {
            if (m_WelcomeForm != null)
            {
                m_WelcomeForm.WelcomeMessage = StatusMsg;
            }

        }
        /// <summary>
        /// Doubles every single quote so the text can sit inside a quoted SQL literal. For example,
        /// it's becomes it''s. Start 1 and count -1 make Replace change every occurrence, and the
        /// binary compare matches the exact character.
        /// </summary>
        private string DblQuotes(ref string SQLString)
        {
            return Microsoft.VisualBasic.Strings.Replace(SQLString, "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
        }

        /// <summary>
        /// Gets source and target connections ready for a copy. It resets the cancel flag, the
        /// counters and the start time, replaces the Tables dataset, captures the current
        /// connection as the source, and opens a separate raw connection to it. It then puts a new
        /// Globals.cAdoNet in place, lets the format-pair helper point it at the target, and
        /// initialises the new database. DBSuffix is used only when no explicit file path is given.
        /// </summary>
        private void CopyDatabasePrepare(string DBName, string DBServer, string DBFailServer, string DBFilePath, string Register1, string Register2, string DBSuffix = "~~New.mdb")
        {
            int lExecId = 0;
            try
            {

                lExecId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SPISyncUtil.CopyDatabasePrepare");
                Globals.CancelRequested = false;
                Copy_ResetCounter();
                Globals.g_DBCopyStart = DateTime.UtcNow;

                // Any dataset left from a previous copy is disposed before a new one is made, so
                // no earlier rows are mixed into this run.
                if (Globals.cSyncDBAccess.Tables != null)
                {
                    Globals.cSyncDBAccess.Tables.Dispose();
                    Globals.cSyncDBAccess.Tables = null;
                }

                Globals.cSyncDBAccess.Tables = new DBTables();

                //Copy structures
                Globals.cOldAdoNet = Globals.cAdoNet;
                // With no live connection to copy from, a non-pooled connection is built and
                // opened here so a source still exists.
                if (Globals.cOldAdoNet == null)
                {
                    Globals.cOldAdoNet = new MELRADEXAdoNet(MELRADEXMsgManager4.cMELRADEX);
                    Globals.cOldAdoNet.ConnectionPooling = false;
                    Globals.cOldAdoNet.SaveConnectionInfo("", "", "");
                    bool IsOpen = false;
                    Globals.cOldAdoNet.OpenDatabase("", ref IsOpen, true);
                }
                // A second raw connection to the source is opened from the same connection string,
                // on a provider that matches its format. This gives the copy its own source link,
                // apart from cOldAdoNet.
                if (Globals.cOldAdoNet.IsSqlServer)
                {
                    Globals.OldDB_SQLConnection = new System.Data.SqlClient.SqlConnection(Globals.cOldAdoNet.SQLDBConnection.ConnectionString);
                    Globals.OldDB_SQLConnection.Open();
                }
                else
                {
                    Globals.OldDB_OleConnection = new System.Data.OleDb.OleDbConnection(Globals.cOldAdoNet.OleDBConnection.ConnectionString);
                    Globals.OldDB_OleConnection.Open();
                }

                // The previous object stays reachable through Globals.cOldAdoNet. From here on,
                // Globals.cAdoNet means the target database.
                Globals.cAdoNet = null;
                Globals.cAdoNet = new MELRADEXAdoNet(MELRADEXMsgManager4.cMELRADEX);

                // The branch is chosen by source format (cOldAdoNet) and target format
                // (m_NewDBFormat) together. For example, a Jet source with m_NewDBFormat "SQL"
                // goes to CopyPrepJetToSQL. Only the Jet-to-Jet and Jet-to-SQL helpers receive
                // DBSuffix.
                if (Globals.cOldAdoNet.IsJet)
                {
                    if (m_NewDBFormat == "Jet")
                    {
                        // Jet_TO_Jet                        
                        CopyPrepJetToJet(DBFilePath,DBSuffix);
                    }
                    else
                    {
                        // Jet_TO_SQL
                        CopyPrepJetToSQL(DBFilePath, DBSuffix, DBName, DBServer, DBFailServer, Register1,Register2);
                    }
                }
                else if (m_NewDBFormat == "Jet")
                {
                    // SQL_TO_Jet
                    CopyPrepSQLToJet(DBFilePath);
                }
                else
                {
                    // SQL_TO_SQL
                    CopyPrepSQLToSQL(DBFilePath, DBSuffix, DBName, DBServer, DBFailServer, Register1, Register2);
                }

                // Checks for a user cancel once the target connection is ready, before any schema
                // work starts.
                Copy_TestCancel(100);
                // From here, data access through cSyncDBAccess goes to the new target connection.
                Globals.cSyncDBAccess.SetAdoNet(Globals.cAdoNet);

                //Define COPY Config
                bool IsUpgrade = false;

                // A false result records error 1003 with message 964 on the shared error object.
                if (!InitializeNewDB(ref IsUpgrade))
                {
                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(1003, MELRADEXMsgManager4.MELRADEX_Msg(964));
                }

                // Constraint checks on the dataset are turned off so tables can be filled in any
                // order without parent/child violations stopping the load.
                Globals.cSyncDBAccess.Tables.EnforceConstraints = false;
            }
            catch (Exception Ex)
            {
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(Ex, "", "");
                throw;
            }
            finally
            {
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(lExecId);
            }
        }
        /// <summary>
        /// Works out the target and backup paths for a Jet-to-Jet copy, then either creates a new
        /// empty .mdb or reuses the chosen existing file. Either way it leaves Globals.cAdoNet open
        /// on the target.
        /// </summary>
        private void CopyPrepJetToJet(string DBFilePath, string DBSuffix)
        {
            //'Jet_TO_Jet
            int lExecId = 0;
            try
            {
                lExecId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SPISyncUtil.CopyPrepJetToJet");
                m_OldDataSource = Globals.cOldAdoNet.JetPath;
                // Position of the last dot, used to swap the extension for the suffix.
                int ExtLoc = m_OldDataSource.LastIndexOf(".");
                if (string.IsNullOrEmpty(DBFilePath))
                {
                    // With no explicit path, the target sits beside the source. For example,
                    // Sync.mdb with the default suffix becomes Sync~~New.mdb.
                    m_NewDataSource = m_OldDataSource.Substring(0, ExtLoc) + DBSuffix;
                }
                else
                {
                    m_NewDataSource = DBFilePath;
                }
                if (!m_CopyToExistingDB)
                {
                    // The backup name drops the last four characters, the .mdb extension, and adds
                    // .bak. For example, Sync.mdb becomes Sync.bak.
                    m_BackupDBPath = Microsoft.VisualBasic.Strings.Left(m_OldDataSource, Microsoft.VisualBasic.Strings.Len(m_OldDataSource) - 4) + ".bak";
                    // The existing-backup prompt appears only for the default suffix. Other
                    // suffixes skip it and leave any backup file untouched here.
                    if (DBSuffix == "~~New.mdb")
                    {
                        if (System.IO.File.Exists(m_BackupDBPath))
                        {
                            //'Backup file exists... let's preserve it
                            if (!(Globals.g_WPFThemes.DisplayConfirm(MELRADEXMsgManager4.MELRADEX_Msg(5625) + m_BackupDBPath + "\r\n\r\n" + MELRADEXMsgManager4.MELRADEX_Msg(5626))))
                            {
                                // Declining to overwrite the existing backup records error 1001
                                // with message 963.
                                MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(1001, MELRADEXMsgManager4.MELRADEX_Msg(963));
                            }
                            Globals.DeleteFileWithRetry(m_BackupDBPath);
                        }
                    }
                }

                // Creating a new Jet file starts by deleting any file already at the target path,
                // so ADOX.Catalog.Create does not find one there.
                if (!m_CopyToExistingDB)
                {
                    //Create a new JET database to use
                    if (File.Exists(m_NewDataSource))
                    {
                        Globals.DeleteFileWithRetry(m_NewDataSource);
                    }

                    string strStatus = MELRADEXMsgManager4.MELRADEX_Msg(3241);
                    MELRADEX_CreateDBStatus(ref strStatus);

                    // A Jet target uses no register values, so they are cleared before the
                    // connection info is saved with the new file path.
                    Globals.cAdoNet.Register1 = "";
                    Globals.cAdoNet.Register2 = "";
                    Globals.cAdoNet.SaveConnectionInfo(m_NewDataSource, "", "");

                    ADOX.Catalog objCatalog = new ADOX.Catalog();


                    objCatalog.Create(Globals.cAdoNet.DBConnString);
                    // After the file is created, the connection string is replaced by the one
                    // ADOX's active connection reports, so the later open uses those exact
                    // settings.
                    Globals.cAdoNet.DBConnString = ((ADODB.Connection)objCatalog.ActiveConnection).ConnectionString;
                }
                else
                {
                    // For an existing target, the settings chosen in AskToUpgrade are copied onto
                    // the new connection object unchanged.
                    Globals.cAdoNet.Register1 = m_NewRegister1;
                    Globals.cAdoNet.Register2 = m_NewRegister2;
                    Globals.cAdoNet.JetPath = m_NewDataSource;
                    Globals.cAdoNet.SQLServerName = m_NewSQLServer;
                    Globals.cAdoNet.SQLFailoverPartner = m_NewSQLFailServer;
                    Globals.cAdoNet.SQLDBName = m_NewSQLDatabase;
                }

                //open either old or new mdb
                bool IsOpen = false;
                // Opens whichever file was just set up, new or existing.
                Globals.cAdoNet.OpenDatabase("", ref IsOpen, true);
            }
            catch (Exception Ex)
            {
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(Ex, "", "");
                throw;
            }
            finally
            {
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(lExecId);
            }
        }
    }
}
