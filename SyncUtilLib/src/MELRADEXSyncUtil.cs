/*
 * Copies, upgrades and swaps the sync database, and migrates legacy values during that work.
 * Background workers run either a fixed-order copy of the tables or a version-based conversion
 * chain. Their completion handlers hand a true/false outcome, or a captured exception, to
 * m_WelcomeForm. RenameJetDatabase then retires the old file to a backup path and moves the new
 * file into its place, retrying each move for a bounded time. UpgradeTranslations re-encodes
 * stored secrets by prefix, decrypting the oldest form through the Windows CryptoAPI.
 * RemoveLocalAgentReferences repoints root paths whose AgentId is 0 onto a chosen scheduler
 * server.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using DorleTra;
using MELRADEXDBLib4;
using MELRADEXEnumLib;
using MELRADEXLicenseLib4;
using SyncDBLib;
using static SyncDBLib.DBTables;
using SyncObjSecurityLib;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Transactions;
using System.Windows;
using System.Windows.Controls;
using Application = System.Windows.Application;
using MessageBox = System.Windows.MessageBox;
using TextBox = System.Windows.Controls.TextBox;
using Window = System.Windows.Window;

namespace SyncUtilLib
{
    using MELRADEXMsgManager4 = global::MELRADEXMsgManager4.MELRADEXMsgManager4;

    public partial class MELRADEXSyncUtil : IDisposable
    {
        /// <summary>
        /// Works in two steps, and the order matters: the old file must leave m_OldDataSource
        /// before the new file can take that name, because File.Move fails when the destination
        /// exists. Each step retries once per second for about 20 seconds and logs every exception.
        /// Returns true only when both moves succeed. If the first step times out, the second is
        /// never tried, so neither file has moved.
        /// </summary>
        private bool RenameJetDatabase()
        {
            bool buRenameJetDatabase = false;
            bool buTimeExpired;
            DateTime dtExpireTime;

            // The deadline is taken in UTC, so a local clock shift such as daylight saving cannot
            // stretch or cut the retry window.
            dtExpireTime = DateTime.UtcNow.AddSeconds(20);
            buTimeExpired = false;
            do
            {
                try
                {
                    // A locked source or an existing destination makes File.Move throw; the catch
                    // below treats either case as retryable until the deadline.
                    File.Move(m_OldDataSource, m_BackupDBPath);
                    break;
                }
                catch (Exception e)

                {
                    Exception ex = e; MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", true, false, -1, false, DorleTra.MELRADEXCommon.EventSeverity.None, DorleTra.MELRADEXCommon.EventCategory.None, ex, "");
                    // Worked case: the first failure comes at t=0 and the loop sleeps 1 s. After
                    // roughly 21 attempts the current time passes the deadline, the alert is shown
                    // and the loop exits with buTimeExpired set.
                    if (DateTime.Compare(DateTime.UtcNow, dtExpireTime) > 0)
                    {
                        buTimeExpired = true;
                        Globals.g_WPFThemes.DisplayAlert(
                            $"{MELRADEXMsgManager4.MELRADEX_Msg(3620)}{string.Format(MELRADEXMsgManager4.MELRADEX_Msg(5656), m_OldDataSource)}{string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3236), m_NewDataSource, m_OldDataSource)}");
                        break;
                    }
                    else
                    {
                        MELRADEXMsgManager4.cMELRADEX.MELRADEX_Sleep(1000, false);
                    }
                }
            } while (true);

            // The first move timed out, so nothing was renamed; false is returned without touching
            // m_NewDataSource.
            if (buTimeExpired)
            {
                return buRenameJetDatabase;
            }

            // A fresh 20-second window is set, so time already spent on the first move does not
            // shorten the retries for the second.
            dtExpireTime = DateTime.UtcNow.AddSeconds(20);
            do
            {
                try
                {
                    // By now the old database sits at m_BackupDBPath. If this move times out, the
                    // alert names that backup path, and no file remains at m_OldDataSource from
                    // this method.
                    File.Move(m_NewDataSource, m_OldDataSource);
                    buRenameJetDatabase = true;
                    break;
                }
                catch (Exception e)

                {
                    Exception ex = e; MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", true, false, -1, false, DorleTra.MELRADEXCommon.EventSeverity.None, DorleTra.MELRADEXCommon.EventCategory.None, ex, "");
                    if (DateTime.Compare(DateTime.UtcNow, dtExpireTime) > 0)
                    {
                        buTimeExpired = true;
                        Globals.g_WPFThemes.DisplayAlert(
                            $"{MELRADEXMsgManager4.MELRADEX_Msg(3620)}{string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3235), m_BackupDBPath, MELRADEXMsgManager4.cMELRADEX.ProductName)}{string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3236), m_NewDataSource, m_OldDataSource)}");
                        break;
                    }
                    else
                    {
                        MELRADEXMsgManager4.cMELRADEX.MELRADEX_Sleep(1000, false);
                    }
                }
            } while (true);

            return buRenameJetDatabase;
        }
        /// <summary>
        /// Normalizes one stored encrypted value by checking the prefix of the trimmed text. An
        /// empty value gives "". "*6" or "*7" is returned unchanged. "*4" or "*5" is decoded and
        /// re-encoded with the same ItemType. Exactly "*3" gives "". Anything else is treated as
        /// CryptoAPI ciphertext: it is decrypted with an RC4 key and the result is passed to
        /// TranslateTo. Any CryptoAPI failure returns "" instead of throwing.
        /// </summary>
        private string UpgradeTranslations(string SourceText, int ItemType)
        {
            // Strings.Trim and Strings.Len treat a null input as empty, so a null SourceText also
            // returns "".
            SourceText = Strings.Trim(SourceText);
            if (Strings.Len(SourceText) == 0)
            {
                return "";
            }

            // Values already in these prefix forms pass through untouched, so upgrading the same
            // value twice gives the same result.
            if (SourceText.StartsWith("*6") || SourceText.StartsWith("*7"))
            {
                return SourceText;
            }
            else
            {
                if (SourceText.StartsWith("*4") || SourceText.StartsWith("*5"))
                {
                    // The round trip through TranslateFrom and then TranslateTo rewrites the value
                    // in whatever form TranslateTo produces for this ItemType.
                    return MELRADEXCrypto.Symmetric.TranslateTo(MELRADEXCrypto.Symmetric.TranslateFrom(SourceText, ItemType), ItemType);
                }
                else
                {
                    // The compare is binary (the text-compare argument is false), so only the
                    // exact two characters "*3" match; a value like "*3abc" falls through to the
                    // CryptoAPI branch.
                    if (Operators.CompareString(SourceText, "*3", false) == 0)
                    {
                        return "";
                    }
                    else
                    {
                        // Each CryptoAPI handle is built from the one before it: the provider
                        // context, then the hash, then the derived key, then the decrypt. A
                        // failure at any step logs the Win32 error when logging is on, may show
                        // the alert, and returns "".
                        IntPtr hProv = IntPtr.Zero;
                        string containerName = "MELRADEXAgentBase";
                        string providerName = "Microsoft Base Cryptographic Provider v1.0";
                        int providerType = 1; // PROV_RSA_FULL
                        // The existing container is opened first; 8 is added to request a new one
                        // only when opening fails.
                        int flags = 0x20; // CRYPT_MACHINE_KEYSET
                        // The && short-circuits, so the create-new call runs only when opening the
                        // existing machine-level container fails.
                        if (!WinAPIs.CryptAcquireContext(ref hProv, containerName, providerName, providerType, flags) &&
                            !WinAPIs.CryptAcquireContext(ref hProv, containerName, providerName, providerType, flags + 8)) // + CRYPT_NEWKEYSET
                        {
                            if (MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive)
                            {
                                // The Win32 error code is read only when logging is active and is
                                // used only for the log text.
                                int lastDllError = Marshal.GetLastWin32Error();
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                                    $"Error={lastDllError} 0x{lastDllError:x}, {DorleTra.MELRADEXCommon.DecodeAPIError(lastDllError)}, from CryptAcquireContext. Encrypted value set to an empty string. ");
                            }

                            // The alert appears only while n is false, and n is then set to true.
                            // Later failures that reach this point while n stays true only log and
                            // return "".
                            if (n == false)
                            {
                                Globals.g_WPFThemes.DisplayAlert(
                                    $"{MELRADEXMsgManager4.MELRADEX_Msg(6494)}{MELRADEXMsgManager4.MELRADEX_Msg(6495)}");
                                n = true;
                            }

                            return "";
                        }

                        IntPtr hHash = IntPtr.Zero;
                        // The MD5 hash object exists only to feed CryptDeriveKey below; hHash is
                        // not used after that.
                        if (!WinAPIs.CryptCreateHash(hProv, 0x8003 /* CALG_MD5 */, IntPtr.Zero, 0, ref hHash))
                        {
                            if (MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive)
                            {
                                int lastDllError = Marshal.GetLastWin32Error();
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                                    $"Error={lastDllError} 0x{lastDllError:x}, {DorleTra.MELRADEXCommon.DecodeAPIError(lastDllError)}, from CryptCreateHash. Encrypted value set to an empty string. ");
                            }

                            if (n == false)
                            {
                                Globals.g_WPFThemes.DisplayAlert(
                                    $"{MELRADEXMsgManager4.MELRADEX_Msg(6494)}{MELRADEXMsgManager4.MELRADEX_Msg(6495)}");
                                n = true;
                            }

                            return "";
                        }

                        IntPtr hKey = IntPtr.Zero;
                        // CryptDeriveKey is called with flags 0 to derive the RC4 key from the
                        // hash created above.
                        if (!WinAPIs.CryptDeriveKey(hProv, 0x6801 /* CALG_RC4 */, hHash, 0, ref hKey))
                        {
                            if (MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive)
                            {
                                int lastDllError = Marshal.GetLastWin32Error();
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                                    $"Error={lastDllError} 0x{lastDllError:x}, {DorleTra.MELRADEXCommon.DecodeAPIError(lastDllError)}, from CryptDeriveKey. Encrypted value set to an empty string. ");
                            }

                            if (n == false)
                            {
                                Globals.g_WPFThemes.DisplayAlert(
                                    $"{MELRADEXMsgManager4.MELRADEX_Msg(6494)}{MELRADEXMsgManager4.MELRADEX_Msg(6495)}");
                                n = true;
                            }

                            return "";
                        }

                        // argsLen goes in as the length of the ciphertext copied into the buffer
                        // and comes back as the length CryptDecrypt wrote. The capacity is then
                        // set to that returned length.
                        StringBuilder MSValue = new StringBuilder(SourceText, 256);
                        int argsLen = MSValue.Length;
                        // Decryption works in place on MSValue's buffer, with final set to true
                        // and no hash attached. RC4 is a stream cipher, so the plain text is the
                        // same length as the ciphertext.
                        bool decrypted = WinAPIs.CryptDecrypt(hKey, IntPtr.Zero, true, 0, MSValue, ref argsLen);
                        MSValue.Capacity = argsLen;
                        if (!decrypted)
                        {
                            if (MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive)
                            {
                                int lastDllError = Marshal.GetLastWin32Error();
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                                    $"Error={lastDllError} 0x{lastDllError:x}, {DorleTra.MELRADEXCommon.DecodeAPIError(lastDllError)}, from CryptDecrypt. Encrypted value set to an empty string. ");
                            }

                            if (n == false)
                            {
                                Globals.g_WPFThemes.DisplayAlert(
                                    $"{MELRADEXMsgManager4.MELRADEX_Msg(6494)}{MELRADEXMsgManager4.MELRADEX_Msg(6495)}");
                                n = true;
                            }

                            return "";
                        }

                        WinAPIs.CryptDestroyKey(hKey);
                        // The decrypted plain text is re-encoded in the current format for
                        // ItemType. The plain text itself never leaves this method.
                        return MELRADEXCrypto.Symmetric.TranslateTo(MSValue.ToString(), ItemType);
                    }
                }
            }
        }
        /// <summary>
        /// Runs the table copy on the BackgroundWorker thread. e.Result starts as false, so an
        /// exception anywhere leaves the outcome as failure. Tables are copied in a fixed order,
        /// each with m_CurrentDBVersion. CreateDefaultSecurity runs after the security,
        /// job-definition and job tables are copied and before alert filters and alerts. Exceptions
        /// are caught and reported here, so the completion handler sees Error as null and Result as
        /// false.
        /// </summary>
        private void m_BackgroundCopy_DoWork(object sender, DoWorkEventArgs e)
        {
            e.Result = false;
            int RoutineId = 0;
            try
            {
                // If RoutinePush itself throws, RoutineId stays 0 and the finally still pops with
                // that value.
                RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.m_BackgroundCopy_DoWork", -2);
                CopyControlTable(m_CurrentDBVersion);
                CopyDesktopFoldersTable(m_CurrentDBVersion);
                CopyServersTable(m_CurrentDBVersion);
                CopyAgentConfigsTable(m_CurrentDBVersion);
                CopyAgentAdaptersTable(m_CurrentDBVersion);
                CopyAgentConnectionsTable(m_CurrentDBVersion);
                CopyLicensesTable(m_CurrentDBVersion);
                CopyRelationRootsTable(m_CurrentDBVersion);
                CopyRootPathsTable(m_CurrentDBVersion);
                CopySecurityTable(m_CurrentDBVersion);
                CopySchedulesTable(m_CurrentDBVersion);
                CopyJobDefinitionsTable(m_CurrentDBVersion);
                CopyQueueTable(m_CurrentDBVersion);
                CopyArchiveRulesTable(m_CurrentDBVersion);
                CopyArchiveRuleIntervalsTable(m_CurrentDBVersion);
                CopyRelationRulesTable(m_CurrentDBVersion);
                CopyJobLogTable(m_CurrentDBVersion);
                CopySmtpProfilesTable(m_CurrentDBVersion);
                CopyAlertDefnsTable(m_CurrentDBVersion);
                CopyFtpProfilesTable(m_CurrentDBVersion);
                CopyPriorityDefinitionsTable(m_CurrentDBVersion);
                CopyMonitorIntervalsTable(m_CurrentDBVersion);
                CopyJobStatisticsTable(m_CurrentDBVersion);
                CopyJobTables(false, m_CurrentDBVersion);
                CreateDefaultSecurity();
                CopyAlertFiltersTable(m_CurrentDBVersion);
                CopyAlertsTable(m_CurrentDBVersion);
                // CopyDatabaseFinish decides the final outcome; an exception in any earlier copy
                // skips it, and Result stays false.
                e.Result = CopyDatabaseFinish();
            }
            catch (Exception e2)

            {
                Exception ex = e2; Globals.AssertDebugNotify(ex);
            }
            finally
            {
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId);
            }
        }

        /// <summary>
        /// e.Error is non-null only for an exception that escaped DoWork. Because DoWork catches
        /// everything, the usual path is the else branch. m_CopyError keeps any escaped exception
        /// for later reporting, and the form is told the task failed.
        /// </summary>
        private void m_BackgroundCopy_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
            {
                m_CopyError = e.Error;
                m_WelcomeForm.SetTaskComplete(false);
            }
            else
            {
                m_WelcomeForm.SetTaskComplete(Conversions.ToBoolean(e.Result));
            }
        }

        /// <summary>
        /// Upgrades a database whose source version arrives in e.Argument; null becomes version 0.
        /// Dispatch is by range: 60 and above, 50 to 59, and 40 to 49 each call one converter. 31
        /// runs ConvertDatabase31to32 and then ConvertDatabase32ToCurrent, while 32 to 39 run only
        /// the second. Below 31, version 0 included, nothing is converted and the result is true.
        /// Each failed conversion shows an alert and sets the result to false.
        /// </summary>
        private void m_UpgradeDatabase_DoWork(object sender, DoWorkEventArgs e)
        {
            int RoutineId = 0;
            try
            {
                RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.m_UpgradeDatabase_DoWork", -2);
                int DatabaseVersion = 0;
                if (e.Argument != null)
                {
                    DatabaseVersion = Conversions.ToInteger(e.Argument);
                }

                if (DatabaseVersion >= 60)
                {
                    if (!ConvertDatabase6x7xtoCurrent(DatabaseVersion))
                    {
                        Globals.g_WPFThemes.DisplayAlert(
                            $"{string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3231), MELRADEXMsgManager4.cMELRADEX.ProductName)}{MELRADEXMsgManager4.MELRADEX_Msg(921)}");
                        e.Result = false;
                        return;
                    }
                }
                else if (DatabaseVersion >= 50)
                {
                    // DatabaseVersion is passed by ref, so the converter may change it, but the
                    // changed value is not read again in this method.
                    if (!ConvertDatabase5xToCurrent(ref DatabaseVersion))
                    {
                        Globals.g_WPFThemes.DisplayAlert(
                            $"{string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3231), MELRADEXMsgManager4.cMELRADEX.ProductName)}{MELRADEXMsgManager4.MELRADEX_Msg(921)}");
                        e.Result = false;
                        return;
                    }
                }
                else if (DatabaseVersion >= 40)
                {
                    if (!ConvertDatabase4xToCurrent(ref DatabaseVersion))
                    {
                        Globals.g_WPFThemes.DisplayAlert(
                            $"{string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3231), MELRADEXMsgManager4.cMELRADEX.ProductName)}{MELRADEXMsgManager4.MELRADEX_Msg(921)}");
                        e.Result = false;
                        return;
                    }
                }
                else if (DatabaseVersion >= 31)
                {
                    // Worked case: for version 31, both conversions run in order; for version 35,
                    // only ConvertDatabase32ToCurrent runs.
                    if (DatabaseVersion == 31)
                    {
                        if (!ConvertDatabase31to32())
                        {
                            Globals.g_WPFThemes.DisplayAlert(
                                $"{string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3231), MELRADEXMsgManager4.cMELRADEX.ProductName)}{MELRADEXMsgManager4.MELRADEX_Msg(921)}");
                            e.Result = false;
                            return;
                        }
                    }

                    if (!ConvertDatabase32ToCurrent())
                    {
                        Globals.g_WPFThemes.DisplayAlert(
                            $"{string.Format(MELRADEXMsgManager4.MELRADEX_Msg(3231), MELRADEXMsgManager4.cMELRADEX.ProductName)}{MELRADEXMsgManager4.MELRADEX_Msg(921)}");
                        e.Result = false;
                        return;
                    }
                }

                // This is also reached for versions below 31, where no conversion was attempted.
                e.Result = true;
            }
            catch (Exception e2)

            {
                // e.Result is never set on this path and stays null; Conversions.ToBoolean in the
                // completion handler turns null into false.
                Exception ex = e2; Globals.AssertDebugNotify(ex);
            }
            finally
            {
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId);
            }
        }

        /// <summary>
        /// Mirrors the copy handler: an escaped exception is kept in m_CopyError and the form is
        /// told the task failed. Otherwise the form gets the boolean Result, with null treated as
        /// false.
        /// </summary>
        private void m_UpgradeDatabase_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
            {
                m_CopyError = e.Error;
                m_WelcomeForm.SetTaskComplete(false);
            }
            else
            {
                m_WelcomeForm.SetTaskComplete(Conversions.ToBoolean(e.Result));
            }
        }

        /// <summary>
        /// Gives the dialog the main window as its owner only when that window exists and is
        /// visible. Otherwise the dialog is centred on screen, so a hidden or never-shown main
        /// window is never used as an owner.
        /// </summary>
        private void SetWinOwner(Window Win)
        {
            if (Application.Current.MainWindow != null && Application.Current.MainWindow.IsVisible)
            {
                Win.Owner = Application.Current.MainWindow;
            }
            else
            {
                Win.WindowStartupLocation = WindowStartupLocation.CenterScreen;
            }
        }

        /// <summary>
        /// Counts the RootPaths rows whose AgentId is 0. If there are none, the only work is
        /// copying AgentId into ServerId wherever ServerId is 0. If there are some, it loads
        /// Servers and marks scheduler rows with bit 4 of ProductUse. It then picks a target
        /// server, lists the affected jobs in an alert, and runs three ordered updates. Exceptions
        /// are reported through DebugNotify and are not rethrown.
        /// </summary>
        private void RemoveLocalAgentReferences()
        {
            int RoutineId = 0;
            try
            {
                RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.RemoveLocalAgentReferences", -2);
                object ArrParams;

                ArrParams = null;

                // The scalar count comes back through ArrParams by ref; a null or zero result
                // takes the else branch.
                Globals.cAdoNet.ExecuteCmd("select count(*) from RootPaths where AgentId=0 ",
                    CommandType.Text, 600, null, null, ref ArrParams, true);

                if (ArrParams != null && Conversions.ToInteger(ArrParams) > 0)
                {
                    int RowCount = 0;
                    Globals.cSyncDBAccess.DataAdapterInit(
                        Globals.cSyncDBAccess.Tables.Servers,
                        true, false, "");
                    Globals.cSyncDBAccess.DataAdapterFill(Globals.cSyncDBAccess.Tables.Servers, false, ref RowCount);

                    ServersRow SchedulerRow = null;
                    bool MultipleSchedulerRows = false;
                    // Every scheduler row gets bit 4 set in memory; for example ProductUse 3
                    // becomes 7, while 5 is left unchanged. The first scheduler row becomes the
                    // target, and any later one only sets MultipleSchedulerRows.
                    foreach (ServersRow s in Globals.cSyncDBAccess.Tables.Servers)
                    {
                        if (s.HasScheduler)
                        {
                            // 4 = Scheduler product use
                            if ((s.ProductUse & 4) == 0)
                            {
                                s.ProductUse |= 4;
                            }

                            if (SchedulerRow == null)
                            {
                                SchedulerRow = s;
                            }
                            else
                            {
                                MultipleSchedulerRows = true;
                            }
                        }
                    }

                    // Sync Server should always have HasScheduler.
                    if (SchedulerRow != null)
                    {
                        // Only scheduler rows were changed in memory, so the Servers table is
                        // written back only when at least one was found.
                        Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.Servers);
                    }
                    else
                    {
                        // No definition of Sync Server.
                        if (Globals.cSyncDBAccess.Tables.Servers.Count == 0)
                        {
                            if (MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive)
                            {
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("ServerSet is empty.", true);
                            }

                            // Returning here leaves every AgentId 0 row unchanged; the finally
                            // block still pops the routine.
                            return;
                        }

                        // There's a choice to be made. arbitrarily choose one that resembles Sync Server.
                        IEnumerable<ServersRow> ExpectedRows =
                            from s in Globals.cSyncDBAccess.Tables.Servers
                            where Operators.CompareString(s.ServerName.ToUpperInvariant(),
                                DorleTra.MachineName.LocalMachine.ComputerNameUpper, false) == 0
                            select s;
                        // The first server whose upper-cased name matches the local computer name
                        // exactly is chosen; with no match, the fallback below takes the first
                        // row.
                        SchedulerRow = (from s in ExpectedRows select s).FirstOrDefault();
                        if (SchedulerRow == null)
                        {
                            // Settle for something.
                            SchedulerRow = Globals.cSyncDBAccess.Tables.Servers[0];
                        }
                    }

                    DataTable RefDT = new DataTable();
                    DataTable NoTable = null;
                    SqlCommand SqlCmd = null;
                    OleDbCommand OleDbCmd = null;
                    RowCount = 0;
                    // Loads the distinct job and root-path pairs that still use AgentId 0 into
                    // RefDT, only to list them in the alert. RowCount is reset first because it is
                    // passed by ref.
                    Globals.cAdoNet.FillDataTable(
                        "Select Distinct rr.RelationName, rr.RelationId, rp.RootNumber, rp.RootPath from " +
                        "RelationRoots as rr inner join RootPaths as rp on rp.RelationId = rr.RelationId " +
                        "Where rp.AgentId = 0 ",
                        ref NoTable, CommandType.Text, 600,
                        null, null, false,
                        RefDT, ref RowCount, ref SqlCmd, ref OleDbCmd, false);
                    StringBuilder RefsToFix = new StringBuilder(4096);
                    // Each affected pair adds a line break followed by "Job=..., Root Path=...".
                    foreach (DataRow row in RefDT.Rows)
                    {
                        RefsToFix.Append("\r\n");
                        RefsToFix.AppendFormat("Job={0}, Root Path={1}", Conversions.ToString(row["RelationName"]),
                            Conversions.ToString(row["RootPath"]));
                    }

                    if (MultipleSchedulerRows)
                    {
                        RefsToFix.Append("\r\n");
                        RefsToFix.AppendLine(
                            "You have multiple Schedulers defined, but the jobs listed will be changed to access only one of those servers. Please review your jobs to ensure they are referencing the intended servers. ");
                    }

                    // The alert's result is not checked, so the updates below always follow it.
                    Globals.g_WPFThemes.DisplayAlert(
                        $"You have Jobs that reference a \"local agent\", a practice that is no longer permitted. The Jobs listed below will be altered to reference '{SchedulerRow.ServerName}' as an agent. \r\n{RefsToFix}");


                    ArrParams = null;
                    // The first update: drive-letter paths, whose second character is ':', take
                    // their own ServerId as the agent when it is nonzero. Jet uses mid and other
                    // engines use substring, both counting from 1. For example "C:\Data" matches
                    // and "\\srv\share" does not.
                    if (Globals.cAdoNet.IsJet)
                    {
                        Globals.cAdoNet.ExecuteCmd(
                            "Update RootPaths Set AgentId=ServerId where AgentId=0 and ServerId<>0 and mid(RootPath,2,1)=':' ",
                            System.Data.CommandType.Text, 600, null, null, ref ArrParams, false);
                    }
                    else
                    {
                        Globals.cAdoNet.ExecuteCmd(
                            "Update RootPaths Set AgentId=ServerId where AgentId=0 and ServerId<>0 and substring(RootPath,2,1)=':' ",
                            System.Data.CommandType.Text, 600, null, null, ref ArrParams, false);
                    }

                    // The second update sends every row still at AgentId 0, such as UNC paths or
                    // rows with ServerId 0, to the chosen scheduler. It must run after the
                    // drive-letter update, or those paths would go to the scheduler too.
                    ArrParams = null;
                    Globals.cAdoNet.ExecuteCmd(
                        $"Update RootPaths Set AgentId={SchedulerRow.ServerId} where AgentId=0 ",
                        System.Data.CommandType.Text, 600, null, null, ref ArrParams, false);
                    // The third update fills ServerId 0 from AgentId, which by now is nonzero for
                    // the rows that had AgentId 0. It is the same update the else branch runs.
                    ArrParams = null;
                    Globals.cAdoNet.ExecuteCmd(
                        "Update RootPaths Set ServerId=AgentId where ServerId=0 ",
                        System.Data.CommandType.Text, 600, null, null, ref ArrParams, false);

                    // Per the alert text, AgentReg1 and AgentReg2 hold the user name and password.
                    // An empty one only triggers a warning; the updates above are already done.
                    if (Strings.Len(SchedulerRow.AgentReg1) == 0 || Strings.Len(SchedulerRow.AgentReg2) == 0)
                    {
                        Globals.g_WPFThemes.DisplayAlert(
                            $"'{SchedulerRow.ServerName}' was chosen to be used for your old \"Local agents\", but it lacks a user name and password. You must update this agent configuration to supply these values or your jobs will fail. ");
                    }
                }
                else
                {
                    ArrParams = null;
                    Globals.cAdoNet.ExecuteCmd(
                        "Update RootPaths Set ServerId=AgentId where ServerId=0 ",
                        System.Data.CommandType.Text, 600, null, null, ref ArrParams, false);
                }
            }
            catch (Exception e)

            {
                Exception ex = e; Globals.g_WPFThemes.DebugNotify(ex, null, "", "");
            }
            finally
            {
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId);
            }
        }

        /// <summary>
        /// Bit flags for server state in the ServersFlags_Before71 layout. Bits 0x1000 to 0x2000
        /// and 0x8000 to 0x40000 have no names. ValidAllLicenses adds single distinct bits, so +
        /// acts like |: 0x1+0x4+0x10+0x80+0x100+0x400+0x800+0x80000 = 0x80D95.
        /// </summary>
        [Flags]
        private enum ServersFlags_Before71
        {
            ValidStdLic = 0x1,
            Workstation = 0x2,
            ValidBlockLevel = 0x4,
            AgentRunning = 0x8,
            ValidMProLic = 0x10,
            DFS_Root = 0x20,
            FTP = 0x40,
            ValidAgentLic = 0x80,
            ValidArchiveLic = 0x100,
            LockingDriverInstalled = 0x200,
            ValidSQLProtect = 0x400,
            ValidSQLProtectPro = 0x800,
            ArchiveSource = 0x4000,
            ValidLocking = 0x80000,
            UsesBlockLevel = 0x100000,
            UsesLocking = 0x200000,
            UsesAgent = 0x400000,
            RequiresActivation = 0x800000,
            UsesSQLProtect = 0x1000000,
            ValidAllLicenses = ValidStdLic + ValidBlockLevel + ValidMProLic + ValidAgentLic + ValidArchiveLic +
                               ValidSQLProtect + ValidSQLProtectPro + ValidLocking
        }

        /// <summary>
        /// Options combine bitwise; bits 0x1 and 0x2 are not named. For example, OpenExistingDB |
        /// CopyIsSQL = 0xC.
        /// </summary>
        [Flags]
        public enum SyncUtilOptions
        {
            None = 0,
            OpenExistingDB = 0x4,
            CopyIsSQL = 0x8,
            AskDBOpenType = 0x10,
            AskLockFilePath = 0x20
        }

        /// <summary>
        /// Holds license counts and name lists. A default instance has null arrays and an
        /// Expiration of DateTime.MinValue until Initialize runs.
        /// </summary>
        internal struct MELRADEX_LicenseSummary
        {
            public int Product;
            public int Servers;
            public int Workstations;
            public int TrialServers;
            public int TrialWrksta;
            public int UsedServers;
            public int UsedWrksta;
            public int UsedUndetermined;
            public DateTime Expiration;
            public int Options;
            public string[] ServerNames;
            public string[] WrkstaNames;
            public string[] UnlicServerNames;
            public string[] UnlicWrkstaNames;

            /// <summary>
            /// Sets each name array to an empty array rather than null, so callers can read Length
            /// or enumerate them without a null check.
            /// </summary>
            public void Initialize()
            {
                ServerNames = new string[0];
                WrkstaNames = new string[0];
                UnlicServerNames = new string[0];
                UnlicWrkstaNames = new string[0];
            }
        }

        /// <summary>
        /// Values start at 1, so 0 has no name. None and poInvalidDBNoPrompt both equal PromptNever
        /// (2), and SyncDB and DefaultDB both equal PromptOnError (3). A switch or comparison
        /// cannot tell these aliases apart.
        /// </summary>
        public enum PromptOptions
        {
            PromptAlways = 1,
            PromptNever,
            PromptOnError,
            /// <summary>Services: no prompt, whatever the database's state.</summary>
            None = PromptNever,
            poInvalidDBNoPrompt = PromptNever,
            /// <summary>Prompt for the sync database, or for the default one, only when the named one fails.</summary>
            SyncDB = PromptOnError,
            DefaultDB = PromptOnError
        }

        /// <summary>
        /// The values match the Win32 process priority class constants, so a stored value maps
        /// straight onto a Windows priority class.
        /// </summary>
        private enum OldTaskPriorities
        {
            NORMAL_PRIORITY_CLASS = 0x20,
            IDLE_PRIORITY_CLASS = 0x40,
            HIGH_PRIORITY_CLASS = 0x80,
            REALTIME_PRIORITY_CLASS = 0x100,
            BELOW_NORMAL_PRIORITY_CLASS = 0x4000,
            ABOVE_NORMAL_PRIORITY_CLASS = 0x8000
        }

        /// <summary>
        /// A plain mutable holder with default-constructed fields: 0 for the numbers and null for
        /// AlertUserId. AlertThreshold is a short and ScheduleType a byte, so they cannot hold
        /// values above 32767 or 255.
        /// </summary>
        private class AlertFilterUpgrade
        {
            private int _ScheduleId;
            private string _AlertUserId;
            private short _AlertThreshold;
            private byte _ScheduleType;
            public AlertFilterUpgrade()
            {
            }

            public int ScheduleId
            {
                get => _ScheduleId;
                set => _ScheduleId = value;
            }

            public string AlertUserId
            {
                get => _AlertUserId;
                set => _AlertUserId = value;
            }

            public short AlertThreshold
            {
                get => _AlertThreshold;
                set => _AlertThreshold = value;
            }

            public byte ScheduleType
            {
                get => _ScheduleType;
                set => _ScheduleType = value;
            }
        }
    }
}
