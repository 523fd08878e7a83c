' Keeps one SQL Server and one OLE DB data adapter per table and gives callers a locked way to
' build, fill, update and free them. A DataTable's type name selects its adapter pair from the
' properties. DataAdapterInit, DataAdapterFill, DataAdapterUpdate, DataAdapterFree and
' SetSelectCommandText each take m_LockAdapters, look up the pair, pass it to the MELRADEXAdoNet
' object from cADONet, and store back any change. The constructor must run first, because it sets
' the shared cMELRADEX that every routine uses for RoutinePush and RoutinePop. The MELRADEXAdoNet
' is either supplied by the caller or built lazily, and only a lazily built one is disposed here.
' DeleteHistory removes a relation's history rows, and Dispose frees the stored adapters and
' Tables and then closes the lock.
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Threading
Imports MELRADEXDBLib4
Imports DorleTra

''' <summary>
''' Each supported table has a matching pair of adapter properties, named daSQL&lt;Table&gt; and
''' daOle&lt;Table&gt;. The select cases in DataAdapterGet and DataAdapterSet tie a table to its
''' pair, so adding a table means adding its two properties and a case in both methods.
''' </summary>
Public Class SyncDBAccess
    Implements IDisposable

#Region " Class Variables, Properties "
    Const ModuleName = "SyncDBAccess"

    ''' <summary>
    ''' Starts True, and DataAdapterInit sets it to False when initialising any adapter fails.
    ''' </summary>
    Property AllowDBUse As Boolean = True
    ''' <summary>
    ''' Created with the object and passed to cADONet.DataAdapterFill. DataAdapterFreeAll disposes
    ''' it and sets it to Nothing.
    ''' </summary>
    Property Tables As New DBTables

    'Table data adapters - these are connected to one and only one table during run time.
    'All other use of table data adapters (ie updating or initializing a table data adapter
    ' with a new table) is done on local data tables to prevent contention problems on these
    ' global data adapters.

    Property daSQLAgentAdapters As SqlDataAdapter
    Property daOleAgentAdapters As OleDbDataAdapter
    Property daSQLAgentConfigs As SqlDataAdapter
    Property daOleAgentConfigs As OleDbDataAdapter
    Property daSQLAgentConnections As SqlDataAdapter
    Property daOleAgentConnections As OleDbDataAdapter
    Property daSQLAlertData As SqlDataAdapter
    Property daOleAlertData As OleDbDataAdapter
    Property daSQLAlertDefns As SqlDataAdapter
    Property daOleAlertDefns As OleDbDataAdapter
    Property daSQLAlertFilters As SqlDataAdapter
    Property daOleAlertFilters As OleDbDataAdapter
    Property daSQLAlerts As SqlDataAdapter
    Property daOleAlerts As OleDbDataAdapter
    Property daSQLArchiveRuleIntervals As SqlDataAdapter
    Property daOleArchiveRuleIntervals As OleDbDataAdapter
    Property daSQLArchiveRules As SqlDataAdapter
    Property daOleArchiveRules As OleDbDataAdapter
    Property daSQLDesktopFolders As SqlDataAdapter
    Property daOleDesktopFolders As OleDbDataAdapter
    Property daSQLFtpProfiles As SqlDataAdapter
    Property daOleFtpProfiles As OleDbDataAdapter
    Property daSQLJobDefinitions As SqlDataAdapter
    Property daOleJobDefinitions As OleDbDataAdapter
    Property daSQLJobLog As SqlDataAdapter
    Property daOleJobLog As OleDbDataAdapter
    Property daSQLJobStatistics As SqlDataAdapter
    Property daOleJobStatistics As OleDbDataAdapter
    Property daSQLLicenses As SqlDataAdapter
    Property daOleLicenses As OleDbDataAdapter
    Property daSQLMonitorIntervals As SqlDataAdapter
    Property daOleMonitorIntervals As OleDbDataAdapter
    Property daSQLPreview As SqlDataAdapter
    Property daOlePreview As OleDbDataAdapter
    Property daSQLPriorityDefinitions As SqlDataAdapter
    Property daOlePriorityDefinitions As OleDbDataAdapter
    Property daSQLQueue As SqlDataAdapter
    Property daOleQueue As OleDbDataAdapter
    Property daSQLRelationRoots As SqlDataAdapter
    Property daOleRelationRoots As OleDbDataAdapter
    Property daSQLRelationAgents As SqlDataAdapter
    Property daOleRelationAgents As OleDbDataAdapter
    Property daSQLRelationRulePaths As SqlDataAdapter
    Property daOleRelationRulePaths As OleDbDataAdapter
    Property daSQLRelationRules As SqlDataAdapter
    Property daOleRelationRules As OleDbDataAdapter
    Property daSQLRootPaths As SqlDataAdapter
    Property daOleRootPaths As OleDbDataAdapter
    Property daSQLSchedules As SqlDataAdapter
    Property daOleSchedules As OleDbDataAdapter
    Property daSQLSecurity As SqlDataAdapter
    Property daOleSecurity As OleDbDataAdapter
    Property daSQLServers As SqlDataAdapter
    Property daOleServers As OleDbDataAdapter
    Property daSQLSmtpProfiles As SqlDataAdapter
    Property daOleSmtpProfiles As OleDbDataAdapter

    'Data Adapters with storage locations that are not yet used
    Property daSQLNodes As SqlDataAdapter
    Property daOleNodes As OleDbDataAdapter
    Property daSQLFileActions As SqlDataAdapter
    Property daOleFileActions As OleDbDataAdapter
    Property daSQLFileHistory As SqlDataAdapter
    Property daOleFileHistory As OleDbDataAdapter

    'Data adapters for the MELRADEX_Control Table
    Property daSQLMELRADEX_Control As SqlDataAdapter
    Property daOleMELRADEX_Control As OleDbDataAdapter

    ''' <summary>
    ''' Unnamed Mutex created in New that guards the adapter properties. A Mutex belongs to the
    ''' thread that acquires it and can be re-entered by that thread. This is what lets
    ''' DataAdapterFreeAll hold it while each DataAdapterFree call waits on it again. Every WaitOne
    ''' is paired with a ReleaseMutex in a Finally on the same thread.
    ''' </summary>
    Dim m_LockAdapters As Mutex
