// The library's shared state: the open connections, data access objects and dialog theme that
// MELRADEXSyncUtil and its windows share, with two small helpers.
using System;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using MELRADEXDBLib4;

namespace SyncUtilLib
{
    using MELRADEXMsgManager4 = global::MELRADEXMsgManager4.MELRADEXMsgManager4;

    internal static class Globals
    {
        internal static MELRADEXAdoNet cAdoNet;
        /// <summary>The source database while a copy or upgrade runs.</summary>
        internal static MELRADEXAdoNet cOldAdoNet;
        internal static SyncDBLib.SyncDBAccess cSyncDBAccess;
        internal static SyncCommonLib.SyncCommon cSyncCommon;
        internal static MELRADEXWPFLib.WPFTheme g_WPFThemes;
        internal static OleDbConnection OldDB_OleConnection;
        internal static SqlConnection OldDB_SQLConnection;
        /// <summary>The task the Welcome window shows: 6 an upgrade, 8 a copy.</summary>
        internal static int UtilDialog;
        /// <summary>Set by the Welcome window's Cancel button; the copy stops at its next check.</summary>
        internal static volatile bool CancelRequested;
        internal static DateTime g_DBCopyStart;

        /// <summary>Records an unexpected exception and tells the user of it.</summary>
        internal static void AssertDebugNotify(Exception ex)
        {
            g_WPFThemes.DebugNotify(ex, null, "", "");
        }

        /// <summary>Deletes a file, retrying once a second for up to 20 seconds while it is held open.</summary>
        internal static void DeleteFileWithRetry(string FilePath)
        {
            DateTime giveUp = DateTime.UtcNow.AddSeconds(20);
            while (true)
            {
                try
                {
                    File.Delete(FilePath);
                    return;
                }
                catch (IOException) when (DateTime.UtcNow < giveUp)
                {
                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_Sleep(1000, false);
                }
            }
        }
    }
}
