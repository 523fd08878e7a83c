/*
 * Holds the state for copying or upgrading a database: target server, failover server and database
 * names, copy-direction flags, backup paths, and collections of server ids and alert filters
 * gathered for an upgrade. Two BackgroundWorker properties re-wire their DoWork and
 * RunWorkerCompleted handlers whenever a worker is assigned, so copy and upgrade work can run on a
 * background thread and report back through handler methods of this class. Both constructors empty
 * the string fields, create empty collections, store the common object in the message manager's
 * static, and set the global theme. A theme is required unless the common object reports no user
 * interface.
 */
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using DorleTra;
using MELRADEXDBLib4;
using MELRADEXEnumLib;
using System.Windows;
using MELRADEXWPFLib;
namespace SyncUtilLib
{
    using MELRADEXMsgManager4 = global::MELRADEXMsgManager4.MELRADEXMsgManager4;

    public partial class MELRADEXSyncUtil : IDisposable
    {
        private const string ModuleName = "SPISyncUtil";

        private const int m_CurrentDBVersion = 81;
        private bool m_AbortSyncOpen; 
        private bool m_ChangeSyncOpen;
        private Welcome m_WelcomeForm;

        private int m_RecCount;
        private string m_OldDataSource;
        private string m_NewDataSource;
        private string m_NewSQLServer;
        private string m_NewSQLFailServer;

        private string m_NewSQLDatabase;
        private string m_NewRegister1;
        private string m_NewRegister2;
        private bool m_CopyToExistingDB;
        private bool m_CopyFromExistingDB;
        private string m_NewDBFormat;
        private string m_BackupDBPath;
        private bool m_MonitorUpgrade;
        private bool m_MonitorHeld;
        private string m_BakDatabasePath;
        private string m_TruncatedText;
        private bool m_TraceRequested;

        /// <summary>
        /// The attribute ties this backing field to the m_BackgroundCopy property, whose setter
        /// keeps the event handlers attached.
        /// </summary>
        [AccessedThroughProperty("m_BackgroundCopy")]
        private BackgroundWorker _m_BackgroundCopy;

        [AccessedThroughProperty("m_UpgradeDatabase")]
        private BackgroundWorker _m_UpgradeDatabase;

        private Exception m_CopyError;

        private DorleTra.MELRADEXCommon.EventSeverity m_V7DefaultAlertThreshold;

        private string m_V7DefaultAlertName;
        private List<int> m_SchedulerServerIds;
        private int m_LocalAgentId;
        private Dictionary<int, int> m_ServerIdsToReplace;
        private List<AlertFilterUpgrade> m_AlertFiltersToUpgrade;

        /// <summary>
        /// Always assign through this property, not the field, or the handlers are not attached.
        /// </summary>
        private BackgroundWorker m_BackgroundCopy
        {
            get
            {
                return _m_BackgroundCopy;
            }

            // Synchronized locks on the instance, so two threads assigning workers cannot
            // interleave detaching and attaching.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                DoWorkEventHandler value2 = m_BackgroundCopy_DoWork;
                RunWorkerCompletedEventHandler value3 = m_BackgroundCopy_RunWorkerCompleted;
                BackgroundWorker backgroundThread = _m_BackgroundCopy;
                // Handlers are detached from the old worker first, so it no longer calls into this
                // class. Assigning the same worker twice detaches then reattaches, leaving each
                // handler attached once.
                if (backgroundThread != null)
                {
                    backgroundThread.DoWork -= value2;
                    backgroundThread.RunWorkerCompleted -= value3;
                }
                _m_BackgroundCopy = value;
                backgroundThread = _m_BackgroundCopy;
                // Assigning null only detaches, leaving no worker wired.
                if (backgroundThread != null)
                {
                    backgroundThread.DoWork += value2;
                    backgroundThread.RunWorkerCompleted += value3;
                }
            }
        }