#End Region

    ''' <summary>
    ''' Disposes every stored adapter and then Tables itself, holding m_LockAdapters for the whole
    ''' sequence. Errors are reported through MELRADEX_AssertNotify and not rethrown, so callers
    ''' such as Dispose carry on.
    ''' </summary>
    Public Sub DataAdapterFreeAll()
        Dim RtnLevel As Integer

        Try
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.DataAdapterFreeAll", -2)
            ' Holding the lock across the whole loop means no other thread can initialise an
            ' adapter between two frees.
            m_LockAdapters.WaitOne()

            ' Returning here still runs the Finally, so the mutex is released. A second call after
            ' a completed free always ends here, because Tables was set to Nothing.
            If Tables Is Nothing Then Return

            ' Each call re-enters the mutex this thread already owns. Tables whose adapter pair is
            ' already empty return before any locking.
            DataAdapterFree(Tables.AgentAdapters)
            DataAdapterFree(Tables.AgentConfigs)
            DataAdapterFree(Tables.AgentConnections)
            DataAdapterFree(Tables.AlertData)
            DataAdapterFree(Tables.AlertDefns)
            DataAdapterFree(Tables.AlertFilters)
            DataAdapterFree(Tables.Alerts)
            DataAdapterFree(Tables.ArchiveRuleIntervals)
            DataAdapterFree(Tables.ArchiveRules)
            DataAdapterFree(Tables.DesktopFolders)
            DataAdapterFree(Tables.FileActions)
            DataAdapterFree(Tables.FileHistory)
            DataAdapterFree(Tables.FtpProfiles)
            DataAdapterFree(Tables.JobDefinitions)
            DataAdapterFree(Tables.JobLog)
            DataAdapterFree(Tables.JobStatistics)
            DataAdapterFree(Tables.Licenses)
            DataAdapterFree(Tables.MonitorIntervals)
            DataAdapterFree(Tables.Nodes)
            DataAdapterFree(Tables.Preview)
            DataAdapterFree(Tables.PriorityDefinitions)
            DataAdapterFree(Tables.Queue)
            DataAdapterFree(Tables.RelationRoots)
            DataAdapterFree(Tables.RelationRulePaths)
            DataAdapterFree(Tables.RelationRules)
            DataAdapterFree(Tables.RootPaths)
            DataAdapterFree(Tables.Schedules)
            DataAdapterFree(Tables.Security)
            DataAdapterFree(Tables.Servers)
            DataAdapterFree(Tables.SmtpProfiles)
            DataAdapterFree(Tables.MELRADEX_Control)

            'Now delete the Tables
            Tables.Dispose()
            ' Clearing the reference makes later calls to this method return early at the Tables
            ' check.
            Tables = Nothing
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            m_LockAdapters.ReleaseMutex()
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a table to its stored adapter pair by dropping the last 9 characters of its type name.
    ''' It returns the cleaned name and both adapters ByRef, and either adapter may be Nothing.
    ''' </summary>
    Private Sub DataAdapterGet(Tbl As DataTable, ByRef TableName As String, ByRef daSQL As SqlDataAdapter, ByRef daOle As OleDbDataAdapter)
        TableName = Tbl.GetType.Name
        ' For example, "JobLogDataTable" has 15 characters, and Left keeps the first 6, giving
        ' "JobLog". A type name shorter than 9 characters makes the length negative, and Left
        ' throws.
        TableName = Left(TableName, Len(TableName) - 9)
        Select Case TableName
            Case "AgentAdapters" : daSQL = daSQLAgentAdapters : daOle = daOleAgentAdapters
            Case "AgentConfigs" : daSQL = daSQLAgentConfigs : daOle = daOleAgentConfigs
            Case "AgentConnections" : daSQL = daSQLAgentConnections : daOle = daOleAgentConnections
            Case "AlertData" : daSQL = daSQLAlertData : daOle = daOleAlertData
            Case "AlertDefns" : daSQL = daSQLAlertDefns : daOle = daOleAlertDefns
            Case "AlertFilters" : daSQL = daSQLAlertFilters : daOle = daOleAlertFilters
            Case "Alerts" : daSQL = daSQLAlerts : daOle = daOleAlerts
            Case "ArchiveRuleIntervals" : daSQL = daSQLArchiveRuleIntervals : daOle = daOleArchiveRuleIntervals
            Case "ArchiveRules" : daSQL = daSQLArchiveRules : daOle = daOleArchiveRules
            Case "DesktopFolders" : daSQL = daSQLDesktopFolders : daOle = daOleDesktopFolders
            Case "FileActions" : daSQL = daSQLFileActions : daOle = daOleFileActions
            Case "FileHistory" : daSQL = daSQLFileHistory : daOle = daOleFileHistory
            Case "FtpProfiles" : daSQL = daSQLFtpProfiles : daOle = daOleFtpProfiles
            Case "JobDefinitions" : daSQL = daSQLJobDefinitions : daOle = daOleJobDefinitions
            Case "JobLog" : daSQL = daSQLJobLog : daOle = daOleJobLog
            Case "JobStatistics" : daSQL = daSQLJobStatistics : daOle = daOleJobStatistics
            Case "Licenses" : daSQL = daSQLLicenses : daOle = daOleLicenses
            Case "MonitorIntervals" : daSQL = daSQLMonitorIntervals : daOle = daOleMonitorIntervals
            Case "Nodes" : daSQL = daSQLNodes : daOle = daOleNodes
            Case "Preview" : daSQL = daSQLPreview : daOle = daOlePreview
            Case "PriorityDefinitions" : daSQL = daSQLPriorityDefinitions : daOle = daOlePriorityDefinitions
            Case "Queue" : daSQL = daSQLQueue : daOle = daOleQueue
            Case "RelationRoots" : daSQL = daSQLRelationRoots : daOle = daOleRelationRoots
            Case "RelationAgents" : daSQL = daSQLRelationAgents : daOle = daOleRelationAgents
            Case "RelationRulePaths" : daSQL = daSQLRelationRulePaths : daOle = daOleRelationRulePaths
            Case "RelationRules" : daSQL = daSQLRelationRules : daOle = daOleRelationRules
            Case "RootPaths" : daSQL = daSQLRootPaths : daOle = daOleRootPaths
            Case "Schedules" : daSQL = daSQLSchedules : daOle = daOleSchedules
            Case "Security" : daSQL = daSQLSecurity : daOle = daOleSecurity
            Case "Servers" : daSQL = daSQLServers : daOle = daOleServers
            Case "SmtpProfiles" : daSQL = daSQLSmtpProfiles : daOle = daOleSmtpProfiles
            Case "MELRADEX_Control" : daSQL = daSQLMELRADEX_Control : daOle = daOleMELRADEX_Control
            ' Any table type without a case throws, with the stripped name appended to the
            ' message.
            Case Else : Throw New ApplicationException(MELRADEX_Msg(2843) & TableName)
        End Select
    End Sub

    ''' <summary>
    ''' Mirror of DataAdapterGet that writes the pair back into the properties. Passing Nothing for
    ''' both clears that table's pair.
    ''' </summary>
    Private Sub DataAdapterSet(Tbl As DataTable, daSQL As SqlDataAdapter, daOle As OleDbDataAdapter)
        Dim TableName As String
        TableName = Tbl.GetType.Name
        TableName = Left(TableName, Len(TableName) - 9)
        Select Case TableName
            Case "AgentAdapters" : daSQLAgentAdapters = daSQL : daOleAgentAdapters = daOle
            Case "AgentConfigs" : daSQLAgentConfigs = daSQL : daOleAgentConfigs = daOle
            Case "AgentConnections" : daSQLAgentConnections = daSQL : daOleAgentConnections = daOle
            Case "AlertData" : daSQLAlertData = daSQL : daOleAlertData = daOle
            Case "AlertDefns" : daSQLAlertDefns = daSQL : daOleAlertDefns = daOle
            Case "AlertFilters" : daSQLAlertFilters = daSQL : daOleAlertFilters = daOle
            Case "Alerts" : daSQLAlerts = daSQL : daOleAlerts = daOle
            Case "ArchiveRuleIntervals" : daSQLArchiveRuleIntervals = daSQL : daOleArchiveRuleIntervals = daOle
            Case "ArchiveRules" : daSQLArchiveRules = daSQL : daOleArchiveRules = daOle
            Case "DesktopFolders" : daSQLDesktopFolders = daSQL : daOleDesktopFolders = daOle
            Case "FileActions" : daSQLFileActions = daSQL : daOleFileActions = daOle
            Case "FileHistory" : daSQLFileHistory = daSQL : daOleFileHistory = daOle
            Case "FtpProfiles" : daSQLFtpProfiles = daSQL : daOleFtpProfiles = daOle
            Case "JobDefinitions" : daSQLJobDefinitions = daSQL : daOleJobDefinitions = daOle
            Case "JobLog" : daSQLJobLog = daSQL : daOleJobLog = daOle
            Case "JobStatistics" : daSQLJobStatistics = daSQL : daOleJobStatistics = daOle
            Case "Licenses" : daSQLLicenses = daSQL : daOleLicenses = daOle
            Case "MonitorIntervals" : daSQLMonitorIntervals = daSQL : daOleMonitorIntervals = daOle
            Case "Nodes" : daSQLNodes = daSQL : daOleNodes = daOle
            Case "Preview" : daSQLPreview = daSQL : daOlePreview = daOle
            Case "PriorityDefinitions" : daSQLPriorityDefinitions = daSQL : daOlePriorityDefinitions = daOle
            Case "Queue" : daSQLQueue = daSQL : daOleQueue = daOle
            Case "RelationRoots" : daSQLRelationRoots = daSQL : daOleRelationRoots = daOle
            Case "RelationAgents" : daSQLRelationAgents = daSQL : daOleRelationAgents = daOle
            Case "RelationRulePaths" : daSQLRelationRulePaths = daSQL : daOleRelationRulePaths = daOle
            Case "RelationRules" : daSQLRelationRules = daSQL : daOleRelationRules = daOle
            Case "RootPaths" : daSQLRootPaths = daSQL : daOleRootPaths = daOle
            Case "Schedules" : daSQLSchedules = daSQL : daOleSchedules = daOle
            Case "Security" : daSQLSecurity = daSQL : daOleSecurity = daOle
            Case "Servers" : daSQLServers = daSQL : daOleServers = daOle
            Case "SmtpProfiles" : daSQLSmtpProfiles = daSQL : daOleSmtpProfiles = daOle
            Case "MELRADEX_Control" : daSQLMELRADEX_Control = daSQL : daOleMELRADEX_Control = daOle
            Case Else : Throw New ApplicationException(MELRADEX_Msg(2844) & TableName)
        End Select
    End Sub

    ''' <summary>
    ''' BuildCmds, LoadSchema and SelectStmt are passed unchanged to cADONet.DataAdapterInit.
    ''' Whatever adapters that call leaves in the local variables are then stored for the table.
    ''' </summary>
    Public Sub DataAdapterInit(Tbl As DataTable, Optional BuildCmds As Boolean = True, Optional LoadSchema As Boolean = False, Optional SelectStmt As String = "")
        Dim daSQL As SqlDataAdapter = Nothing
        Dim daOle As OleDbDataAdapter = Nothing
        Dim RtnLevel As Integer
        Dim TableName As String = ""

        Try
            ' The lock is held from lookup through DataAdapterSet, so no other thread can read or
            ' replace the pair while it is being rebuilt.
            m_LockAdapters.WaitOne()

            DataAdapterGet(Tbl, TableName, daSQL, daOle)

            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.DataAdapterInit " & TableName, -2)

            cADONet.DataAdapterInit(Tbl, BuildCmds, daSQL, daOle, LoadSchema, SelectStmt)

            DataAdapterSet(Tbl, daSQL, daOle)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            ' A failed initialisation clears AllowDBUse before the exception is rethrown.
            AllowDBUse = False
            Throw
        Finally
            m_LockAdapters.ReleaseMutex()
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Append and the ByRef RecordsLoaded count are passed straight to cADONet.DataAdapterFill,
    ''' together with the shared Tables set.
    ''' </summary>
    Public Sub DataAdapterFill(Tbl As DataTable, Optional Append As Boolean = False, Optional ByRef RecordsLoaded As Integer = 0)
        Dim daSQL As SqlDataAdapter = Nothing
        Dim daOle As OleDbDataAdapter = Nothing
        Dim RtnLevel As Integer
        Dim TableName As String = ""

        Try
            m_LockAdapters.WaitOne()

            DataAdapterGet(Tbl, TableName, daSQL, daOle)

            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.DataAdapterFill " & TableName, -2)

            cADONet.DataAdapterFill(Tbl, Tables, daSQL, daOle, Append, RecordsLoaded)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            m_LockAdapters.ReleaseMutex()
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the row count reported by cADONet.DataAdapterUpdate. On failure the exception is
    ''' rethrown, so no count is returned.
    ''' </summary>
    Public Function DataAdapterUpdate(Tbl As DataTable) As Integer
        Dim iRows As Integer
        Dim daSQL As SqlDataAdapter = Nothing
        Dim daOle As OleDbDataAdapter = Nothing
        Dim RtnLevel As Integer
        Dim TableName As String = ""

        Try
            m_LockAdapters.WaitOne()

            DataAdapterGet(Tbl, TableName, daSQL, daOle)

            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.DataAdapterUpdate " & TableName, -2)

            iRows = cADONet.DataAdapterUpdate(Tbl, daSQL, daOle)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            m_LockAdapters.ReleaseMutex()
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try

        Return iRows
    End Function

    ''' <summary>
    ''' Disposes a table's adapters and clears its stored pair. Both DataAdapterFreeAll and outside
    ''' callers use it.
    ''' </summary>
    Public Sub DataAdapterFree(Tbl As DataTable)
        Dim daSQL As SqlDataAdapter = Nothing
        Dim daOle As OleDbDataAdapter = Nothing
        Dim RtnLevel As Integer
        Dim TableName As String = ""

        DataAdapterGet(Tbl, TableName, daSQL, daOle)
        ' An unlocked first look skips the mutex and the trace push when there is nothing to free.
        If daSQL Is Nothing AndAlso daOle Is Nothing Then Return

        Try
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.DataAdapterFree " & TableName, -2)

            m_LockAdapters.WaitOne()
            ' The pair is read again under the lock, because another thread may have replaced it
            ' after the unlocked check.
            DataAdapterGet(Tbl, TableName, daSQL, daOle)

            ' The locals are set to Nothing after disposal so that DataAdapterSet clears the
            ' stored properties, rather than keeping disposed adapters.
            If daSQL IsNot Nothing Then daSQL.Dispose() : daSQL = Nothing
            If daOle IsNot Nothing Then daOle.Dispose() : daOle = Nothing

            DataAdapterSet(Tbl, daSQL, daOle)
        Catch ex As Exception
            ' Rethrown without MELRADEX_AssertErrAttach, unlike Init, Fill and Update.
            Throw
        Finally
            m_LockAdapters.ReleaseMutex()
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Changes only the select text of the stored adapter for the active provider. DataAdapterInit
    ''' must already have created that adapter and its SelectCommand for this table.
    ''' </summary>
    Public Sub SetSelectCommandText(Tbl As DataTable, CommandText As String)
        Dim daSQL As SqlDataAdapter = Nothing
        Dim daOle As OleDbDataAdapter = Nothing
        Dim RtnLevel As Integer
        Dim TableName As String = ""

        Try
            m_LockAdapters.WaitOne()
            DataAdapterGet(Tbl, TableName, daSQL, daOle)

            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.SetSelectCommandText " & TableName, -2)

            ' Only one of the two adapters is used, chosen by the provider that cADONet reports.
            If cADONet.IsSqlServer Then
                daSQL.SelectCommand.CommandText = CommandText
            Else
                daOle.SelectCommand.CommandText = CommandText
            End If
        Catch ex As Exception
            Throw
        Finally
            m_LockAdapters.ReleaseMutex()
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the adapter mutex first, outside the Try, so later routines always have one to wait
    ''' on. Where MELRADEX_IsVista is true, a missing per-user data folder is created and seeded
    ''' from the common application data folder.
    ''' </summary>
    Public Sub New(clsMELRADEX As MELRADEXCommon, Optional clsAdo As MELRADEXAdoNet = Nothing)
        Dim RtnLevel As Integer
        m_LockAdapters = New Mutex(False)

        Try
            ' This assignment comes before the first cMELRADEX call below.
            MELRADEXMsgManager4.cMELRADEX = clsMELRADEX
            ' This push uses cMELRADEX, so it depends on the assignment just above.
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.New", -2)

            ' A Nothing value here is allowed. The cADONet property then builds its own instance
            ' on first use.
            m_cADONet = clsAdo
            If cMELRADEX.MELRADEX_IsVista Then
                Dim sLocalDataFolder As String = cMELRADEX.SharedDataFolderForProductVersion
                If Not Directory.Exists(sLocalDataFolder) Then
                    'We need to create the data folder from all users to this user
                    Directory.CreateDirectory(sLocalDataFolder)
                    ' The common application data path and BaseFolderForProduct are joined by
                    ' plain concatenation, so any separator between them must come from
                    ' BaseFolderForProduct.
                    Dim sAllUserDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & cMELRADEX.BaseFolderForProduct
                    If Directory.Exists(sAllUserDataFolder) Then
                        'Does it have any files ending with ".xml"
                        Dim asFiles As String() = Directory.GetFiles(sLocalDataFolder, "*.xml")
                        If asFiles.Length = 0 Then
                            Try
                                ' A failed copy is recorded with MELRADEX_AssertErrAttach but not
                                ' rethrown. Construction still succeeds with the new, possibly
                                ' incomplete, per-user folder.
                                My.Computer.FileSystem.CopyDirectory(sAllUserDataFolder, sLocalDataFolder)
                            Catch ex As Exception
                                MELRADEX_AssertErrAttach(ex, "", "")
                            End Try
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the supplied MELRADEXAdoNet, or creates one on first access. m_LocalAdoNetClass
    ''' records that this object created it, so SetAdoNet and Dispose dispose only an instance built
    ''' here and never one passed in.
    ''' </summary>
    Public ReadOnly Property cADONet() As MELRADEXAdoNet
        Get
            If m_cADONet Is Nothing Then
                m_LocalAdoNetClass = True
                m_cADONet = New MELRADEXAdoNet(cMELRADEX)
                ' The lazily built instance has only empty connection information saved.
                m_cADONet.SaveConnectionInfo("", "", "")
            End If
            Return m_cADONet
        End Get
    End Property

    ''' <summary>
    ''' Swaps in a caller-owned MELRADEXAdoNet. A previously self-created instance is disposed
    ''' first. After this call the flag is False, so Dispose will leave the new instance alone.
    ''' </summary>
    Public Sub SetAdoNet(clsAdoNet As MELRADEXAdoNet)
        Dim RtnLevel As Integer
        Try
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.SetAdoNet", -2)
            If m_cADONet IsNot Nothing Then
                If m_LocalAdoNetClass Then
                    m_cADONet.Dispose()
                    m_cADONet = Nothing
                End If
            End If
            m_LocalAdoNetClass = False
            m_cADONet = clsAdoNet
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the full cleanup path, then stops the runtime from calling a finalizer for this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With FromFinalize True, it only logs a trace message and frees nothing. With False, adapters
    ''' and Tables are freed first, then a self-created MELRADEXAdoNet, and finally the mutex.
    ''' </summary>
    Protected Overridable Sub Dispose(FromFinalize As Boolean)
        Dim RtnLevel As Integer
        Try
            'Free all resources associated with this instance
            'If we end up in the finalize routine, generate a trace message
            If FromFinalize Then
                ' Returning before the full cleanup path means adapters, Tables and the mutex are
                ' left alone in this case.
                cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & ".Finalize called", True, True)
                Return
            End If

            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.Dispose", -2)
            ' Must run before the mutex is closed, because DataAdapterFreeAll and DataAdapterFree
            ' wait on m_LockAdapters.
            DataAdapterFreeAll()

            If m_LocalAdoNetClass Then
                m_LocalAdoNetClass = False
                m_cADONet.Dispose()
                m_cADONet = Nothing
            End If

            ' With the mutex closed and set to Nothing, the adapter routines cannot be used again
            ' on this instance.
            If m_LockAdapters IsNot Nothing Then m_LockAdapters.Close()
            m_LockAdapters = Nothing

            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            cMELRADEX.MELRADEX_DebugNotify("", vbCritical, False)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes history for RelationId and returns the total rows deleted. With RootNumber below 0,
    ''' it clears FileHistory, FileActions and Nodes for the relation. With RootNumber 0 or more, it
    ''' clears only FileHistory rows for that root. The count is written to the log in the Finally.
    ''' </summary>
    Public Function DeleteHistory(RelationId As Integer, Optional RootNumber As Integer = -1) As Integer
        Dim iRecords As Integer = 0
        Dim RtnLevel As Integer
        Try
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.DeleteHistory", -2)
            Dim FileIds As DBTables.FileHistoryDataTable
            Dim Actions As DBTables.FileActionsDataTable
            Dim Nodes As DBTables.NodesDataTable
            Dim NumRecs As Object = Nothing
            ' Only the FileActions row count decides between the single-statement path and the
            ' batched path, even when only FileHistory is cleared.
            cADONet.ExecuteCmd("Select count(*) from FileActions where RelationId=" & RelationId, CommandType.Text, 600, Nothing, Nothing, NumRecs, True)
            ' A missing count, or fewer than 5000 rows, takes the quick path. For example, 4999
            ' rows gives one DELETE per table, while 5000 rows switches to batches.
            If NumRecs Is Nothing OrElse CInt(NumRecs) < 5000 Then

                'Do it the quick way with a delete statement
                If RootNumber < 0 Then
                    ' The <DELETE *> placeholder is passed through cADONet.FormatSQLCommands
                    ' before each statement runs. The row counts from the three statements are
                    ' added together.
                    iRecords = cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> From FileHistory Where RelationId=" & RelationId.ToString, Nothing, False, Nothing), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    iRecords += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> From FileActions Where RelationId=" & RelationId.ToString, Nothing, False, Nothing), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    iRecords += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> From Nodes Where RelationId=" & RelationId.ToString, Nothing, False, Nothing), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                Else
                    ' A specific root touches only FileHistory, so FileActions and Nodes rows for
                    ' the relation remain.
                    iRecords = cADONet.ExecuteCmd(cADONet.FormatSQLCommands(String.Format("<DELETE *> From FileHistory Where RelationId={0} and RootNumber={1}", RelationId, RootNumber), Nothing, False, Nothing), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                End If

            Else

                'We must do it in an incremental way because it would take so long that sometimes ADODB
                ' changes our connection to multiuser without asking to get more data from the data base
                'We get back the MaxRows FileIds and then delete all that are <= the highest value
                'We repeat until we get no more records
                FileIds = New DBTables.FileHistoryDataTable
                ' Each pass reads up to 5000 rows in FileId order, then deletes every row up to
                ' the last FileId read. For example, a first batch ending at FileId 7342 removes
                ' all of that root's rows with FileId 7342 or lower, and the next pass starts
                ' above that.
                If RootNumber >= 0 Then 'Do any roots that still have history
                    Do
                        cADONet.FillDataTable("Select top 5000 * from FileHistory WHERE RelationId=" & RelationId.ToString & " and RootNumber=" & CStr(RootNumber) & " Order by FileId ", Nothing, CommandType.Text, 600, Nothing, Nothing, False, FileIds, 0, Nothing, Nothing, False)
                        ' Returning here ends the function once the root is empty. The
                        ' relation-wide loops below therefore run only when RootNumber is below 0,
                        ' and the Finally still logs the count.
                        If FileIds.Rows.Count = 0 Then Return iRecords
                        ' The row read last is used as the upper bound because the select orders
                        ' rows by FileId.
                        iRecords += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM FileHistory WHERE RelationId=" & RelationId.ToString & " and RootNumber=" & CStr(RootNumber) & " and FileId <= " & CStr(FileIds(FileIds.Rows.Count - 1).FileId), Nothing, False, Nothing), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    Loop
                End If

                'Now do all roots for this Relation
                Do
                    ' Same batching as the root loop, but over every root of the relation.
                    cADONet.FillDataTable("Select top 5000 * from FileHistory WHERE RelationId=" & RelationId.ToString & " Order by FileId ", Nothing, CommandType.Text, 600, Nothing, Nothing, False, FileIds, 0, Nothing, Nothing, False)
                    If FileIds.Rows.Count = 0 Then Exit Do
                    iRecords += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM FileHistory WHERE RelationId=" & RelationId.ToString & " and FileId <= " & CStr(FileIds(FileIds.Rows.Count - 1).FileId), Nothing, False, Nothing), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                Loop

                'Now lets do the FileActions
                Actions = New DBTables.FileActionsDataTable
                Do
                    ' FileActions batches use the same FileId bound as FileHistory.
                    cADONet.FillDataTable("Select top 5000 * from FileActions WHERE RelationId=" & RelationId.ToString & " Order by FileId ", Nothing, CommandType.Text, 600, Nothing, Nothing, False, Actions, 0, Nothing, Nothing, False)
                    If Actions.Rows.Count = 0 Then Exit Do
                    iRecords += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM FileActions WHERE RelationId=" & RelationId.ToString & " and FileId <= " & CStr(Actions(Actions.Rows.Count - 1).FileId), Nothing, False, Nothing), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                Loop

                'Nodes
                Nodes = New DBTables.NodesDataTable
                Do
                    ' Nodes are batched by NodeId instead of FileId.
                    cADONet.FillDataTable("Select top 5000 * from Nodes WHERE RelationId=" & RelationId.ToString & " Order by NodeId ", Nothing, CommandType.Text, 600, Nothing, Nothing, False, Nodes, 0, Nothing, Nothing, False)
                    If Nodes.Rows.Count = 0 Then Exit Do
                    iRecords += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM Nodes WHERE RelationId=" & RelationId.ToString & " and NodeId <= " & CStr(Nodes(Nodes.Rows.Count - 1).NodeId), Nothing, False, Nothing), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                Loop

            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' The count is logged even when a delete throws, showing how many rows were removed
            ' before the failure. The n0 format prints 12345 with a group separator, such as
            ' "12,345".
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} records deleted.", iRecords), True, True)
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
        Return iRecords
    End Function

End Class
