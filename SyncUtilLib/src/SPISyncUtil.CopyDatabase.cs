/*
 * Creates a stored procedure or view on the active database, and copies the running database into
 * a new or an existing empty one. CreateStoredProcedure takes one of two paths. On SQL Server it
 * drops any view or procedure of the same name and runs a CREATE statement built as text. On Jet
 * it builds a PARAMETERS clause and replaces the object through the ADOX catalog. CopyDatabase
 * reopens Globals.cAdoNet from validated connection info, lets the user pick a target, and hands
 * it to CopyDatabasePrepare. A BackgroundWorker then runs while the Welcome dialog is shown
 * modally, and any error from that run is passed back through m_CopyError.
 */
#region

using System;
using System.ComponentModel;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using ADODB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using DorleTra;
using MELRADEXDBLib4;
using ZendaTec;
using QuaroTo;
using MELRADEXWPFLib;
using SyncCommonLib;
using SyncDBLib;
using SyncObjSecurityLib;
using DataRow = System.Data.DataRow;

#endregion

namespace SyncUtilLib
{
    using static global::MELRADEXMsgManager4.MELRADEXMsgManager4;

    public partial class MELRADEXSyncUtil : IDisposable
    {
        /// <summary>
        /// Builds a view or stored procedure named ProcName from SqlStatement. The ParamNames and
        /// ParamTypes arrays are changed in place: on SQL Server each name gets an "@" prefix, and
        /// on Jet each name is bracketed and a leading N is stripped from NText types. The caller
        /// sees these edits. When ParamNames is given, ParamTypes must have at least as many
        /// entries, because it is indexed by the same positions.
        /// </summary>
        private void CreateStoredProcedure(ref ADOX.Catalog DBCatalog, string ProcName, ref SyncCommon.SureSyncSQL SqlStatement, string[] ParamNames = null, string[] ParamTypes = null)
        {
            int ReturnErr = 0;

            try
            {
                // The handle returned here is released by MELRADEX_RoutinePop in the finally
                // block, so the push and pop stay paired even when an exception is rethrown.
                ReturnErr = cMELRADEX.MELRADEX_RoutinePush("SPISyncUtil.CreateStoredProcedure", -2);
                string strSQL = "";
                string strProcSQL;
                string strDef;
                string strParamName;
                object objResult;

                // Reports progress for this object before any database work is done.
                string progressMessage = MELRADEX_Msg(1875, ProcName);
                MELRADEX_CreateDBStatus(ref progressMessage);

                if (Globals.cAdoNet.IsSqlServer)
                {
                    // The comparison ignores case, so "DBO.Proc" is left as it is, while "Proc"
                    // becomes "dbo.Proc". Every later statement uses the prefixed name.
                    if (Operators.CompareString(Strings.LCase(Strings.Left(ProcName, 4)), "dbo.", false) != 0)
                    {
                        ProcName = "dbo." + ProcName;
                    }

                    // Names that already start with "@" are left alone. For example, "Start"
                    // becomes "@Start" and "@End" stays "@End".
                    if (ParamNames != null)
                    {
                        for (int j = Information.LBound(ParamNames, 1); j <= Information.UBound(ParamNames, 1); j++)
                        {
                            if (Operators.CompareString(Strings.Left(ParamNames[j], 1), "@", false) != 0)
                            {
                                ParamNames[j] = "@" + ParamNames[j];
                            }
                        }
                    }

                    
                    // GetSQL receives a copy of the now-prefixed parameter names as its value
                    // array. Array.Copy copies UBound+1 elements, which assumes a zero lower
                    // bound.
                    if (ParamNames == null)
                    {
                        object[] ParamVals = null;
                        strProcSQL = Globals.cSyncCommon.GetSQL(SqlStatement, true, ref ParamVals, Globals.cAdoNet);
                    }
                    else
                    {
                        var intLength = Information.UBound(ParamNames, 1) + 1;
                        var ParamVals = new object[intLength];
                        Array.Copy(ParamNames, ParamVals, intLength);
                        strProcSQL = Globals.cSyncCommon.GetSQL(SqlStatement, true, ref ParamVals, Globals.cAdoNet);
                    }

                    // Single quotes are doubled so the name can be placed inside the N'...' string
                    // literals in the lookup and drop statements below.
                    string strSafeName = Strings.Replace(ProcName, "'", "''");
                    // Looks up the owning user of an object with this name so that an
                    // owner-qualified copy can be dropped before the unqualified one.
                    strSQL = "Select Owner = SysUsers.Name ";
                    strSQL += "From SysObjects ";
                    strSQL += "Inner Join SysUsers on SysUsers.UId = SysObjects.UId ";
                    strSQL += "Where SysObjects.Name = N'" + strSafeName + "' ";
                    DataTable rs = new DataTable();
                    DataTable dtResult = null;
                    int intRecords = 0;
                    SqlCommand sqlCommand = null;
                    OleDbCommand oleDbCommand = null;
                    Globals.cAdoNet.FillDataTable(strSQL, ref dtResult, CommandType.Text, 600, null, null, false, rs, ref intRecords, ref sqlCommand, ref oleDbCommand, false);
                    // When an owner is found, a view and a procedure under "owner.[name]" are each
                    // dropped if present. The IsView and IsProcedure checks make sure only an
                    // object of that kind is dropped.
                    if (rs.Rows.Count > 0)
                    {
                        string strOwner = Conversions.ToString(rs.Rows[0]["Owner"]);
                        strSQL = "if exists (select * from dbo.sysobjects where id = object_id(N'" + strOwner + ".[" + strSafeName + "]') and OBJECTPROPERTY(id, N'IsView') = 1) drop view " + strOwner + ".[" + ProcName + "]";
                        objResult = null;
                        Globals.cAdoNet.ExecuteCmd(strSQL, CommandType.Text, 600, null, null, ref objResult, false);
                        strSQL = "if exists (select * from dbo.sysobjects where id = object_id(N'" + strOwner + ".[" + strSafeName + "]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) drop procedure " + strOwner + ".[" + ProcName + "]";
                        objResult = null;
                        Globals.cAdoNet.ExecuteCmd(strSQL, CommandType.Text, 600, null, null, ref objResult, false);
                    }
                    rs.Dispose();
                    rs = null;
                    // Runs the same two drop checks again without the owner prefix, so an object
                    // reached by the plain name is also removed before CREATE runs.
                    strSQL = "if exists (select * from dbo.sysobjects where id = object_id(N'" + strSafeName + "') and OBJECTPROPERTY(id, N'IsView') = 1) drop view " + ProcName;
                    objResult = null;
                    Globals.cAdoNet.ExecuteCmd(strSQL, CommandType.Text, 600, null, null, ref objResult, false);
                    strSQL = "if exists (select * from dbo.sysobjects where id = object_id(N'" + strSafeName + "') and OBJECTPROPERTY(id, N'IsProcedure') = 1) drop procedure " + ProcName;
                    objResult = null;
                    Globals.cAdoNet.ExecuteCmd(strSQL, CommandType.Text, 600, null, null, ref objResult, false);

                    // Only a parameterless statement that starts with SELECT, ignoring leading
                    // spaces and case, can become a view. A statement containing ORDER BY, in any
                    // case, is turned into a procedure instead, because the view form is not used
                    // for it.
                    if (ParamNames == null && Operators.CompareString(Strings.UCase(Strings.Left(Strings.LTrim(strProcSQL), 6)), "SELECT", false) == 0)
                    {
                        // check for "order by" which is not supported in views
                        if (Strings.InStr(1, strProcSQL, "ORDER BY", CompareMethod.Text) > 0)
                        {
                            strSQL = "CREATE PROCEDURE " + ProcName + " ";
                        }
                        else
                        {
                            strSQL = "CREATE VIEW " + ProcName + " ";
                        }
                    }
                    else
                    {
                        strSQL = "CREATE PROCEDURE " + ProcName + " ";
                    }

                    if (ParamNames != null)
                    {
                        // The array is sized from ParamTypes but filled by index over ParamNames,
                        // so the two arrays must line up position for position.
                        var strAccessParamTypes = new string[Information.UBound(ParamTypes, 1) + 1];
                        for (int k = Information.LBound(ParamNames, 1); k <= Information.UBound(ParamNames, 1); k++)
                        {
                            // The type is chosen by its first four characters in upper case. For
                            // example, "Long" maps to Int and "Date" maps to DateTime. Any length
                            // suffix is carried over only for TEXT and NTEXT.
                            string strType = Strings.UCase(Strings.Left(ParamTypes[k], 4));
                            switch (strType)
                            {
                                case "LONG":
                                    {
                                        strAccessParamTypes[k] = "Int";
                                        break;
                                    }

                                case "TEXT":
                                    {
                                        // Mid from position 5 keeps everything after "Text". For
                                        // example, "Text(50)" becomes "NVarChar(50)".
                                        strAccessParamTypes[k] = "NVarChar" + Strings.Mid(ParamTypes[k], 5);
                                        break;
                                    }

                                case "DATE":
                                    {
                                        strAccessParamTypes[k] = "DateTime";
                                        break;
                                    }

                                case "INTE":
                                    {
                                        strAccessParamTypes[k] = "SmallInt";
                                        break;
                                    }

                                case "CURR":
                                    {
                                        strAccessParamTypes[k] = "Money";
                                        break;
                                    }

                                case "DOUB":
                                    {
                                        strAccessParamTypes[k] = "Float";
                                        break;
                                    }

                                case "NTEX":
                                    {
                                        // Mid from position 6 skips the five characters of
                                        // "NText". For example, "NText(20)" becomes
                                        // "NVarChar(20)".
                                        strAccessParamTypes[k] = "NVarChar" + Strings.Mid(ParamTypes[k], 6);
                                        break;
                                    }

                                case "MEMO":
                                    {
                                        strAccessParamTypes[k] = "NText";
                                        break;
                                    }

                                case "BIT":
                                    {
                                        strAccessParamTypes[k] = "Bit";
                                        break;
                                    }
                                // An unrecognised type is logged and then passed through
                                // unchanged, so the CREATE statement is still attempted with the
                                // raw type text.
                                default:
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"Unknown datatype of {ParamTypes[k]} when creating a stored procedure. ", true);
                                    strAccessParamTypes[k] = ParamTypes[k];
                                    break;
                            }

                            // Parameters are joined with ", ", and the last one is followed by a
                            // single space before the AS clause.
                            strSQL = strSQL + ParamNames[k] + " " + strAccessParamTypes[k];
                            if (k != Information.UBound(ParamNames, 1))
                            {
                                strSQL += ", ";
                            }
                            else
                            {
                                strSQL += " ";
                            }
                        }
                    }

                    // A line break comes before and after AS, so the declarations and body below
                    // start on their own lines.
                    strSQL += "\r\nAS \r\n";

                    if (ParamNames != null)
                    {
                        for (int j = Information.LBound(ParamNames, 1); j <= Information.UBound(ParamNames, 1); j++)
                        {
                            // A parameter named with an "@T_" prefix gets a local NVarChar copy
                            // without the "T_". For example, "@T_Start" typed "NText(20)" produces
                            // "Declare @Start NVarChar(20)" and "Set @Start =
                            // Convert(NVarChar(20),@T_Start)".
                            if (Operators.CompareString(Strings.Left(ParamNames[j], 3), "@T_", false) == 0)
                            {
                                strParamName = "@" + Strings.Mid(ParamNames[j], 4);
                                strDef = "Declare " + strParamName + " NVarChar" + Strings.Mid(ParamTypes[j], 6) + " \r\n";
                                strDef = strDef + "Set " + strParamName + " = Convert(NVarChar" + Strings.Mid(ParamTypes[j], 6) + "," + ParamNames[j] + ") \r\n";
                                strSQL += strDef;
                            }
                        }
                    }

                    // The statement text from GetSQL becomes the body after the header and any
                    // declarations.
                    strSQL += strProcSQL;

                    objResult = null;
                    // The complete CREATE VIEW or CREATE PROCEDURE batch runs as one command, with
                    // the same 600 timeout used for the drop statements.
                    Globals.cAdoNet.ExecuteCmd(strSQL, CommandType.Text, 600, null, null, ref objResult, false);
                }
                else
                {
                    // On Jet the definition is stored through the ADOX catalog instead of DDL
                    // text. The ADODB command only carries the SQL text given to Views.Append or
                    // Procedures.Append.
                    ADODB.Command comSQL = new ADODB.Command();

                    if (ParamNames != null)
                    {
                        // Builds a clause such as "PARAMETERS [a] Text(50),[b] Long; " in front of
                        // the query.
                        strSQL = "PARAMETERS ";
                        for (int j = Information.LBound(ParamNames, 1); j <= Information.UBound(ParamNames, 1); j++)
                        {
                            // check for NTEXT datatype, need to strip off the n
                            if (Operators.CompareString(Strings.UCase(Strings.Left(ParamTypes[j], 5)), "NTEXT", false) == 0)
                            {
                                ParamTypes[j] = Strings.Mid(ParamTypes[j], 2);
                            }

                            ParamNames[j] = "[" + ParamNames[j] + "]";
                            strSQL = strSQL + ParamNames[j] + " " + ParamTypes[j] + ",";
                        }

                        // Removes the trailing comma left by the loop and ends the clause with ";
                        // ".
                        strSQL = Strings.Left(strSQL, Strings.Len(strSQL) - 1) + "; ";
                    }

                    
                    // GetSQL output is added after any PARAMETERS clause. When parameters exist,
                    // GetSQL receives the bracketed names.
                    if (ParamNames == null)
                    {
                        object[] ParamVals = null;
                        strSQL += Globals.cSyncCommon.GetSQL(SqlStatement, true, ref ParamVals, Globals.cAdoNet);
                    }
                    else
                    {
                        var intLength = Information.UBound(ParamNames, 1) + 1;
                        var ParamVals = new object[intLength];
                        Array.Copy(ParamNames, ParamVals, intLength);
                        strSQL += Globals.cSyncCommon.GetSQL(SqlStatement, true, ref ParamVals, Globals.cAdoNet);
                    }

                    comSQL.CommandText = strSQL;
                    // This check runs on the full text. A PARAMETERS prefix would fail the SELECT
                    // test, but the ParamNames null test already sends every parameterised
                    // statement to the procedure path.
                    if (ParamNames == null && Operators.CompareString(Strings.UCase(Strings.Left(Strings.LTrim(strSQL), 6)), "SELECT", false) == 0)
                    {
                        // View
                        try
                        {
                            // Both the view and the procedure of this name are removed first,
                            // whichever will be created. Delete throws when nothing of that name
                            // exists, which is why those errors are ignored.
                            DBCatalog.Views.Delete(ProcName);
                        }
                        catch (Exception exc)
                        {
                            // ignore
                        }

                        try
                        {
                            DBCatalog.Procedures.Delete(ProcName);
                        }
                        catch (Exception exc)
                        {
                            // ignore
                        }

                        // Clears the VB error state left by the ignored deletes before the Append
                        // call.
                        Information.Err().Clear();
                        DBCatalog.Views.Append(ProcName, comSQL);
                    }
                    else
                    {
                        // Procedure
                        try
                        {
                            DBCatalog.Views.Delete(ProcName);
                        }
                        catch (Exception exc)
                        {
                            // ignore
                        }

                        try
                        {
                            DBCatalog.Procedures.Delete(ProcName);
                        }
                        catch (Exception exc)
                        {
                            // ignore
                        }

                        Information.Err().Clear();
                        // Appends the stored command as a procedure under ProcName.
                        DBCatalog.Procedures.Append(ProcName, comSQL);
                    }

                    // Releases the local reference to the command once the catalog has taken the
                    // definition.
                    comSQL = null;
                }
            }
            catch (Exception exc)
            {
                // Adds this routine's context to the exception and rethrows it unchanged, so
                // callers still see the failure.
                MELRADEX_AssertErrAttach(exc, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEX_RoutinePop(ReturnErr);
            }
        }
        /// <summary>
        /// Copies the running database, either into a new database the user names or into an
        /// existing database that must hold no tables. Returns true only when every step finishes.
        /// Any exception is reported and turned into false. The ref connection arguments are
        /// updated with normalised values, and Options is set to CopyIsSQL when the target is SQL
        /// Server.
        /// </summary>
        public bool CopyDatabase(ref string ErrorMsg, ref string CurJetPath, ref string CurSQLServerName, ref string CurSQLFailServer, ref string CurSQLDBName, ref string Register1, ref string Register2, [Optional][DefaultParameterValue(SyncUtilOptions.None)] ref SyncUtilOptions Options)
        {
            // Copy from running database to new

            int ReturnErr = 0;
            bool retVal = false;

            try
            {
                ReturnErr = cMELRADEX.MELRADEX_RoutinePush("SPISyncUtil.CopyDatabase", -2);
                string strSQL;
                string strDataSource;
                string strSQLDataSource;
                string strSQLDBName = "";
                string strSQLFailServer = "";
                int validateValue = 0;
                bool openFlag = false;
                // Clears any error left by an earlier run so the check after the dialog only
                // reacts to this copy.
                m_CopyError = null;

                // This routine using an existing connection
                m_CopyFromExistingDB = true;

                // A non-zero result from ValidateDB stops the copy. The message text is prefixed
                // to ErrorMsg. The finally block still closes whatever Globals.cAdoNet holds at
                // this point.
                if (ValidateDB(ref ErrorMsg, ref CurJetPath, ref CurSQLServerName, ref CurSQLFailServer, ref CurSQLDBName, ref Register1, ref Register2, "", ref validateValue, PromptOptions.PromptOnError) != 0)
                {
                    ErrorMsg = MELRADEX_Msg(3621)  + ErrorMsg;
                    return retVal;
                }

                Globals.UtilDialog = 8;
                // The Welcome form is created only when none exists. The finally block clears the
                // field, so each call that gets this far starts with a new form.
                if (m_WelcomeForm == null)
                {
                    m_WelcomeForm = new Welcome();
                    SetWinOwner(m_WelcomeForm);

                }

                Globals.CancelRequested = false;
                // Any connection already open is closed and disposed before a new one is opened
                // from the validated values.
                if (Globals.cAdoNet != null)
                {
                    Globals.cAdoNet.CloseDB();
                    Globals.cAdoNet.Dispose();
                    Globals.cAdoNet = null;
                }

                Globals.cAdoNet = new MELRADEXAdoNet(cMELRADEX) {ConnectionPooling = false};
                Globals.cAdoNet.Register1 = Register1;
                Globals.cAdoNet.Register2 = Register2;
                Globals.cAdoNet.SaveConnectionInfo("", CurSQLFailServer, CurJetPath, CurSQLServerName, CurSQLDBName);
                Globals.cAdoNet.OpenDatabase("", ref openFlag, true);

                // The values read back from the opened connection replace what the caller passed,
                // so the caller keeps the resolved path, server and database names.
                CurJetPath = Globals.cAdoNet.JetPath;
                CurSQLServerName = Globals.cAdoNet.SQLServerName;
                CurSQLDBName = Globals.cAdoNet.SQLDBName;
                CurSQLFailServer = Globals.cAdoNet.SQLFailoverPartner;
                Register1 = Globals.cAdoNet.Register1;
                Register2 = Globals.cAdoNet.Register2;
                // The data-access layer is pointed at the new connection object so its queries go
                // through it.
                Globals.cSyncDBAccess.SetAdoNet(Globals.cAdoNet);
                // Confirming the prompt copies into an existing database. Declining it creates a
                // new copy whose location is chosen in the dialog below.
                if (Globals.g_WPFThemes.DisplayConfirm(MELRADEX_Msg(5611)) == true)
                {
                    // The source connection is put aside while a new, empty MELRADEXAdoNet sits in
                    // Globals.cAdoNet, so the selection dialog fills that instance. The instance
                    // is then taken as the destination, and the source is put back into the
                    // global.
                    MELRADEXAdoNet sourceDataBase = Globals.cAdoNet;
                    Globals.cAdoNet = new MELRADEXAdoNet(cMELRADEX);
                    var newCopyFrom = new OpenDatabase();
                    SetWinOwner(newCopyFrom);
                    newCopyFrom.OpenExistingDB();
                    newCopyFrom = null;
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

                    MELRADEXAdoNet destinationDataBase = Globals.cAdoNet;
                    Globals.cAdoNet = sourceDataBase;
                    // When the dialog filled in neither a Jet path nor a SQL database name,
                    // nothing was chosen, so the destination is released and the method returns
                    // false.
                    if (Strings.Len(m_NewDataSource) == 0 && Strings.Len(m_NewSQLDatabase) == 0)
                    {
                        destinationDataBase.Dispose();
                        destinationDataBase = null;
                        cMELRADEX.cMELRADEXLog.InsertMsg("No Connect String returned from form.", true);
                        return retVal;
                    }

                    string msg = string.Empty;
                    // Stays false unless the emptiness check below shows the destination can be
                    // used.
                    m_CopyToExistingDB = false;
                    try
                    {
                        if (destinationDataBase.IsJet)
                        {
                            // Save connect info for the local db
                            destinationDataBase.Register1 = "";
                            destinationDataBase.Register2 = "";
                            destinationDataBase.SaveConnectionInfo(m_NewDataSource);
                            openFlag = false;
                            destinationDataBase.OpenDatabase("", ref openFlag, true);
                            // A Jet target counts as usable when it has no tables. A target with
                            // tables also counts as usable unless some schema row has a non-null
                            // TABLE_SCHEMA, in which case the copy is refused with a message.
                            DataTable rs = destinationDataBase.OleDBConnection.GetSchema("Tables");
                            if (rs.Rows.Count > 0)
                            {
                                m_CopyToExistingDB = true;
                                foreach (DataRow row  in rs.Rows)
                                {
                                    if (!Information.IsDBNull(row["TABLE_SCHEMA"]))
                                    {
                                        m_CopyToExistingDB = false;
                                        msg = MELRADEX_Msg(5612);
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                m_CopyToExistingDB = true;
                            }
                        }
                        else
                        {
                            // Save connect info for the local db
                            Options = SyncUtilOptions.CopyIsSQL;
                            destinationDataBase.Register1 = m_NewRegister1;
                            destinationDataBase.Register2 = m_NewRegister2;
                            destinationDataBase.SaveConnectionInfo("", m_NewSQLFailServer, "", m_NewSQLServer, m_NewSQLDatabase);
                            openFlag = false;
                            destinationDataBase.OpenDatabase("", ref openFlag, true);
                            DataTable rs = destinationDataBase.SQLDBConnection.GetSchema("Tables");
                            // Any table in a SQL Server target blocks the copy. m_CopyToExistingDB
                            // is set to true only in the empty case.
                            if (rs.Rows.Count > 0)
                            {
                                msg = MELRADEX_Msg(5612);
                            }
                            else
                            {
                                m_CopyToExistingDB = true;
                            }
                        }
                    }
                    catch (Exception exc)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg("Unable to use existing database", true);
                        msg = MELRADEX_Msg(5613) + MELRADEXException.MELRADEX_ExceptionMessage(exc);
                    }
                    finally
                    {
                        // The destination connection was only used for the check and is disposed
                        // on every path. CopyDatabasePrepare receives the saved connection fields
                        // instead.
                        destinationDataBase.Dispose();
                        destinationDataBase = null;
                    }
                    // Refusals and failures both end here: the user sees the gathered message and
                    // the method returns false.
                    if (m_CopyToExistingDB == false)
                    {
                        Globals.g_WPFThemes.DisplayAlert(msg);
                        return retVal;
                    }
                    // Prepares the copy into the chosen existing database, passing "~~New.mdb" as
                    // the final argument.
                    CopyDatabasePrepare(m_NewSQLDatabase, m_NewSQLServer, m_NewSQLFailServer, m_NewDataSource, m_NewRegister1, m_NewRegister2, "~~New.mdb");
                }
                else
                {
                    string strUserName;
                    string strPassWord;
                    // Proposes a default name for a new copy, which the user can change in
                    // ChooseType below.
                    if (Globals.cAdoNet.IsJet)
                    {

                        // CopyTo
                        m_NewDBFormat = "Jet";
                        strDataSource = Globals.cAdoNet.JetPath;
                        // Drops the last four characters of the path and adds "_Copy.mdb". For
                        // example, "C:\Data\Sales.mdb" becomes "C:\Data\Sales_Copy.mdb".
                        strDataSource = Strings.Left(strDataSource, Strings.Len(strDataSource) - 4) + "_Copy.mdb";
                        strSQLDataSource = "";
                        strSQLFailServer = "";
                        strSQLDBName = "";

                    }
                    else
                    {
                        m_NewDBFormat = "SQL";
                        // The default SQL Server database name is the current name with "_copy"
                        // added. The server and failover partner are kept.
                        strSQLDBName = Globals.cAdoNet.SQLDBName;
                        strSQLDBName += "_copy";
                        strSQLDataSource = Globals.cAdoNet.SQLServerName;
                        strSQLFailServer = Globals.cAdoNet.SQLFailoverPartner;

                        var rs = new DataTable();
                        // Reads the files in group 1 of the current database to build a default
                        // data file path for the copy.
                        strSQL = "SELECT Name, Filename FROM sysfiles WHERE GroupId=1";
                        DataTable dtResult = null;
                        int intRecords = 0;
                        SqlCommand sqlCommand = null;
                        OleDbCommand oleDbCommand = null;
                        Globals.cAdoNet.FillDataTable(strSQL, ref dtResult, CommandType.Text, 600, null, null, false, rs, ref intRecords, ref sqlCommand, ref oleDbCommand, false);
                        if (rs.Rows.Count > 0)
                        {
                            // 'make _copy for the default data filename
                            strDataSource = Conversions.ToString(rs.Rows[0]["FileName"]).Trim();
                            int lastIndex = Strings.InStrRev(strDataSource, ".", -1, CompareMethod.Text);
                            // Cuts at the last dot and adds "_copy.mdf". For example,
                            // "D:\Sql\Sales.mdf" becomes "D:\Sql\Sales_copy.mdf".
                            strDataSource = Strings.Mid(strDataSource, 1, lastIndex - 1) + "_copy.mdf";
                        }
                        else
                        {
                            // 'No existing database, create a data path
                            strDataSource = cMELRADEX.SharedDataFolderForProductVersion + cMELRADEX.ProductName + ".mdf";
                        }

                        rs.Dispose();
                        rs = null;
                    }

                    var newCopyTo = new OpenDatabase();
                    SetWinOwner(newCopyTo);
                    strUserName = "";
                    strPassWord = "";
                    // The dialog may change the format, names, path and credentials through the
                    // ref arguments.
                    newCopyTo.ChooseType(ref m_NewDBFormat, ref strSQLDBName, ref strSQLDataSource, ref strDataSource, ref strUserName, ref strPassWord, ref strSQLFailServer);
                    newCopyTo = null;
                    // An empty format after the dialog means no target was chosen, so the method
                    // returns false.
                    if (Strings.Len(m_NewDBFormat) == 0)
                    {
                        return retVal;
                    }

                    if (Operators.CompareString(m_NewDBFormat, "Jet", false) == 0)
                    {
                        // CopyTo
                        CopyDatabasePrepare("", "", "", strDataSource, "", "", "_Copy.mdb");
                    }
                    else
                    {
                        // CopyTo
                        Options = SyncUtilOptions.CopyIsSQL;
                        // For a SQL Server target, the user name and password from the dialog go
                        // in the same argument positions that the existing-database branch uses
                        // for the Register values.
                        CopyDatabasePrepare(strSQLDBName, strSQLDataSource, strSQLFailServer, strDataSource, strUserName, strPassWord, "_Old.mdf");
                    }
                }

                // The worker is started before the modal Welcome dialog opens. Once the dialog
                // returns, m_CopyError tells whether the background copy failed.
                m_BackgroundCopy = new BackgroundWorker();
                m_BackgroundCopy.RunWorkerAsync();

                m_WelcomeForm.ShowDialog();
                // A stored copy error is wrapped with a message and thrown, so the outer catch
                // turns it into a false result.
                if (m_CopyError != null)
                {
                    throw new ApplicationException(MELRADEX_Msg(5614), m_CopyError);
                }

                // Connection values are read from Globals.cAdoNet as it stands after the dialog
                // and returned through the caller's ref arguments.
                CurJetPath = Globals.cAdoNet.JetPath;
                CurSQLServerName = Globals.cAdoNet.SQLServerName;
                CurSQLDBName = Globals.cAdoNet.SQLDBName;
                Register1 = Globals.cAdoNet.Register1;
                Register2 = Globals.cAdoNet.Register2;

                // Write connect info
                Globals.cAdoNet.WriteConnectionInfo();

                // Set lockfolder for the new database
                if (Globals.cAdoNet.IsSqlServer)
                {
                    // On SQL Server the lock folder is chosen through the GetLockPath dialog and
                    // saved through the data-access layer.
                    var setLockPath = new GetLockPath();
                    SetWinOwner(setLockPath);
                    setLockPath.GetLockFolder(Globals.cSyncDBAccess);
                    setLockPath = null;
                }
                else
                {
                    string strControlErr = "";
                    // On Jet the lock folder is the directory of the database file, taken from its
                    // UNC form, and it is stored as the "LockFolder" control value.
                    Globals.cSyncDBAccess.ControlValueSet("LockFolder", cMELRADEX.MELRADEX_GetDirFromPath(cMELRADEX.MELRADEX_UNCPath(Globals.cAdoNet.JetPath)), ref strControlErr, "");
                }

                // Success is set only after the copy, the connection write and the lock folder
                // step have all finished, so any exception before this leaves the result false.
                retVal = true;
                return retVal;
            }
            catch (Exception exc)
            {
                // The exception is reported but not rethrown. Execution reaches the return at the
                // end with retVal still false.
                Globals.AssertDebugNotify(exc);
            }
            finally
            {
                // On any failure, including the early returns, the file at m_NewDataSource is
                // deleted, but only when the current connection has a SQL database name and an old
                // connection object still exists.
                if (retVal == false)
                {
                    // Copy didn't succeed, delete the new db if Sql Server, User would not see the database in the Enterprise Manager when checking the name
                    if (Globals.cAdoNet != null && Strings.Len(Globals.cAdoNet.SQLDBName) > 0)
                    {
                        if (Globals.cOldAdoNet != null)
                        {
                            Globals.DeleteFileWithRetry(m_NewDataSource);
                        }
                    }
                }

                // Closes and disposes any connections to the old database held in globals, whether
                // or not the copy worked.
                if (Globals.OldDB_OleConnection != null)
                {
                    if (Globals.OldDB_OleConnection.State == ConnectionState.Open)
                    {
                        Globals.OldDB_OleConnection.Close();
                    }

                    Globals.OldDB_OleConnection.Dispose();
                    Globals.OldDB_OleConnection = null;
                }

                if (Globals.OldDB_SQLConnection != null)
                {
                    if (Globals.OldDB_SQLConnection.State == ConnectionState.Open)
                    {
                        Globals.OldDB_SQLConnection.Close();
                    }

                    Globals.OldDB_SQLConnection.Dispose();
                    Globals.OldDB_SQLConnection = null;
                }

                if (Globals.cOldAdoNet != null)
                {
                    Globals.cOldAdoNet.CloseDB();
                    Globals.cOldAdoNet.Dispose();
                    Globals.cOldAdoNet = null;
                }

                // Globals.cAdoNet is freed on every exit, success included, so it is null when
                // this method returns. The data adapters are freed before the connection is
                // closed.
                if (Globals.cAdoNet != null)
                {
                    Globals.cSyncDBAccess.DataAdapterFreeAll();
                    Globals.cAdoNet.CloseDB();
                    Globals.cAdoNet.Dispose();
                    Globals.cAdoNet = null;
                }

                // Clearing the form lets the next call create a new Welcome dialog. RoutinePop
                // then releases the handle from the push at the start.
                m_WelcomeForm = null;
                cMELRADEX.MELRADEX_RoutinePop(ReturnErr);
            }

            // Reached only after the catch block, so the value returned here is always false.
            return retVal;
        }
    }
}
