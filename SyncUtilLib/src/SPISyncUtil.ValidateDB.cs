/*
 * Opens and checks the sync program's database, then leaves only the chosen connection settings
 * behind. ValidateDB rebuilds the shared Globals objects (cAdoNet, cSyncDBAccess, cSyncCommon)
 * from the caller's connection values. It then loops: it opens the database, showing dialogs when
 * allowed. It probes for a RelationRoots table, builds empty databases and calls
 * IsValidDatabaseVersion. That method reads the stored version and may convert or upgrade it. Each
 * failed pass raises the prompt level and bit 0x10 of the options, so the next pass asks the user
 * for another database. The finally block writes back or clears the ref strings, disposes cAdoNet
 * and restores NoUserInterface.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ADODB;
using ADOX;
using BackgroundWorker = System.ComponentModel.BackgroundWorker;
using File = System.IO.File;
using DorleTra;
using System.Runtime.InteropServices;
using static DorleTra.MELRADEXCommon;

namespace SyncUtilLib
{
	using MELRADEXMsgManager4 = global::MELRADEXMsgManager4.MELRADEXMsgManager4;

	public partial class MELRADEXSyncUtil : IDisposable
	{
		/// <summary>
		/// Returns true when the open database's version is at least 31, is current, or was
		/// converted or upgraded. It sets m_NewDBFormat to "Jet" or "SQL" for any version of 31 or
		/// more. It returns false after showing an alert, and also returns false when any exception
		/// reaches the outer handler.
		/// </summary>
		private bool IsValidDatabaseVersion()
		{
			int dbVersion = 0;
			checked
			{
				try
				{
					bool wasOpen = false;
					Globals.cAdoNet.OpenDatabase("", ref wasOpen, true);
					try
					{
						// Reads the version as a whole number first, with 0 as the default. A zero
						// result, whether stored or from an exception, falls through to the
						// fallback reads.
						dbVersion = Globals.cSyncDBAccess.ControlValueGet("DBVersion", 0);
						if (dbVersion == 0)
						{
							// The fallback reads the version as a decimal and scales it by ten, so
							// a stored 7.4 becomes 74. Inside the checked block, a value too large
							// for int throws and is swallowed, which leaves dbVersion at 0.
							dbVersion = (int)Math.Round(Globals.cSyncDBAccess.ControlValueGet("DBVersion", 1.0) * 10.0);
						}
					}
					catch (Exception ex)
					{
						ProjectData.SetProjectError(ex);
						ProjectData.ClearProjectError();
					}
					if (dbVersion == 0)
					{
						try
						{
							DataTable dataTable = new DataTable();
							DataTable filledTable = null;
							int rowCount = 0;
							SqlCommand sqlCommand = null;
							OleDbCommand oleDbCommand = null;
							// The last fallback queries the Control table's CurrencyValue
							// directly. If no row matches, dbVersion stays 0 and the method ends
							// at the version alert below.
							Globals.cAdoNet.FillDataTable("Select CurrencyValue from Control Where ItemCode='DBVersion'", ref filledTable, CommandType.Text, 600, null, null, false, dataTable, ref rowCount, ref sqlCommand, ref oleDbCommand, false);
							if (dataTable.Rows.Count > 0)
							{
								dbVersion = (int)Math.Round(Conversions.ToDouble(dataTable.Rows[0]["CurrencyValue"]) * 10.0);
							}
							dataTable.Dispose();
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							ProjectData.ClearProjectError();
						}
					}
					bool result;
					// Versions below 31 skip all conversion and go straight to the alert and a
					// false result.
					if (dbVersion >= 31)
					{
						if (Globals.cAdoNet.IsJet)
						{
							m_NewDBFormat = "Jet";
						}
						else
						{
							m_NewDBFormat = "SQL";
						}
						result = true;
						// A database already at or past m_CurrentDBVersion needs no work.
						if (dbVersion >= m_CurrentDBVersion)
						{
							return result;
						}
						bool readyToUpgrade;
						// Versions 71 to 73 are first converted to 74. A successful conversion
						// still goes on to the upgrade prompt below, and a failed one ends in the
						// alert.
						if (dbVersion == 73)
						{
							readyToUpgrade = ConvertDatabase73to74();
						}
						else if (dbVersion == 72)
						{
							readyToUpgrade = ConvertDatabase72to74();
						}
						else if (dbVersion == 71)
						{
							readyToUpgrade = ConvertDatabase71to74();
						}
						else if (dbVersion == 80)
						{
							// Version 80 goes through its own conversion, which returns true on
							// success without asking the user or running the background upgrade.
							if (ConvertDatabase80to81())
							{
								return result;
							}
							readyToUpgrade = false;
						}
						else
						{
							readyToUpgrade = true;
						}
						// Any other version from 31 up to the current one skips conversion and
						// goes straight to the upgrade prompt.
						if (readyToUpgrade)
						{
							// Without a user interface the method returns true and no upgrade is
							// run. If AskToUpgrade returns false, control falls through to the
							// alert and the result is false.
							if (MELRADEXMsgManager4.cMELRADEX.NoUserInterface)
							{
								return result;
							}
							Globals.UtilDialog = 6;
							if (m_WelcomeForm == null)
							{
								m_WelcomeForm = new Welcome();
								SetWinOwner(m_WelcomeForm);
							}
							if (AskToUpgrade(dbVersion, true))
							{
								// The version number is passed to the worker as its argument, and
								// the modal welcome form blocks until it is closed.
								m_UpgradeDatabase = new BackgroundWorker();
								m_UpgradeDatabase.RunWorkerAsync(dbVersion);
								m_WelcomeForm.ShowDialog();
								// A non-null m_CopyError counts as a failed upgrade. The exception
								// thrown here is caught by the outer handler, which reports it and
								// returns false.
								if (m_CopyError != null)
								{
									result = false;
									throw new ApplicationException(MELRADEXMsgManager4.MELRADEX_Msg(5597), m_CopyError);
								}
								return true;
							}
						}
					}
					result = false;
					Globals.g_WPFThemes.DisplayAlert(string.Format(MELRADEXMsgManager4.MELRADEX_Msg(5598), MELRADEXMsgManager4.cMELRADEX.ProductName, MELRADEXMsgManager4.cMELRADEX.ProductName) + MELRADEXMsgManager4.MELRADEX_Msg(921));
					return result;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					Globals.g_WPFThemes.DebugNotify(ex, null, MELRADEXMsgManager4.MELRADEX_Msg(1922));
					bool result = false;
					ProjectData.ClearProjectError();
					return result;
				}
				finally
				{
					// Clears the welcome form reference on every exit, so the next call creates a
					// fresh form.
					m_WelcomeForm = null;
				}
			}
		}

		/// <summary>
		/// Returns 0 when a valid database was opened and its connection values were written back
		/// to the ref arguments. 1001 is returned when the user cancels or no path comes back from
		/// the form. 1003 is returned when a new database could not be initialized, and 1010 for
		/// other failures. Bit 0x10 of Options asks the user whether to create a new database or
		/// open one, bit 4 selects opening an existing one, and bit 0x20 forces the lock folder
		/// step.
		/// </summary>
		public int ValidateDB(ref string ErrorMsg, ref string JetPath, ref string SQLServerName, ref string SQLFailServer, ref string SQLDBName, ref string Register1, ref string Register2, string DBInfoFileName, [Optional] [DefaultParameterValue(0)] ref int Options, PromptOptions Prompt = PromptOptions.PromptNever)
		{
			checked
			{
				int result;
				int routineLevel = 0;
				bool savedNoUserInterface = false;
				bool setLockFolder = false;
				MsgBoxResult msgBoxResult;
				Catalog catalog = null;
				// 6 is returned only if an exception occurs before the value is replaced by 1010 a
				// few lines below.
				result = 6;
				try
				{
					routineLevel = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SPISyncUtil.ValidateDB", -2);
					m_CopyError = null;
					savedNoUserInterface = MELRADEXMsgManager4.cMELRADEX.NoUserInterface;
					// Dialogs are suppressed only for PromptNever. The caller's setting is saved
					// and put back in the finally block.
					MELRADEXMsgManager4.cMELRADEX.NoUserInterface = (Prompt == PromptOptions.PromptNever);
					result = 1010;
					int options = Options;
					// Any earlier connection is closed and dropped, so every call starts from the
					// arguments it is given.
					if (Globals.cAdoNet != null)
					{
						Globals.cAdoNet.CloseDB();
						Globals.cAdoNet.Dispose();
						Globals.cAdoNet = null;
					}
					if (!Directory.Exists(MELRADEXMsgManager4.cMELRADEX.SharedDataFolderForProductVersion))
					{
						Directory.CreateDirectory(MELRADEXMsgManager4.cMELRADEX.SharedDataFolderForProductVersion);
					}
					Globals.cAdoNet = new MELRADEXDBLib4.MELRADEXAdoNet(MELRADEXMsgManager4.cMELRADEX);
					Globals.cAdoNet.DBInfoFileName = DBInfoFileName;
					Globals.cAdoNet.Register1 = Register1;
					Globals.cAdoNet.Register2 = Register2;
					// The values that cAdoNet actually holds are copied back into the ref
					// arguments, because SaveConnectionInfo may fill or change them.
					Globals.cAdoNet.SaveConnectionInfo("", SQLFailServer, JetPath, SQLServerName, SQLDBName);
					JetPath = Globals.cAdoNet.JetPath;
					SQLServerName = Globals.cAdoNet.SQLServerName;
					SQLFailServer = Globals.cAdoNet.SQLFailoverPartner;
					SQLDBName = Globals.cAdoNet.SQLDBName;
					Register1 = Globals.cAdoNet.Register1;
					Register2 = Globals.cAdoNet.Register2;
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
					Globals.cSyncDBAccess = new SyncDBLib.SyncDBAccess(MELRADEXMsgManager4.cMELRADEX, Globals.cAdoNet);
					Globals.cSyncCommon = new SyncCommonLib.SyncCommon(MELRADEXMsgManager4.cMELRADEX, true, Globals.cSyncDBAccess);
					// On first use, with neither a Jet path nor a SQL database name, the default
					// is ProductName plus ".mdb" in the shared data folder. Bit 0x10 is set so
					// that a later prompt offers the create-or-open choice.
					if (Strings.Len(JetPath) == 0 && Strings.Len(SQLDBName) == 0 && Prompt != PromptOptions.PromptAlways)
					{
						options |= 0x10;
						JetPath = MELRADEXMsgManager4.cMELRADEX.SharedDataFolderForProductVersion;
						try
						{
							if (!Directory.Exists(JetPath))
							{
								Directory.CreateDirectory(JetPath);
							}
							JetPath = JetPath + MELRADEXMsgManager4.cMELRADEX.ProductName + ".mdb";
							Globals.cAdoNet.JetPath = JetPath;
							// For SureBackup only, a missing default file is created as an empty
							// Jet database through ADOX, with connection pooling turned on just
							// for the create call.
							if (MELRADEXMsgManager4.cMELRADEX.MELRADEXProgramId == MELRADEXProgramIds.SureBackup && !File.Exists(JetPath))
							{
								MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("About to create a database.");
								Globals.cAdoNet.ConnectionPooling = true;
								catalog = new Catalog();
								catalog.Create(Globals.cAdoNet.DBConnString);
								catalog.ActiveConnection = null;
								catalog = null;
								Globals.cAdoNet.ConnectionPooling = false;
							}
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex);
							JetPath = "";
							ProjectData.ClearProjectError();
						}
						// Every product except SureSyncAddIn then shows an alert and forces the
						// dialog. SureSyncAddIn keeps its prompt setting and may open the default
						// file without asking.
						if (MELRADEXMsgManager4.cMELRADEX.MELRADEX_ProductId != ProductIds.SureSyncAddIn)
						{
							Prompt = PromptOptions.PromptAlways;
							Globals.g_WPFThemes.DisplayAlert(MELRADEXMsgManager4.MELRADEX_Msg(5599) + MELRADEXMsgManager4.MELRADEX_Msg(5600) + MELRADEXMsgManager4.MELRADEX_Msg(5601));
						}
					}

					// Each pass ends in a return, a break on a valid version, or a continue. Every
					// continue first sets PromptAlways and bit 0x10, so the next pass asks the
					// user again.
					while (true)
					{
						Globals.cAdoNet.CloseDB(true);
						// The dialog appears when no database is named and prompting is allowed,
						// or whenever PromptAlways is set.
						if ((Strings.Len(JetPath) == 0 && Strings.Len(SQLDBName) == 0 && Prompt != PromptOptions.PromptNever) || Prompt == PromptOptions.PromptAlways)
						{
							if ((options & 0x10) != 0)
							{
								msgBoxResult = MELRADEXMsgManager4.cMELRADEX.MELRADEXMsgBox(MELRADEXMsgManager4.MELRADEX_Msg(3233) + "\r\n\r\n" + MELRADEXMsgManager4.MELRADEX_Msg(3234), MsgBoxStyle.YesNoCancel, "", MsgBoxResult.Cancel);
								if (msgBoxResult == MsgBoxResult.Cancel)
								{
									result = 1001;
									return result;
								}
								// Yes clears bit 4 so that the form creates a new database; No
								// sets it so that the form opens an existing one.
								if (msgBoxResult == MsgBoxResult.Yes)
								{
									options &= -5;
								}
								else
								{
									options |= 4;
								}
							}
							MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Getting reference to form to open/create a database.");
							OpenDatabase openDatabase = new OpenDatabase();
							SetWinOwner(openDatabase);
							// Showing the form marks the lock folder to be chosen again after a
							// successful open.
							setLockFolder = true;
							if ((options & 4) == 0)
							{
								openDatabase.CreateNewDB();
							}
							else
							{
								openDatabase.OpenExistingDB();
							}
							openDatabase = null;
							// The form leaves its choice in cAdoNet, so two empty paths there mean
							// the user chose nothing.
							if (Strings.Len(Globals.cAdoNet.JetPath) == 0 && Strings.Len(Globals.cAdoNet.SQLDBName) == 0)
							{
								MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("No Connect String returned from form.");
								result = 1001;
								return result;
							}
						}
						m_AbortSyncOpen = false;
						MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear();
						bool openFlag = false;
						// Any nonzero result counts as a failed open, and the error description is
						// handed back in ErrorMsg in any case.
						int openResult = Globals.cAdoNet.OpenDatabase("", ref openFlag, false);
						ErrorMsg = MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_Description;
						if (openResult != 0)
						{
							// When the path's second character is a colon, an extra message is
							// added to the event log text.
							if (Strings.Len(Globals.cAdoNet.JetPath) > 0 && Operators.CompareString(Globals.cAdoNet.JetPath.Substring(1, 1), ":", false) == 0)
							{
								MELRADEXMsgManager4.cMELRADEX.MELRADEX_LogEvent(string.Format(MELRADEXMsgManager4.MELRADEX_Msg(2827), MELRADEXMsgManager4.cMELRADEX.ProductName) + MELRADEXMsgManager4.MELRADEX_Msg(6489) + ErrorMsg, EventLogEntryType.Warning);
							}
							else
							{
								MELRADEXMsgManager4.cMELRADEX.MELRADEX_LogEvent(string.Format(MELRADEXMsgManager4.MELRADEX_Msg(2827), MELRADEXMsgManager4.cMELRADEX.ProductName) + ErrorMsg, EventLogEntryType.Warning);
							}
							// Without a user interface the failure is returned at once with result
							// 1010, and no retry is made.
							if (MELRADEXMsgManager4.cMELRADEX.NoUserInterface)
							{
								return result;
							}
							Globals.g_WPFThemes.DisplayAlert(string.Format(MELRADEXMsgManager4.MELRADEX_Msg(2827), MELRADEXMsgManager4.cMELRADEX.ProductName) + "\r\n" + ErrorMsg);
							Prompt = PromptOptions.PromptAlways;
							options |= 16;
							continue;
						}
						JetPath = Globals.cAdoNet.JetPath;
						SQLServerName = Globals.cAdoNet.SQLServerName;
						SQLFailServer = Globals.cAdoNet.SQLFailoverPartner;
						SQLDBName = Globals.cAdoNet.SQLDBName;
						Register1 = Globals.cAdoNet.Register1;
						Register2 = Globals.cAdoNet.Register2;
						MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Testing if this is a SureSync database.");
						// The probe query only tests whether RelationRoots exists. When it throws,
						// the database is opened again through ADO so that its tables can be
						// listed.
						try
						{
							object cmdResult = null;
							Globals.cAdoNet.ExecuteCmd("select top 1 RelationId from RelationRoots", CommandType.Text, 600, null, null, ref cmdResult, false);
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", true, false, -1, false, default(EventSeverity), default(EventCategory), ex);
							catalog = new Catalog();
							Connection connection = new Connection();
							DbConnectionStringBuilder connBuilder = new DbConnectionStringBuilder();
							// SQL Server connections use the SQLOLEDB provider. Windows
							// authentication is used when Register1 is empty; otherwise the stored
							// values are translated and used as the user id and password.
							if (Globals.cAdoNet.IsSqlServer)
							{
								connBuilder["Provider"] = "SQLOLEDB";
								connBuilder["Server"] = Globals.cAdoNet.SQLServerName;
								connBuilder["Database"] = Globals.cAdoNet.SQLDBName;
								if (Strings.Len(Globals.cAdoNet.Register1) == 0)
								{
									connBuilder["Trusted_Connection"] = "Yes";
								}
								else
								{
									string userName = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(Globals.cAdoNet.Register1, 1);
									string password = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(Globals.cAdoNet.Register2, 2);
									connBuilder["uid"] = userName;
									connBuilder["pwd"] = password;
								}
							}
							else
							{
								connBuilder["Provider"] = "Microsoft.Jet.OLEDB.4.0";
								connBuilder["Data Source"] = Globals.cAdoNet.JetPath;
							}
							connection.ConnectionString = connBuilder.ConnectionString;
							connection.Open();
							catalog.ActiveConnection = connection;
							bool tablesFound = false;
							// Only entries whose Type is "TABLE" count, so a database holding only
							// views or system tables is treated as empty.
							foreach (ADOX.Table table in catalog.Tables)
							{
								if (Operators.CompareString(table.Type, "TABLE", false) == 0)
								{
									tablesFound = true;
									break;
								}
							}
							if (catalog != null)
							{
								catalog.ActiveConnection = null;
								catalog = null;
							}
							// An empty database is given fresh DBTables and initialized. The
							// desktop folder table and default security are added only when
							// initialization succeeds.
							if (!tablesFound)
							{
								if (Globals.cAdoNet.IsJet)
								{
									m_NewDBFormat = "Jet";
								}
								else
								{
									m_NewDBFormat = "SQL";
								}
								if (Globals.cSyncDBAccess.Tables != null)
								{
									Globals.cSyncDBAccess.Tables.Dispose();
									Globals.cSyncDBAccess.Tables = null;
								}
								Globals.cSyncDBAccess.Tables = new SyncDBLib.DBTables();
								bool createTables = true;
								if (!InitializeNewDB(ref createTables))
								{
									result = 1003;
									ProjectData.ClearProjectError();
									return result;
								}
								else
								{
									CreateDesktopFoldersTable();
									CreateDefaultSecurity();
								}
							}
							else
							{
								// A database that has tables but no RelationRoots is refused with
								// an alert, and the loop asks for another database.
								Globals.g_WPFThemes.DisplayAlert(string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3252), MELRADEXMsgManager4.cMELRADEX.ProductName) + MELRADEXMsgManager4.MELRADEX_Msg(931));
								Prompt = PromptOptions.PromptAlways;
								options |= 16;
								ProjectData.ClearProjectError();
								continue;
							}
							ProjectData.ClearProjectError();
						}
						// IsValidDatabaseVersion may set m_AbortSyncOpen during conversion or
						// upgrade, so that flag is checked before its result.
						bool isValid = IsValidDatabaseVersion();
						if (m_AbortSyncOpen)
						{
							result = 1001;
							return result;
						}
						if (isValid)
						{
							break;
						}
						result = 1010;
						// Setting m_AbortSyncOpen here keeps the finally block from copying
						// connection values back into the ref arguments.
						if (MELRADEXMsgManager4.cMELRADEX.NoUserInterface)
						{
							m_AbortSyncOpen = true;
							return result;
						}
						MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Database was not the proper version.");
						Prompt = PromptOptions.PromptAlways;
						options |= 16;
						// When m_ChangeSyncOpen is set, the rejected database's settings are
						// cleared before the next prompt.
						if (m_ChangeSyncOpen)
						{
							JetPath = string.Empty;
							SQLDBName = string.Empty;
							SQLFailServer = "";
							Register1 = "";
							Register2 = "";
						}
					}

					if (!setLockFolder)
					{
						string lockFolder = Globals.cSyncDBAccess.ControlValueGet("LockFolder", "");
						// If the user was not asked, the lock folder is set only when none is
						// stored or it lies under the common application data folder. The
						// comparison is a case-insensitive prefix test.
						if (Strings.Len(lockFolder) == 0 || lockFolder.ToUpperInvariant().StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToUpperInvariant()))
						{
							setLockFolder = true;
						}
					}
					if ((options & 0x20) > 0)
					{
						setLockFolder = true;
					}
					if (setLockFolder)
					{
						// SQL Server asks the user through the GetLockPath form. Jet stores the
						// folder of the database file, in its UNC form.
						if (Globals.cAdoNet.IsSqlServer)
						{
							GetLockPath getLockPath = new GetLockPath();
							SetWinOwner(getLockPath);
							getLockPath.GetLockFolder(Globals.cSyncDBAccess);
							getLockPath = null;
						}
						else
						{
							string setError = "";
							Globals.cSyncDBAccess.ControlValueSet("LockFolder", MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetDirFromPath(MELRADEXMsgManager4.cMELRADEX.MELRADEX_UNCPath(Globals.cAdoNet.JetPath), true), ref setError, "");
						}
					}
					result = 0;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex);
					// The result code keeps its last value, usually 1010. ErrorMsg gets the error
					// number, the description and the connection string.
					ErrorMsg = string.Format(MELRADEXMsgManager4.MELRADEX_Msg(2827), MELRADEXMsgManager4.cMELRADEX.ProductName) + MELRADEXMsgManager4.MELRADEX_Msg(1871) + Conversions.ToString(MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_Number) + ", " + MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_Description + "  Connection=" + Globals.cAdoNet?.DBConnString;
					ProjectData.ClearProjectError();
				}
				finally
				{
					try
					{
						// Every nonzero result is logged, and the ref arguments are cleared. The
						// block below may fill them again.
						if (result != 0 && Globals.cAdoNet != null)
						{
							if (result == 1001)
							{
								MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Error on the DatabaseOpen. ErrNum = " + Conversions.ToString(result) + ", JetPath='" + Globals.cAdoNet.JetPath + ", SQLServerName=" + Globals.cAdoNet.SQLServerName + ", SQLDBName=" + Globals.cAdoNet.SQLDBName);
							}
							else
							{
								MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Error on the DatabaseOpen. ErrNum = " + Conversions.ToString(result) + ", Desc=" + MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_Description + ", JetPath='" + Globals.cAdoNet.JetPath + ", SQLServerName=" + Globals.cAdoNet.SQLServerName + ", SQLDBName=" + Globals.cAdoNet.SQLDBName);
							}
							JetPath = "";
							SQLServerName = "";
							SQLFailServer = "";
							SQLDBName = "";
							Register1 = "";
							Register2 = "";
						}
						// After any failure other than a cancel or an abort, the ref arguments
						// take back the values in cAdoNet, including the ones from a rejected
						// database.
						if (!m_AbortSyncOpen && result != 1001 && Globals.cAdoNet != null)
						{
							JetPath = Globals.cAdoNet.JetPath;
							SQLServerName = Globals.cAdoNet.SQLServerName;
							SQLFailServer = Globals.cAdoNet.SQLFailoverPartner;
							SQLDBName = Globals.cAdoNet.SQLDBName;
							Register1 = Globals.cAdoNet.Register1;
							Register2 = Globals.cAdoNet.Register2;
							// The connection info is saved only when dialogs were allowed for this
							// call.
							if (!MELRADEXMsgManager4.cMELRADEX.NoUserInterface)
							{
								Globals.cAdoNet.WriteConnectionInfo();
							}
						}
						// Runs before the connection is disposed, because the adapters belong to
						// it; there is none to free when the call failed before it was made.
						Globals.cSyncDBAccess?.DataAdapterFreeAll();
						// The connection is always closed and disposed, so callers receive
						// connection settings and not an open database.
						if (Globals.cAdoNet != null)
						{
							Globals.cAdoNet.CloseDB();
							Globals.cAdoNet.Dispose();
							Globals.cAdoNet = null;
						}
						if (catalog != null)
						{
							catalog.ActiveConnection = null;
							catalog = null;
						}
						m_WelcomeForm = null;
						// The caller's NoUserInterface setting is restored before the routine
						// level is popped.
						MELRADEXMsgManager4.cMELRADEX.NoUserInterface = savedNoUserInterface;
					}
					catch (Exception ex)
					{
						ProjectData.SetProjectError(ex);
						MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex);
						throw;
					}
					MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(routineLevel);
				}
				return result;
			}
		}
	}
}