        /// <summary>
        /// Same wiring pattern as m_BackgroundCopy, for the upgrade worker and its handlers.
        /// </summary>
        private BackgroundWorker m_UpgradeDatabase
        {
            get
            {
                return _m_UpgradeDatabase;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                DoWorkEventHandler value2 = m_UpgradeDatabase_DoWork;
                RunWorkerCompletedEventHandler value3 = m_UpgradeDatabase_RunWorkerCompleted;
                BackgroundWorker backgroundThread = _m_UpgradeDatabase;
                if (backgroundThread != null)
                {
                    backgroundThread.DoWork -= value2;
                    backgroundThread.RunWorkerCompleted -= value3;
                }
                _m_UpgradeDatabase = value;
                backgroundThread = _m_UpgradeDatabase;
                if (backgroundThread != null)
                {
                    backgroundThread.DoWork += value2;
                    backgroundThread.RunWorkerCompleted += value3;
                }
            }
        }

        /// <summary>
        /// Constructor for use without a user interface. It builds its own theme instead of taking
        /// one.
        /// </summary>
        public MELRADEXSyncUtil(DorleTra.MELRADEXCommon clsMELRADEX)
        {
            m_NewDataSource = "";
            m_NewSQLServer = "";
            m_NewSQLFailServer = "";
            m_NewSQLDatabase = "";
            m_NewRegister1 = "";
            m_NewRegister2 = "";

            m_TruncatedText = "";
            m_CopyError = null;
            m_V7DefaultAlertThreshold = MELRADEXCommon.EventSeverity.Major;
            m_V7DefaultAlertName = "";
            m_SchedulerServerIds = new List<int>();

            m_ServerIdsToReplace = new Dictionary<int, int>();

            m_AlertFiltersToUpgrade = new List<AlertFilterUpgrade>();

            // The message manager field is static, so the common object is shared by all instances
            // and the last constructor to run sets it. It is assigned before the check below, so
            // it stays set even when the constructor throws.
            MELRADEXMsgManager4.cMELRADEX = clsMELRADEX;
            // Throws when the common object reports that a user interface exists, since that case
            // must use the constructor taking a theme.
            if (!MELRADEXMsgManager4.cMELRADEX.NoUserInterface)
            {
                throw new ApplicationException("A reference to SPIWPFLib.WPFTheme must be passed to SPISyncUtil if there is a user interface. ");
            }

            Globals.g_WPFThemes = new WPFTheme(MELRADEXMsgManager4.cMELRADEX, null, "");


        }


        /// <summary>
        /// Constructor that takes a theme. A null theme is accepted only when the common object
        /// reports no user interface.
        /// </summary>
        public MELRADEXSyncUtil(DorleTra.MELRADEXCommon clsMELRADEX, MELRADEXWPFLib.WPFTheme ThemesClass)
        {
            m_NewDataSource = "";
            m_NewSQLServer = "";
            m_NewSQLFailServer = "";
            m_NewSQLDatabase = "";
            m_NewRegister1 = "";
            m_NewRegister2 = "";

            m_TruncatedText = "";
            m_CopyError = null;
            m_V7DefaultAlertThreshold = MELRADEXCommon.EventSeverity.Major;
            m_V7DefaultAlertName = "";
            m_SchedulerServerIds = new List<int>();

            m_ServerIdsToReplace = new Dictionary<int, int>();

            m_AlertFiltersToUpgrade = new List<AlertFilterUpgrade>();

            MELRADEXMsgManager4.cMELRADEX = clsMELRADEX;
            // The global is assigned before the check, so a null theme is stored even when an
            // exception follows.
            Globals.g_WPFThemes = ThemesClass;
            if (ThemesClass == null)
            {
                if (!MELRADEXMsgManager4.cMELRADEX.NoUserInterface)
                {
                    throw new ApplicationException("A reference to SPIWPFLib.WPFTheme must be passed to SPISyncUtil if there is a user interface. ");
                }
            }

            // Reached only when the checks above pass, so nothing is sent through the message
            // manager when the constructor throws.
            MELRADEXMsgManager4.MELRADEX_MsgToken(-858260444037979373L, true);
        }
    }
}
