Imports DorleTra
Imports ZendaTec
Imports MELRADEXLicenseLib4
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Threading
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports MELRADEXEnumLib

''' <summary>Handles interfacing to the Microsoft SQL Server engine for instance enumeration and backup operations.</summary>
''' <remarks>Provides the basic functions to invoke backup and recovery operations in Microsoft SQL Server databases.
''' This object is accessed from the MELRADEXSql2012 object via its RequestObject call.  Thus, this object provides an
''' asynchronous processing requirement to perform requests.  Since concurrency is a possibilty, the MELRADEXSql2012 object
''' can host multiple MELRADEXSql objects and attaches result sets to the appropriate ones based on ID.  Calling objects should
''' verify that only one function is an a given object at a time.</remarks>
Public Class MELRADEXSql
    Private Const ModuleName As String = "MELRADEXSql"

    ''' <summary>Enumeration of supported backup types to use when backing up a database</summary>
    Public Enum BackupTypes
        Full
        Differential
        Log
    End Enum

    ''' <summary>Enumeration of authentication codes to identify the type of credential passed in AgentReg1 and AgentReg2</summary>
    Public Enum DBAuthenticationCodes
        None
        WindowsAuth
        SQLAuth
    End Enum

    ''' <summary>Enumeration of available database recovery modes</summary>
    Public Enum RecoveryState
        ''' <summary>
        ''' DoRestore tests this value as the integer 0, so WithRecovery must remain the first
        ''' member.
        ''' </summary>
        WithRecovery
        WithNoRecovery
        WithStandby
        ''' <summary>The names the file I/O service's restore uses for the same three states.</summary>
        Recovery = WithRecovery
        NoRecovery = WithNoRecovery
        Standby = WithStandby
    End Enum

    ''' <summary>
    ''' Cursor into m_dtSQLServers for block enumeration; GetSQLSrvBlock and EndSQLSrvBlock
    ''' reset it.
    ''' </summary>
    Private m_SQLdtIndex As Integer = 0
    ''' <summary>
    ''' Built together with m_SrvConnection in CreateServer and reused by every call on this
    ''' object until the instance changes.
    ''' </summary>
    Private m_SQLServer As Server 'The SQL server component
    Private m_SrvConnection As ServerConnection
    Private m_SrvDbCollection As DatabaseCollection
    ''' <summary>
    ''' Cursor into m_SrvDbCollection. GetSqlDbBlock, EndSqlDbBlock and single-database lookups
    ''' reset it to 0.
    ''' </summary>
    Private m_NextDbIdx As Integer = 0
    ''' <summary>
    ''' WithEvents lets m_BackupObj_Complete handle Complete. Each object is set only while its
    ''' operation runs, which is what CancelActiveTask checks.
    ''' </summary>
    Private WithEvents m_RestoreObj As Restore = Nothing
    Private WithEvents m_BackupObj As Backup = Nothing

    ''' <summary>
    ''' Cached server list, shared by both EnumerateSQLServers overloads.
    ''' </summary>
    Private m_dtSQLServers As DataTable = Nothing
    ''' <summary>
    ''' Fixed for the life of the object and exposed through MelradexSqlId.
    ''' </summary>
    Private m_MELRADEXSqlId As Guid = Guid.NewGuid
    Private m_ReturnDelegate As ReturnDelegate = Nothing
    ''' <summary>
    ''' Set by SetImpersonation and cleared, with the handle closed, at the end of
    ''' ProcessBrowseRequest.
    ''' </summary>
    Private m_CurrentImpersonationContext As WindowsImpersonationContext = Nothing
    Private m_CurrentLogonHandle As IntPtr = IntPtr.Zero
    Private m_SQLServerInstanceName As String = Nothing
    ''' <summary>Caller saved by SavePrivilegedCallMembers; Browse runs as this identity.</summary>
    Private m_RequestorId As WindowsIdentity = Nothing

    Private m_DBBackupType As BackupTypes = BackupTypes.Full
    Private m_DBAuthType As DBAuthenticationCodes = DBAuthenticationCodes.None
    ''' <summary>
    ''' Shared across all instances and built lazily by their properties. Every caller gets the
    ''' same collection, so changes made through one are seen by all.
    ''' </summary>
    Private Shared m_RestoreRecoveryStates As ObservableCollection(Of RestoreRecoveryState)
    Private Shared m_SqlBackupTypes As ObservableCollection(Of BackupTypeItem) = Nothing
    Private Shared m_DBAuthTypes As ObservableCollection(Of DBAuthItem) = Nothing
    ''' <summary>
    ''' Created unsignalled. The Complete handler sets it, and the backup, restore and verify
    ''' loops poll it in 10-second slices.
    ''' </summary>
    Private m_ActivityCheckEvent As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Stays open between GetStagingBlock and EndStagingBlock so a folder can be listed in
    ''' several blocks.
    ''' </summary>
    Private m_FindHandle As MELRADEXSafeFindHandle = Nothing
    ''' <summary>
    ''' Attached to each Backup and Restore PercentComplete event.
    ''' </summary>
    Public Property PercentCompleteEventHandler As PercentCompleteEventHandler = Nothing

    Public Property DBBackupType As BackupTypes
        Get
            Return m_DBBackupType
        End Get
        Set(ByVal value As BackupTypes)
            m_DBBackupType = value
        End Set
    End Property

    Public Property DBAuthType As DBAuthenticationCodes
        Get
            Return m_DBAuthType
        End Get
        Set(ByVal value As DBAuthenticationCodes)
            m_DBAuthType = value
        End Set
    End Property

    Public Property SQLServerInstanceName As String
        Get
            Return m_SQLServerInstanceName
        End Get
        Set(ByVal value As String)
            m_SQLServerInstanceName = value
        End Set
    End Property

    ''' <summary>Class to handle description entries in Authentication combo box.</summary>
    Public Class DBAuthItem
        Public Property TypeName As String
        Public Property TypeCode As DBAuthenticationCodes
    End Class

    ''' <summary>Class to handle backup type requirements</summary>
    ''' <remarks>Because different backup types have different requirements, backup type settings are encapsulated to handle this automatically</remarks>
    Public Class BackupTypeItem
        ''' <summary>User displayable description of the type.  Useful for displayed in a ComboBox for example.</summary>
        ''' <value>String containing human readable identifier</value>
        Public Property DisplayName As String
        Public Property TypeCode As BackupTypes
    End Class

    ''' <summary>Encapsulation of SQL backup types</summary>
    ''' <remarks>Using ObservableCollection to help manage insertion/deletion notifications.</remarks>
    Public Shared ReadOnly Property SqlBackupTypes As ObservableCollection(Of BackupTypeItem)
        Get
            If m_SqlBackupTypes Is Nothing Then
                m_SqlBackupTypes = New ObservableCollection(Of BackupTypeItem)

                Dim bt As New BackupTypeItem
                bt.DisplayName = "Full"
                bt.TypeCode = BackupTypes.Full
                m_SqlBackupTypes.Add(bt)
                bt = New BackupTypeItem
                bt.DisplayName = "Differential"
                bt.TypeCode = BackupTypes.Differential
                m_SqlBackupTypes.Add(bt)
                bt = New BackupTypeItem
                bt.DisplayName = "Log"
                bt.TypeCode = BackupTypes.Log
                m_SqlBackupTypes.Add(bt)
            End If
            Return m_SqlBackupTypes
        End Get
    End Property

    ''' <summary>Encapsulation of SQL authentication types</summary>
    ''' <remarks>Using ObservableCollection to help manage insertion/deletion notifications.</remarks>
    Public Shared ReadOnly Property DBAuthTypes As ObservableCollection(Of DBAuthItem)
        Get
            If m_DBAuthTypes Is Nothing Then
                m_DBAuthTypes = New ObservableCollection(Of DBAuthItem)
                ' Only Windows and SQL authentication are offered; None has no entry.
                m_DBAuthTypes.Add(New DBAuthItem() With {.TypeName = "Windows Authentication", .TypeCode = DBAuthenticationCodes.WindowsAuth})
                m_DBAuthTypes.Add(New DBAuthItem() With {.TypeName = "SQL Server Authentication", .TypeCode = DBAuthenticationCodes.SQLAuth})
            End If
            Return m_DBAuthTypes
        End Get
    End Property

    ''' <summary>Class to handle database recovery modes</summary>
    Public Class RestoreRecoveryState
        Public Property DisplayName As String
        Public Property RecoverState As RecoveryState
        Public Property Description As String
    End Class

    ''' <summary>Encapsulation of database recovery model states</summary>
    ''' <remarks>Using ObservableCollection to help manage insertion/deletion notifications.</remarks>
    Public Shared ReadOnly Property RestoreRecoveryStates As ObservableCollection(Of RestoreRecoveryState)
        Get
            If m_RestoreRecoveryStates Is Nothing Then
                m_RestoreRecoveryStates = New ObservableCollection(Of RestoreRecoveryState)

                Dim rrs As New RestoreRecoveryState
                rrs.RecoverState = RecoveryState.WithRecovery
                rrs.DisplayName = "Restore in ready state"
                rrs.Description = "Leaves the database ready to use." & vbCrLf & "Additional backups other than fulls cannot " & _
                    "be restored." & vbCr & "SQL refers to this mode as Restore with Recovery."
                m_RestoreRecoveryStates.Add(rrs)

                rrs = New RestoreRecoveryState
                rrs.RecoverState = RecoveryState.WithNoRecovery
                rrs.DisplayName = "Allow additional restores"
                rrs.Description = "Leaves the database in Restoring state." & vbCrLf & "Allows further transaction logs to be restored." & _
                    vbCrLf & "SQL refers to this mode as Restore with NoRecovery."
                m_RestoreRecoveryStates.Add(rrs)

                rrs = New RestoreRecoveryState
                rrs.RecoverState = RecoveryState.WithStandby
                rrs.DisplayName = "Restore with Standby"
                rrs.Description = "Leave the database in read-only mode. Undo uncommitted transactions but save the " & _
                    "undo actions in a standby file so that recovery effects can be reversed."
                m_RestoreRecoveryStates.Add(rrs)
            End If

            Return m_RestoreRecoveryStates
        End Get
    End Property

    Public ReadOnly Property MelradexSqlId As Guid
        Get
            Return m_MELRADEXSqlId
        End Get
    End Property

    Public Delegate Sub ReturnDelegate(ByVal BrowseRequest As BrowseRequest)
    Public Delegate Sub ActivityCheckDelegate()

    ''' <summary>
    ''' A Nothing ReturnDelegate makes ProcessBrowseRequest skip impersonation and the callback;
    ''' results then stay in the request object.
    ''' </summary>
    Public Sub New(ByVal MELRADEXCls As MELRADEXCommon, ByVal ReturnDelegate As ReturnDelegate)
        cMELRADEX = MELRADEXCls
        m_ReturnDelegate = ReturnDelegate

        MELRADEX_MsgToken(-5593029553075589248L, True)
    End Sub

    ''' <summary>
    ''' Takes Object so it can serve as a one-argument thread callback. Anything that is not a
    ''' BrowseRequest is logged and dropped without calling the return delegate. Otherwise
    ''' results and errors travel back inside the request itself.
    ''' </summary>
    Public Sub ProcessBrowseRequest(ByVal Request As Object)
        Dim ri As Integer
        Dim BrRequest As BrowseRequest = Nothing

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.ProcessBrowseRequest", -2)

            '--- Verify type
            If TypeOf (Request) Is BrowseRequest Then
                BrRequest = CType(Request, BrowseRequest)

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0}", BrRequest), True, True)
                End If

                ' Impersonation runs only when a return delegate was supplied. Its Boolean
                ' result is not checked, so after a failed logon the request proceeds under
                ' the thread's own identity.
                If Not m_ReturnDelegate Is Nothing Then
                    SetImpersonation(BrRequest.AgentReg1, BrRequest.AgentReg2)
                End If

                ' Each family's Get, GetNext and End types go to one method, which branches on
                ' RequestType and keeps its cursor in this object.
                Select Case BrRequest.RequestType
                    Case BrowseRequest.RequestTypes.GetSQLSrvBlock, BrowseRequest.RequestTypes.GetNextSQLSrv, BrowseRequest.RequestTypes.EndSQLSrvBlock
                        EnumerateSQLServers(BrRequest)
                    Case BrowseRequest.RequestTypes.GetSqlDbBlock, BrowseRequest.RequestTypes.GetNextSqlDb, BrowseRequest.RequestTypes.EndSqlDbBlock
                        EnumerateServerDbs(BrRequest)
                    Case BrowseRequest.RequestTypes.GetStagingBlock, BrowseRequest.RequestTypes.GetNextStaging, BrowseRequest.RequestTypes.EndStagingBlock
                        EnumerateStagingPath(BrRequest)
                    Case Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Unknown request type {0} passed.", BrRequest.RequestType), True, True)
                        ' An unknown type is still passed back through the return delegate,
                        ' with ExceptionData set and no objects.
                        BrRequest.ExceptionData = New MELRADEXExceptionData(-1, String.Format("Unknown request type {0} passed.", BrRequest.RequestType), _
                                                                       MELRADEXCommon.EventSeverity.SystemFail, MELRADEXCommon.EventCategory.DiskIntensive)
                End Select

                ' The delegate is called while the impersonation is still active; it ends only
                ' in Finally.
                If Not m_ReturnDelegate Is Nothing Then
                    m_ReturnDelegate(BrRequest)
                End If
            Else
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Passed object not a BrowseRequest.  Ignored.", True, True)
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            ' Undo comes before the logon handle is closed, and both run even when the request
            ' threw. The handle is closed only inside this block, that is, only when a context
            ' existed.
            If Not m_CurrentImpersonationContext Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Dropping previous impersonation", True, True)
                m_CurrentImpersonationContext.Undo()
                m_CurrentImpersonationContext.Dispose()
                m_CurrentImpersonationContext = Nothing
                If m_CurrentLogonHandle <> IntPtr.Zero Then
                    WinAPIs.CloseHandle(m_CurrentLogonHandle)
                    m_CurrentLogonHandle = IntPtr.Zero
                End If
            End If

            cMELRADEX.MELRADEX_RoutinePop(ri)
            ' ThreadRelease runs on every path, including an exception or a non-BrowseRequest
            ' argument.
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>Keeps the identity of the service's caller so that Browse runs with the caller's rights; Nothing browses
    ''' as the service itself.</summary>
    Public Sub SavePrivilegedCallMembers(ByVal RequestorId As WindowsIdentity)
        m_RequestorId = RequestorId
    End Sub

    ''' <summary>Browses in one pass for the file I/O service. An empty Path lists the SQL Server instances of this
    ''' machine and answers InstancesCompleted; any other Path names an instance, whose databases are listed with
    ''' Windows authentication and answered as RecordsCompleted. The whole list, or the error, goes back through the
    ''' return delegate in one request carrying BrowseClassId.</summary>
    Public Sub Browse(ByVal Path As String, ByVal BrowseClassId As Guid)
        Dim ri As Integer
        Dim Context As WindowsImpersonationContext = Nothing
        Dim Request As New BrowseRequest With {.BrowseClassId = BrowseClassId, .NumberToReturn = Integer.MaxValue}

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.Browse", -2)
            If Not m_RequestorId Is Nothing Then Context = m_RequestorId.Impersonate

            If String.IsNullOrEmpty(Path) Then
                Request.RequestType = BrowseRequest.RequestTypes.GetSQLSrvBlock
                Request.Flags = BrowseRequest.BrowseFlags.LocalOnly
                EnumerateSQLServers(Request)
            Else
                Request.RequestType = BrowseRequest.RequestTypes.GetSqlDbBlock
                Request.SQLServer = Path
                EnumerateServerDbs(Request)
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Request.ExceptionData = New MELRADEXExceptionData(cMELRADEX, ex)
        Finally
            If Not Context Is Nothing Then Context.Undo()
            Request.RequestType = If(String.IsNullOrEmpty(Path), BrowseRequest.RequestTypes.InstancesCompleted, BrowseRequest.RequestTypes.RecordsCompleted)
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try

        If Not m_ReturnDelegate Is Nothing Then m_ReturnDelegate(Request)
    End Sub

    ''' <summary>Get the database list from the indication SQL Server instance.</summary>
    ''' <param name="ServerInstanceName">Name of the instance.</param>
    ''' <param name="AuthType">Code describing the authentication type</param>
    ''' <param name="AgentReg1">SQL authentication username if AuthType indicates SQL authentication</param>
    ''' <param name="AgentReg2">SQL authentication password if AuthType indicates SQL authentication</param>
    ''' <returns>String list of database names in the instance.</returns>
    Public Function EnumerateServerDbs(ByVal ServerInstanceName As String, ByVal AuthType As DBAuthenticationCodes, _
                                       Optional ByVal AgentReg1 As String = "", Optional ByVal AgentReg2 As String = "") As List(Of String)
        ' On any failure it notifies and rethrows.
        Dim ri As Integer
        Dim dbList As New List(Of String)

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.EnumerateServerDbs", -2)
            CreateServer(ServerInstanceName, AuthType, AgentReg1, AgentReg2)

            '--- Load the database list
            For Each db As Database In m_SQLServer.Databases
                dbList.Add(db.Name)
            Next

            ' The instance name and auth type are stored only after the list was read.
            ' CreateServer reuses the connection only while the next instance is this one.
            SQLServerInstanceName = ServerInstanceName
            DBAuthType = AuthType

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try

        Return dbList
    End Function

    ''' <summary>Get the databases from the inidcated server instance.</summary>
    ''' <param name="Request">BrowseRequest obejct specifying what to enumerate and existing enumeration parameters.</param>
    Public Sub EnumerateServerDbs(ByRef Request As BrowseRequest)
        ' Block protocol: GetSqlDbBlock connects and takes the database collection,
        ' GetNextSqlDb continues from m_NextDbIdx, and EndSqlDbBlock resets the cursor and
        ' returns nothing. GetNextSqlDb needs an earlier GetSqlDbBlock on this object.
        Dim ri As Integer
        Dim sqlDBs As New List(Of MELRADEXSqlDatabase)
        Dim RetCount As Integer

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.EnumerateServerDbs", -2)

            '--- Load the database list
            Select Case Request.RequestType
                Case BrowseRequest.RequestTypes.GetSqlDbBlock
                    Dim AuthType As DBAuthenticationCodes = DBAuthenticationCodes.WindowsAuth
                    ' The SqlAuth flag bit selects SQL authentication; without it Windows
                    ' authentication is used, never None.
                    If (CInt(Request.Flags) And CInt(BrowseRequest.BrowseFlags.SqlAuth)) Then
                        AuthType = DBAuthenticationCodes.SQLAuth
                    End If
                    CreateServer(Request.SQLServer, AuthType, Request.SQLReg1, Request.SQLReg2)
                    m_SrvDbCollection = m_SQLServer.Databases
                    m_NextDbIdx = 0

                Case BrowseRequest.RequestTypes.EndSqlDbBlock
                    m_NextDbIdx = 0
                    Exit Sub
            End Select

            ' A non-empty Path names a single database. The answer is one object with
            ' LastRange set, and the list cursor is reset afterwards.
            If Not String.IsNullOrEmpty(Request.Path) Then
                '--- Enumerating details for a specific database
                Dim db As Database = m_SrvDbCollection(Request.Path)

                ' An unknown name yields ExceptionData and no objects.
                If db Is Nothing Then
                    Request.ExceptionData = New MELRADEXExceptionData(-1, String.Format(MELRADEX_Msg(5863), Request.SQLServer, Request.Path), _
                                                                 MELRADEXCommon.EventSeverity.SystemFail, MELRADEXCommon.EventCategory.DiskIntensive)
                Else
                    Dim sdb As New MELRADEXSqlDatabase
                    sdb.DBName = db.Name
                    sdb.LastBkupDate = db.LastBackupDate
                    sdb.LastDiffBackupDate = db.LastDifferentialBackupDate
                    sdb.LastLogBackupDate = db.LastLogBackupDate
                    sdb.Status = db.Status
                    ' A database in Restoring state reports what has been restored into it;
                    ' any other database reports its backup history. History errors are only
                    ' logged and leave BackupFileList as it was.
                    If sdb.Status = DatabaseStatus.Restoring Then
                        Dim ex As MELRADEXException = Nothing
                        Dim BackupFiles As List(Of MELRADEXSqlBackupFile) = GetRestoreHistory(sdb.DBName, ex)
                        If Not ex Is Nothing Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error enumerating restore history - {0}", ex), True, True)
                        ElseIf Not BackupFiles Is Nothing Then
                            sdb.BackupFileList = BackupFiles.ToArray
                        End If
                    Else
                        Dim ex As MELRADEXException = Nothing
                        Dim BackupFiles As List(Of MELRADEXSqlBackupFile) = GetBackupHistory(sdb.DBName, ex)
                        If Not ex Is Nothing Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error enumerating backup history - {0}", ex), True, True)
                        ElseIf Not BackupFiles Is Nothing Then
                            sdb.BackupFileList = BackupFiles.ToArray
                        End If
                    End If

                    Dim FileList As New List(Of SqlFileItem)
                    Try
                        ' Data files are listed per filegroup, then log files with an empty
                        ' group name. An error stops the listing, is logged, and keeps the
                        ' files gathered so far.
                        For Each fg As FileGroup In db.FileGroups
                            For Each dfile As DataFile In fg.Files
                                Dim FLItem As New SqlFileItem
                                With FLItem
                                    .FileName = dfile.FileName
                                    .LogicalName = dfile.Name
                                    .GroupName = ""
                                    If Not IsDBNull(fg.Name) Then
                                        .GroupName = fg.Name
                                    End If
                                    .IsLogFile = False
                                End With
                                FileList.Add(FLItem)
                            Next
                        Next

                        For Each dfile As LogFile In db.LogFiles
                            Dim FLItem As New SqlFileItem
                            FLItem.FileName = dfile.FileName
                            FLItem.LogicalName = dfile.Name
                            FLItem.IsLogFile = True
                            FLItem.GroupName = ""
                            FileList.Add(FLItem)
                        Next
                    Catch ex As Exception
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Unable to enumerate file list - {0}", ex.Message), True, True)
                    End Try
                    sdb.FileList = FileList.ToArray

                    Request.EnumeratedObjects = New Object() {sdb}
                    Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.LastRange
                End If

                m_NextDbIdx = 0 'Reset enumeration
            Else
                '--- Return a list of the databases
                RetCount = 0
                ' At most NumberToReturn databases are returned per call. Example: 25
                ' databases and NumberToReturn 10 give blocks of 10, 10 and 5, the last with
                ' LastRange. A NumberToReturn of zero or less returns an empty block each
                ' time.
                Do While m_NextDbIdx < m_SrvDbCollection.Count
                    If RetCount >= Request.NumberToReturn Then
                        Exit Do
                    End If

                    Dim sdb As New MELRADEXSqlDatabase
                    sdb.DBName = m_SrvDbCollection(m_NextDbIdx).Name
                    sdb.LastBkupDate = m_SrvDbCollection(m_NextDbIdx).LastBackupDate
                    sdb.LastDiffBackupDate = m_SrvDbCollection(m_NextDbIdx).LastDifferentialBackupDate
                    sdb.LastLogBackupDate = m_SrvDbCollection(m_NextDbIdx).LastLogBackupDate
                    sdb.Status = m_SrvDbCollection(m_NextDbIdx).Status

                    If sdb.Status = DatabaseStatus.Restoring Then
                        Dim ex As MELRADEXException = Nothing
                        Dim BackupFiles As List(Of MELRADEXSqlBackupFile) = GetRestoreHistory(sdb.DBName, ex)
                        If Not ex Is Nothing Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error enumerating restore history - {0}", ex), True, True)
                        ElseIf Not BackupFiles Is Nothing Then
                            sdb.BackupFileList = BackupFiles.ToArray
                        End If
                    Else
                        Dim ex As MELRADEXException = Nothing
                        Dim BackupFiles As List(Of MELRADEXSqlBackupFile) = GetBackupHistory(sdb.DBName, ex)
                        If Not ex Is Nothing Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error enumerating backup history - {0}", ex), True, True)
                        ElseIf Not BackupFiles Is Nothing Then
                            sdb.BackupFileList = BackupFiles.ToArray
                        End If
                    End If

                    '--- File list is the current set
                    m_SrvDbCollection(m_NextDbIdx).EnumBackupSets()
                    Dim FileList As New List(Of SqlFileItem)

                    Try
                        With m_SrvDbCollection(m_NextDbIdx)
                            For Each fg As FileGroup In .FileGroups
                                For Each dfile As DataFile In fg.Files
                                    Dim FLItem As New SqlFileItem
                                    With FLItem
                                        .FileName = dfile.FileName
                                        .LogicalName = dfile.Name
                                        .GroupName = ""
                                        If Not IsDBNull(fg.Name) Then
                                            .GroupName = fg.Name
                                        End If
                                        .IsLogFile = False
                                    End With
                                    FileList.Add(FLItem)
                                Next

                            Next

                            For Each dfile As LogFile In .LogFiles
                                Dim FLItem As New SqlFileItem
                                FLItem.FileName = dfile.FileName
                                FLItem.LogicalName = dfile.Name
                                FLItem.IsLogFile = True
                                FLItem.GroupName = ""
                                FileList.Add(FLItem)
                            Next
                        End With
                    Catch ex As Exception
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Unable to enumerate file list - {0}", ex.Message), True, True)
                    End Try
                    sdb.FileList = FileList.ToArray

                    sqlDBs.Add(sdb)
                    m_NextDbIdx += 1
                    RetCount += 1
                Loop

                '--- Set enumerated objects.  Automatically truncate at max number if we went over
                Request.EnumeratedObjects = sqlDBs.ToArray

                '--- Set the last range flag
                If m_NextDbIdx = m_SrvDbCollection.Count Then
                    ' LastRange is set when the cursor reaches the end, so a server with no
                    ' databases answers the first call with an empty last block.
                    Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.LastRange
                End If
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Request.ExceptionData = New MELRADEXExceptionData(cMELRADEX, ex)
        Finally
            sqlDBs = Nothing
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try
    End Sub

    ''' <summary>Enumerates the SQL servers installed on the target machine.</summary>
    ''' <param name="Index">Index of the enumeration to return.  Zero is first.</param>
    ''' <param name="bLocalOnly">If True, return list of SQL servers on the current machine. Otherwise, enumerates
    ''' across the network.</param>
    ''' <param name="bReset">If True, indicates the enumeration should be restarted from the first entry supplied by
    ''' the underlying enumeration functions.</param>
    ''' <remarks>Returns one instance for every index against the bLocalOnly enumeration.</remarks>
    Public Function EnumerateSQLServers(ByVal Index As Integer, Optional ByVal bLocalOnly As Boolean = False, _
                                        Optional ByVal bReset As Boolean = False) As MELRADEXSQLServer
        ' Returns Nothing once Index passes the last row, which marks the end. Example: 3
        ' servers give results for Index 0, 1 and 2, and Nothing for 3. The table is built on
        ' first use and reused, so bLocalOnly only counts when the table is built, on the
        ' first call or with bReset.
        Dim ri As Integer
        Dim rtn As MELRADEXSQLServer = Nothing
        Dim dr As DataRow

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.EnumerateSQLServers", -2)

            If bReset Then
                m_dtSQLServers = Nothing
            End If

            If m_dtSQLServers Is Nothing Then
                m_dtSQLServers = SmoApplication.EnumAvailableSqlServers(bLocalOnly)
            End If
            If Index < m_dtSQLServers.Rows.Count Then
                dr = m_dtSQLServers.Rows(Index)

                rtn = New MELRADEXSQLServer
                rtn.Name = dr.Item("Name").ToString
                rtn.Server = dr.Item("Server").ToString
                rtn.Instance = dr.Item("Instance").ToString
                rtn.Version = dr.Item("Version").ToString
                rtn.IsClustered = CType(dr.Item("IsClustered"), Boolean)
                rtn.IsLocal = CType(dr.Item("IsLocal"), Boolean)
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try

        Return rtn
    End Function

    ''' <summary>Enumerates the SQL servers and adds them to an enumeration object.</summary>
    ''' <param name="Request">BrowseRequest defining the enumeration behavior.</param>
    ''' <remarks>Adds entries to the BrowseRequest's enumeration array.</remarks>
    Public Sub EnumerateSQLServers(ByRef Request As BrowseRequest)
        Dim ri As Integer
        Dim RetCount As Integer = 0
        Dim rtn As MELRADEXSQLServer
        Dim dr As DataRow
        Dim sqlSrvs As New List(Of MELRADEXSQLServer)

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.EnumerateSQLServers", -2)

            Select Case Request.RequestType
                Case BrowseRequest.RequestTypes.GetSQLSrvBlock
                    'Reset the enumeration
                    m_SQLdtIndex = 0
                    m_dtSQLServers = Nothing
                    ' The LocalOnly flag bit limits the search to this machine; otherwise it
                    ' goes across the network.
                    m_dtSQLServers = SmoApplication.EnumAvailableSqlServers((CInt(Request.Flags) And CInt(BrowseRequest.BrowseFlags.LocalOnly)) <> 0)
                Case BrowseRequest.RequestTypes.EndSQLSrvBlock
                    m_SQLdtIndex = 0
                    m_dtSQLServers = Nothing
                    Exit Sub
                ' Reads on from m_SQLdtIndex and needs an earlier GetSQLSrvBlock.
                Case BrowseRequest.RequestTypes.GetNextSQLSrv
                    'Always just continue through existing enumeration.
                Case Else
                    ' Caught below, so the caller receives it as ExceptionData.
                    Throw New ArgumentException("Invalid BrowseRequest.RequestType passed.")
            End Select

            Do While m_SQLdtIndex < m_dtSQLServers.Rows.Count
                If RetCount >= Request.NumberToReturn Then
                    Exit Do
                End If
                dr = m_dtSQLServers.Rows(m_SQLdtIndex)

                '--- Create the data structure to send back
                rtn = New MELRADEXSQLServer
                rtn.Name = dr.Item("Name").ToString
                rtn.Server = dr.Item("Server").ToString
                rtn.Instance = dr.Item("Instance").ToString
                rtn.Version = dr.Item("Version").ToString
                rtn.IsClustered = CType(dr.Item("IsClustered"), Boolean)
                rtn.IsLocal = CType(dr.Item("IsLocal"), Boolean)

                '--- Add to the return set
                sqlSrvs.Add(rtn)

                '--- Next instance
                m_SQLdtIndex += 1
                RetCount += 1
            Loop

            Request.EnumeratedObjects = sqlSrvs.ToArray

            ' Tested with >=, so an empty server list answers the first call with an empty
            ' last block.
            If m_SQLdtIndex >= m_dtSQLServers.Rows.Count Then
                Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.LastRange
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Request.ExceptionData = New MELRADEXExceptionData(cMELRADEX, ex)
        Finally
            sqlSrvs = Nothing

            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try
    End Sub

    ''' <summary>Enumerate a backup staging set.</summary>
    ''' <param name="Request">BrowseRequest defining the enumeration behavior.</param>
    ''' <remarks>Adds entries to the BrowseRequest's enumeration.</remarks>
    Public Sub EnumerateStagingPath(ByVal Request As BrowseRequest)
        Dim ri As Integer
        Dim fd As New WinAPIs.WIN32_FIND_DATA
        Dim sqlBKFiles As New List(Of MELRADEXSqlBackupFile)
        Dim BucketFilled As Boolean = False

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.EnumerateStagingPath", -2)

            ' Block protocol: GetStagingBlock connects and opens the search, GetNextStaging
            ' continues from the open handle, and EndStagingBlock closes it. Each call returns
            ' at most NumberToReturn backup files.
            Select Case Request.RequestType
                Case BrowseRequest.RequestTypes.GetStagingBlock
                    'Initiate a new enumeration
                    Dim AuthType As DBAuthenticationCodes = DBAuthenticationCodes.WindowsAuth
                    If (CInt(Request.Flags) And CInt(BrowseRequest.BrowseFlags.SqlAuth)) Then
                        AuthType = DBAuthenticationCodes.SQLAuth
                    End If
                    CreateServer(Request.SQLServer, AuthType, Request.SQLReg1, Request.SQLReg2)

                    '--- Get the first file
                    Dim pi As New MELRADEXPathInfo(String.Format("{0}\*", Request.Path), False, False, 0, False, 0, "")
                    ' Each GetStagingBlock also reconnects through CreateServer, since the
                    ' headers are read by that server. The handle stays in m_FindHandle for
                    ' the following GetNextStaging calls.
                    m_FindHandle = WinAPIs.FindFirstFile(pi.InternalPath(False), fd)
                    If m_FindHandle.IsInvalid Then
                        Dim LastError As Integer = Marshal.GetLastWin32Error

                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FindFirstFile failed for search path {0}, error={1} {2}", Request.Path, LastError, MELRADEXCommon.DecodeAPIError(LastError)), True, True)
                        End If
                        '--- Translate File not found errors into EndOfBlock
                        If LastError = 2 OrElse LastError = 267 Then
                            ' Error 2 (file not found) and 267 (invalid directory name) come
                            ' back as a LastRange block with no objects rather than as
                            ' ExceptionData.
                            Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.LastRange
                        Else
                            Request.ExceptionData = New MELRADEXExceptionData(LastError, String.Format("FindFirstFile failed for search path {0}, error={1} {2}", Request.Path, _
                                                                                                  LastError, MELRADEXCommon.DecodeAPIError(LastError)), _
                                                                                                  MELRADEXCommon.EventSeverity.SystemFail, MELRADEXCommon.EventCategory.DiskIntensive)
                        End If
                        Exit Sub
                    End If
                ' The handle still points at the entry that ended the last block, because a
                ' filled bucket exits before the loop's own FindNextFile. This call therefore
                ' moves past that entry before the loop reads fd. It needs an earlier
                ' GetStagingBlock on this object.
                Case BrowseRequest.RequestTypes.GetNextStaging
                    'Just enumerate.
                    If Not WinAPIs.FindNextFile(m_FindHandle, fd) Then
                        Dim LastError As Integer = Marshal.GetLastWin32Error

                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FindNextFile failed for search path {0}, error={1} {2}", Request.Path, _
                                                             LastError, MELRADEXCommon.DecodeAPIError(LastError)), True, True)
                        End If
                        '--- Translate File not found errors into EndOfBlock
                        If LastError = 18 Then
                            ' Error 18 here means the previous block ended on the last
                            ' directory entry.
                            Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.LastRange
                            Exit Sub
                        Else
                            Request.ExceptionData = New MELRADEXExceptionData(LastError, String.Format("FindNextFile failed for search path {0}, error={1} {2}", Request.Path, _
                                                                                                  LastError, MELRADEXCommon.DecodeAPIError(LastError)), _
                                                                         MELRADEXCommon.EventSeverity.SystemFail, MELRADEXCommon.EventCategory.DiskIntensive)
                            Exit Sub
                        End If
                    End If

                Case BrowseRequest.RequestTypes.EndStagingBlock
                    'Close down the enumeration handle
                    If Not m_FindHandle Is Nothing Then m_FindHandle.Close()
                    m_FindHandle = Nothing
                    Exit Sub
            End Select

            '--- Add current entry if it is an SQL file
            Do
                ' Every entry, folders included, is probed by reading its backup header. Any
                ' exception marks the entry as not a backup, logs it and moves on.
                ' ReadBackupHeader runs on the server, so Request.Path must name a folder the
                ' SQL Server service can reach, not only this process.
                Dim rest As New Restore
                Try
                    ' Continue Do in a Do...Loop While jumps to the FindNextFile test, so "."
                    ' and ".." are skipped without ending the block.
                    If fd.cFileName = "." OrElse fd.cFileName = ".." Then Continue Do

                    '--- Try to get the backup file info
                    rest.Devices.AddDevice(String.Format("{0}\{1}", Request.Path, fd.cFileName), DeviceType.File)
                    ' Only the first backup set in the header (Rows(0)) is reported. A file
                    ' holding several appended sets is listed once, with that set's database,
                    ' dates and LSNs. The database filter compares case-insensitively, and an
                    ' empty SQLDb lists every backup.
                    Dim BkHdrSet As DataTable = rest.ReadBackupHeader(m_SQLServer)

                    '--- If we are here then this was a good one
                    Dim SName As String = CType(BkHdrSet.Rows(0)("DataBaseName"), String)

                    '--- If we are filtering by DB name then check it
                    If String.IsNullOrEmpty(Request.SQLDb) OrElse 0 = String.Compare(SName, Request.SQLDb, True) Then
                        '--- Valid entry.  Query attributes
                        Dim bkf As New MELRADEXSqlBackupFile
                        bkf.BackupDate = CType(BkHdrSet.Rows(0)("BackupFinishDate"), Date)
                        bkf.BackupType = CType(BkHdrSet.Rows(0)("BackupType"), Integer)
                        bkf.BkupFileName = fd.cFileName
                        bkf.DataBaseName = SName
                        bkf.FirstLSN = CType(BkHdrSet.Rows(0)("FirstLSN"), Decimal)
                        bkf.LastLSN = CType(BkHdrSet.Rows(0)("LastLSN"), Decimal)
                        bkf.ServerName = CType(BkHdrSet.Rows(0)("ServerName"), String)
                        bkf.StagingPath = Request.Path

                        '--- Get the file list for this backup, so that we can specify restore locations from our side
                        Dim rest2 As New Restore()
                        ' A second Restore reads the file list of the same file so the caller
                        ' can choose a restore location for each logical file.
                        Dim BkUpDevice As New BackupDeviceItem(cMELRADEX.MELRADEX_BackslashAtEnd(bkf.StagingPath, "\") & bkf.BkupFileName, DeviceType.File)
                        rest2.Devices.Add(BkUpDevice)

                        rest2.Database = SName
                        Dim FLst As DataTable = rest2.ReadFileList(m_SQLServer)
                        Dim FLItms As New List(Of SqlFileItem)
                        If FLst.Rows.Count > 0 Then
                            For Each dr As DataRow In FLst.Rows
                                Dim FLItem As New SqlFileItem
                                With FLItem
                                    .FileName = CType(dr.Item("PhysicalName"), String)
                                    .GroupName = ""
                                    If Not IsDBNull(dr.Item("FileGroupName")) Then
                                        .GroupName = CType(dr.Item("FileGroupName"), String)
                                    End If

                                    .LogicalName = CType(dr.Item("LogicalName"), String)
                                    ' Only "L" marks a log file; every other Type value is
                                    ' treated as data.
                                    .IsLogFile = (CType(dr.Item("Type"), String) = "L") 'L=Log, D=Data(def)
                                End With
                                FLItms.Add(FLItem)
                            Next
                        End If
                        bkf.FileItems = FLItms.ToArray()

                        '--- Add to collection
                        sqlBKFiles.Add(bkf)

                        '--- If we have filled the enumeration bucket then break
                        If sqlBKFiles.Count = Request.NumberToReturn Then
                            ' The test is for equality, so a NumberToReturn of zero or less
                            ' never fills the bucket and the whole folder is read in one call.
                            BucketFilled = True
                            Exit Do
                        End If
                    End If
                Catch ex As Exception
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipping file {0}.  Doesn't appear to be an SQL Backup file.", fd.cFileName), True, True)
                    End If
                End Try
            Loop While WinAPIs.FindNextFile(m_FindHandle, fd)

            ' Reaching here without a full bucket means FindNextFile returned False. The Win32
            ' error read next describes that call, so nothing that sets another error may run
            ' between them.
            If Not BucketFilled Then
                Dim LastErr As Integer = Marshal.GetLastWin32Error

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FindNextFile failed for search path {0}, error={1} {2}", Request.Path, LastErr, MELRADEXCommon.DecodeAPIError(LastErr)), True, True)
                End If
                ' Error 18 (no more files) is the normal end. Any other error sets
                ' ExceptionData and drops the backups already collected for this block.
                If LastErr = 18 Then
                    '--- This is the normal exit condition.
                    Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.LastRange
                Else
                    Request.ExceptionData = New MELRADEXExceptionData(LastErr, String.Format("FindNextFile failed for search path {0}, error={1} {2}", Request.Path, LastErr, MELRADEXCommon.DecodeAPIError(LastErr)), _
                                                                 MELRADEXCommon.EventSeverity.SystemFail, MELRADEXCommon.EventCategory.DiskIntensive)
                    Exit Sub
                End If
            End If

            ' When the bucket fills on the folder's last entry, LastRange is not set here; the
            ' next GetNextStaging gets error 18 and returns LastRange with no objects.
            ' Example: with 10 backup files, NumberToReturn 5, and the tenth file as the last
            ' directory entry, the calls return 5, then 5, then an empty last block.
            Request.EnumeratedObjects = sqlBKFiles.ToArray

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Request.ExceptionData = New MELRADEXExceptionData(cMELRADEX, ex)
            ' The handle is closed on any unexpected exception, so the listing must start over
            ' with GetStagingBlock.
            If Not m_FindHandle Is Nothing Then m_FindHandle.Close()
            m_FindHandle = Nothing
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try
    End Sub

    ''' <summary>Complete a backup task on a given SQL Server instance and database.</summary>
    ''' <param name="DBName">Name of the database to operate on.</param>
    ''' <param name="ServerInstanceName">String containing the SQL instance to use.</param>
    ''' <param name="AuthType">Code describing the authentication type</param>
    ''' <param name="BackupType">Backup type to perform</param>
    ''' <param name="BackupPath">Destination backup path.</param>
    ''' <param name="ActionActivtyChkDelegate">Delegate that will be called by the Backup processing.  The owner
    ''' object can use this to ensure this object is reporting in and not times out.</param>
    ''' <param name="AgentReg1">SQL authentication username if AuthType indicates SQL authentication</param>
    ''' <param name="AgentReg2">SQL authentication password if AuthType indicates SQL authentication</param>
    Public Function DoBackup(ByVal DBName As String, ByVal ServerInstanceName As String, ByVal AuthType As DBAuthenticationCodes, _
                             ByVal BackupType As BackupTypes, ByVal BackupPath As String, ByVal ActionActivtyChkDelegate As ActivityCheckDelegate, Optional ByVal AgentReg1 As String = "", Optional ByVal AgentReg2 As String = "") As Boolean
        ' Writes one backup to a single file device at BackupPath. Returns True once the
        ' backup completes; on failure it notifies and rethrows.
        Dim ri As Integer
        Dim bSuccess As Boolean = False
        Dim st As DateTime = DateTime.UtcNow
        Dim db As Database
        Dim bkdev As BackupDeviceItem
        Dim NextTime As DateTime
        Dim DestinationString As String = BackupPath
        ' Holds the thread's culture on entry; the Finally puts it back.
        Dim USregion As CultureInfo = Thread.CurrentThread.CurrentCulture

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.DoBackup", -2)
            ' The thread runs under en-US for the whole backup and gets its own culture back
            ' even when the backup throws.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

            '--- Connect to the server
            CreateServer(ServerInstanceName, AuthType, AgentReg1, AgentReg2)

            '--- Get the database to backup
            db = m_SQLServer.Databases(DBName)
            ' A missing database throws, so the code below runs only with a database.
            If db Is Nothing Then
                Throw New MELRADEXException(cMELRADEX, Nothing, 0, String.Format(MELRADEX_Msg(5864), DBName, ServerInstanceName), _
                                       MELRADEXCommon.EventSeverity.SystemFail, MELRADEXCommon.EventCategory.DiskIntensive, "")
            End If

            If Not db Is Nothing Then
                Dim SQL_RM As RecoveryModel = db.DatabaseOptions.RecoveryModel

                '--- Include only one device
                bkdev = New BackupDeviceItem(DestinationString, DeviceType.File)

                '--- Expire in 30 days
                NextTime = DateTime.Today
                ' The expiry is date-only: today at midnight plus 30 days, whatever the time
                ' of the backup.
                NextTime = NextTime.AddDays(30)

                '--- Initiate backup object
                m_BackupObj = New Backup
                m_BackupObj.BackupSetDescription = "MELRADEX backup of " & DBName
                m_BackupObj.BackupSetName = DBName & " Backup"
                m_BackupObj.Database = DBName
                m_BackupObj.Devices.Add(bkdev)
                m_BackupObj.ExpirationDate = NextTime
                ' Applies to log backups: the backed-up part of the log is truncated.
                m_BackupObj.LogTruncation = BackupTruncateLogType.Truncate

                '--- Configure for full backup
                If BackupType = BackupTypes.Full Then
                    ' Differential is a database action with Incremental set. Any value other
                    ' than Full or Differential becomes a log backup.
                    m_BackupObj.Action = BackupActionType.Database
                    m_BackupObj.Incremental = False
                ElseIf BackupType = BackupTypes.Differential Then
                    m_BackupObj.Action = BackupActionType.Database
                    m_BackupObj.Incremental = True
                Else
                    m_BackupObj.Action = BackupActionType.Log
                    m_BackupObj.Incremental = False
                End If

                '--- Assign event handlers
                m_BackupObj.PercentCompleteNotification = 1
                AddHandler m_BackupObj.PercentComplete, PercentCompleteEventHandler

                '--- Back it up
                m_BackupObj.SqlBackupAsync(m_SQLServer)

                ' Reset runs after the async start, so a Complete raised before it would be
                ' cleared. The Succeeded test in the loop condition still ends the wait in
                ' that case.
                m_ActivityCheckEvent.Reset()
                ' The loop ends when Complete sets the event or the status reads Succeeded.
                ' Each 10-second timeout while InProgress calls the activity delegate, so the
                ' owner hears from this object about every 10 seconds. Failed rethrows the
                ' server's exception; Inactive is only logged.
                Do While Not m_ActivityCheckEvent.WaitOne(10000) AndAlso m_BackupObj.AsyncStatus.ExecutionStatus <> ExecutionStatus.Succeeded
                    '--- Ensure the object hasn't bailed on us
                    If m_BackupObj.AsyncStatus.ExecutionStatus = ExecutionStatus.Failed Then
                        Throw m_BackupObj.AsyncStatus.LastException
                    End If

                    If m_BackupObj.AsyncStatus.ExecutionStatus = ExecutionStatus.InProgress Then
                        If Not ActionActivtyChkDelegate Is Nothing Then
                            ActionActivtyChkDelegate.Invoke()
                        End If
                    ElseIf m_BackupObj.AsyncStatus.ExecutionStatus = ExecutionStatus.Inactive Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Received ExecutinonStatus.Inactive on backup.", True, True)
                        End If
                    End If
                Loop

                bSuccess = True

            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Throw
        Finally
            NextTime = Nothing
            bkdev = Nothing
            ' Cleared on every path so CancelActiveTask stops targeting this backup.
            m_BackupObj = Nothing

            '--- Revert to our previous culture
            Thread.CurrentThread.CurrentCulture = USregion

            ' Set in Finally; when the Catch rethrows, the caller gets the exception instead.
            DoBackup = bSuccess
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try
    End Function

    ''' <summary>Perform a restore of a SQL database.</summary>
    ''' <param name="DBName">Name of the database to operate on.</param>
    ''' <param name="RestoreType">Backup type to perform</param>
    ''' <param name="RestoreStagingPath">Folder path containing the restore files.</param>
    ''' <param name="ServerInstanceName">String containing the SQL instance to use.</param>
    ''' <param name="AuthType">Code describing the authentication type</param>
    ''' <param name="MELRADEXEx">MELRADEXException object to return error status</param>
    ''' <param name="ActionActivtyChkDelegate">Delegate to be called by the SQL operating code to let the calling code 
    ''' know it is still active.</param>
    ''' <param name="RestoreRecoveryState">Toggle to set the database back into recovery state or leave it in standby when
    ''' the restore completes.</param>
    ''' <param name="AgentReg1">SQL authentication username if AuthType indicates SQL authentication</param>
    ''' <param name="AgentReg2">SQL authentication password if AuthType indicates SQL authentication</param>
    ''' <param name="RelocateAllFiles">If True, all files will be relocated to the default (or given) location.</param>
    ''' <param name="RelocateToPassedPaths">If True, files in the restore set will ber relocated based on the file
    ''' information in the RelocationFiles array.</param>
    ''' <param name="RelocationFiles">Array of file objects containing restore paths.</param>
    ''' <param name="CloseExistingConnections">If True, any existing connections to the database will be closed before 
    ''' the restore is attempted and reopened afterward.</param>
    ''' <remarks>If Given, the relocation paths take the following precidence (beginning with the highest):<br />
    ''' 1) if RelocateToPassedPaths then the path specified for the given logical name in the RelocationFiles will be used.<br />
    ''' 2) If RelocateAllFiles then the paths passed (or defaults if not passed) will be used<br />
    ''' 3) The original strored path will be used</remarks>
    Public Sub DoRestore(ByVal DBName As String, ByVal RestoreType As BackupTypes, ByVal RestoreStagingPath As String, _
                         ByVal ServerInstanceName As String, ByVal AuthType As DBAuthenticationCodes, ByRef MELRADEXEx As MELRADEXException, _
                         ByVal ActionActivtyChkDelegate As ActivityCheckDelegate, ByVal RestoreRecoveryState As RecoveryState, Optional ByVal AgentReg1 As String = "", _
                         Optional ByVal AgentReg2 As String = "", Optional ByVal RelocateAllFiles As Boolean = False, _
                         Optional ByVal RelocateToPassedPaths As Boolean = False, Optional ByVal RelocationFiles() As SqlFileItem = Nothing, _
                         Optional ByVal CloseExistingConnections As Boolean = False)
        ' Errors come back in MELRADEXEx, not as exceptions. Closing connections, relocation
        ' and recovery state are independent options.
        Dim ri As Integer
        Dim BkupDev As BackupDeviceItem = Nothing
        Dim NewDataPath As String = ""
        Dim NewLogPath As String = ""
        ' Keyed by logical name with the default comparer, so lookups are case-sensitive. A
        ' duplicate logical name in RelocationFiles throws and ends the restore with
        ' MELRADEXEx set.
        Dim RelocationDict As New Dictionary(Of String, SqlFileItem) 'Key=Logical name, Value=file path

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.DoRestore", -2)

            '--- Connect to the server
            CreateServer(ServerInstanceName, AuthType, AgentReg1, AgentReg2)

            '--- Bring the database into single-user mode to cause all other connections to close
            Dim bIsSingleUser As Boolean = IsDatabaseSingleUser(DBName)
            ' The database is forced to single-user only when asked. A failure there returns
            ' before any restore starts.
            If CloseExistingConnections AndAlso Not bIsSingleUser Then
                SetUserMode(DBName, True, MELRADEXEx)
                If Not MELRADEXEx Is Nothing Then Exit Sub
            End If

            '--- If we have files to relocate then set those paths 
            If Not RelocationFiles Is Nothing Then
                For Each SqFile As SqlFileItem In RelocationFiles
                    ' With RelocateAllFiles the entries only supply folders: the last log
                    ' entry's FileName becomes the log folder and the last data entry's the
                    ' data folder. Logical names are ignored in that case.
                    If RelocateAllFiles Then
                        If SqFile.IsLogFile Then
                            NewLogPath = SqFile.FileName
                        Else
                            NewDataPath = SqFile.FileName
                        End If
                    Else
                        RelocationDict.Add(SqFile.LogicalName, SqFile)
                    End If
                Next
            End If

            ' Folder fallback order is the passed folder, then the server's default, then
            ' RootDirectory plus DATA. Example: RootDirectory "X:\Sql" gives "X:\Sql\DATA\".
            ' The trailing backslash is ensured because file names are appended directly.
            If String.IsNullOrEmpty(NewDataPath) Then
                '--- This is the standard path
                NewDataPath = m_SQLServer.DefaultFile
                If String.IsNullOrEmpty(NewDataPath) Then NewDataPath = cMELRADEX.MELRADEX_BackslashAtEnd(m_SQLServer.RootDirectory, "\") & "DATA\"
            End If
            NewDataPath = cMELRADEX.MELRADEX_BackslashAtEnd(NewDataPath, "\")

            If String.IsNullOrEmpty(NewLogPath) Then
                '--- This is the standard path
                NewLogPath = m_SQLServer.DefaultLog
                If String.IsNullOrEmpty(NewLogPath) Then NewLogPath = cMELRADEX.MELRADEX_BackslashAtEnd(m_SQLServer.RootDirectory, "\") & "DATA\"
            End If
            NewLogPath = cMELRADEX.MELRADEX_BackslashAtEnd(NewLogPath, "\")

            '--- Build the restore object and relocate the data files to their original location or to the server defaults
            m_RestoreObj = New Restore()

            ' With an empty RestoreStagingPath no device is added to the restore.
            If Not String.IsNullOrEmpty(RestoreStagingPath) Then
                BkupDev = New BackupDeviceItem(RestoreStagingPath, DeviceType.File)
                m_RestoreObj.Devices.Add(BkupDev)
            End If

            m_RestoreObj.Database = DBName
            ' An existing database with the same name is overwritten.
            m_RestoreObj.ReplaceDatabase = True
            m_RestoreObj.NoRecovery = DirectCast(RestoreRecoveryState, Integer) <> 0 OrElse RestoreRecoveryState = RecoveryState.WithStandby '0 = restore with recovery

            '--- Set standby file.  Needs to be on a per-database basis
            If RestoreRecoveryState = RecoveryState.WithStandby Then
                ' One undo file per database in the log folder, so standby restores of
                ' different databases do not share one. Example: "Sales" with log folder
                ' "D:\Logs\" gives "D:\Logs\Sales_RecoveryUndo.bak".
                Dim StdbyFQN As String = DBName & "_RecoveryUndo.bak"
                m_RestoreObj.StandbyFile = NewLogPath & StdbyFQN
            End If

            ' Full and differential backups both restore as a database action; only Log uses
            ' the log action.
            If RestoreType = BackupTypes.Full OrElse RestoreType = BackupTypes.Differential Then
                m_RestoreObj.Action = RestoreActionType.Database
            ElseIf RestoreType = BackupTypes.Log Then
                m_RestoreObj.Action = RestoreActionType.Log
            End If

            ' Without either flag no RelocateFiles entries are added, and the files return to
            ' the paths stored in the backup.
            If RelocateAllFiles OrElse RelocateToPassedPaths Then
                '--- Get the file list from the backup set.
                Dim RelFiles As DataTable = m_RestoreObj.ReadFileList(m_SQLServer)

                ' An empty file list from the backup ends the restore with MELRADEXEx set.
                If RelFiles.Rows.Count = 0 Then
                    MELRADEXEx = New MELRADEXException(cMELRADEX, Nothing, 0, String.Format(MELRADEX_Msg(5865), RestoreStagingPath), MELRADEXCommon.EventSeverity.SystemFail, MELRADEXCommon.EventCategory.DiskIntensive, "")
                    Exit Sub
                End If

                ' Each target keeps the file name and extension of the stored PhysicalName and
                ' swaps only its folder. Example: "E:\Old\Sales.mdf" with data folder
                ' "D:\Data\" becomes "D:\Data\Sales.mdf".
                For Each dr As DataRow In RelFiles.Rows
                    Dim LogicalFileName As String = ""
                    Dim PhysicalFileName As String = CType(dr.Item("LogicalName"), String)
                    Dim OriginationFileName As String = CType(dr.Item("PhysicalName"), String)
                    Dim PInfo As New MELRADEXPathInfo(OriginationFileName, False, False, 0, False, 0, "")
                    Dim OrgFLName As String = PInfo.FileNameAndExt

                    Dim IsLogFile As Boolean = (CType(dr.Item("Type"), String) = "L") 'L=Log, D=Data(def)
                    If RelocateAllFiles Then
                        If IsLogFile Then
                            LogicalFileName = NewLogPath & OrgFLName
                        Else
                            LogicalFileName = NewDataPath & OrgFLName
                        End If
                    Else
                        '--- Determine if we have a relocation for this logical file
                        Dim cFile As SqlFileItem = Nothing
                        ' The lookup uses the LogicalName column value, matching the keys
                        ' taken from SqlFileItem.LogicalName.
                        If RelocationDict.TryGetValue(PhysicalFileName, cFile) Then
                            LogicalFileName = cFile.FileName
                        End If

                        '--- If we didn't find a value in the dictionary, use the default location for the file type
                        If String.IsNullOrEmpty(LogicalFileName) Then
                            If IsLogFile Then
                                LogicalFileName = NewLogPath & OrgFLName
                            Else
                                LogicalFileName = NewDataPath & OrgFLName
                            End If
                        End If
                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Relocating {0}/{1} to {2}", PhysicalFileName, OriginationFileName, LogicalFileName), True, True)
                    End If
                    ' One RelocateFile is added per file in the backup, so every file gets an
                    ' explicit target once relocation is on.
                    m_RestoreObj.RelocateFiles.Add(New RelocateFile(PhysicalFileName, LogicalFileName))
                Next

            End If

            If Not m_RestoreObj Is Nothing Then
                m_RestoreObj.PercentCompleteNotification = 1
                AddHandler m_RestoreObj.PercentComplete, PercentCompleteEventHandler
                m_RestoreObj.SqlRestoreAsync(m_SQLServer)

                ' Same wait as DoBackup: the event or Succeeded ends it, Failed rethrows, and
                ' InProgress calls the activity delegate every 10 seconds.
                m_ActivityCheckEvent.Reset()
                Do While Not m_ActivityCheckEvent.WaitOne(10000) AndAlso m_RestoreObj.AsyncStatus.ExecutionStatus <> ExecutionStatus.Succeeded
                    If m_RestoreObj.AsyncStatus.ExecutionStatus = ExecutionStatus.Failed Then
                        Throw m_RestoreObj.AsyncStatus.LastException
                    End If

                    '--- The object is still alive.  Call our activity check event so our owner knows our status
                    If m_RestoreObj.AsyncStatus.ExecutionStatus = ExecutionStatus.InProgress Then
                        If Not ActionActivtyChkDelegate Is Nothing Then
                            ActionActivtyChkDelegate.Invoke()
                        End If
                    ElseIf m_RestoreObj.AsyncStatus.ExecutionStatus = ExecutionStatus.Inactive Then
                        '---- This should never happen. Log a message if it occurs.
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Received ExecutionStatus.Inactive on Verify.", True, True)
                        End If
                    End If
                Loop
            End If
            '--- Reset user mode in case we suspended it as part of the restore operation
            If MELRADEXEx Is Nothing AndAlso Not bIsSingleUser AndAlso CloseExistingConnections Then
                ' Multi-user is restored only after a restore without error, and only when
                ' this call switched the database to single-user.
                SetUserMode(DBName, False, MELRADEXEx)
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            MELRADEXEx = New MELRADEXException(MELRADEX_Msg(5866), ex)
        Finally
            ' After a failure the progress handler is detached and the event cleared, so a
            ' late event from this restore does not reach the next operation.
            If Not m_RestoreObj Is Nothing AndAlso Not MELRADEXEx Is Nothing Then
                '--- We exited with prejuidice. Ensure nothing else happens.
                RemoveHandler m_RestoreObj.PercentComplete, PercentCompleteEventHandler
                m_ActivityCheckEvent.Reset()
            End If

            BkupDev = Nothing
            ' Cleared on every path so CancelActiveTask stops targeting this restore.
            m_RestoreObj = Nothing
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try
    End Sub

    ''' <summary>Emulates what the restore process is trying to accomplish.</summary>
    ''' <param name="DBName">Database name</param>
    ''' <param name="ServerInstanceName">Serverinstance name</param>
    ''' <param name="AuthType">Authentication type</param>
    ''' <param name="MELRADEXEx">MELRADEXException if error.</param>
    ''' <remarks>This may not be the best way to accomplish these tasks.</remarks>
    Public Sub RecoverDatabase(ByVal DBName As String, ByVal ServerInstanceName As String, ByVal AuthType As DBAuthenticationCodes, _
                               ByRef MELRADEXEx As MELRADEXException, Optional ByVal AgentReg1 As String = "", Optional ByVal AgentReg2 As String = "")
        ' RESTORE WITH RECOVERY brings a database left restoring or in standby online; no
        ' further log backups can be applied to it afterwards. Errors come back in MELRADEXEx.
        Dim ri As Integer

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.RecoverDatabase", -2)

            '--- Connect to the server
            CreateServer(ServerInstanceName, AuthType, AgentReg1, AgentReg2)
            Dim sqlCmd As New SqlCommand(String.Format("RESTORE DATABASE {0} WITH RECOVERY", QuoteSqlName(DBName)), m_SQLServer.ConnectionContext.SqlConnectionObject)
            ' The SqlCommand needs an open connection; the Finally closes it again.
            m_SQLServer.ConnectionContext.SqlConnectionObject.Open()
            sqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            MELRADEXEx = New MELRADEXException(MELRADEX_Msg(5867), ex)
        Finally
            If m_SQLServer.ConnectionContext.IsOpen Then m_SQLServer.ConnectionContext.SqlConnectionObject.Close()
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try
    End Sub

    ''' <summary>Set/remove an SQL database to single-user mode.</summary>
    ''' <param name="DBName">Name of the database</param>
    ''' <param name="ForceToSingleUser">Value used to indicate the desired mode.  If set to True, the single-user mode is desired.  
    ''' false indicates multi-user.</param>
    ''' <param name="MELRADEXEx">Returns a non-nothing value if the operation failed.</param>
    Private Sub SetUserMode(ByVal DBName As String, ByVal ForceToSingleUser As Boolean, ByRef MELRADEXEx As MELRADEXException)
        Dim ri As Integer

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.SetUserMode", -2)

            '--- If the given condition already exists, don't bother with a reset
            Dim bIsSingleUser As Boolean = IsDatabaseSingleUser(DBName)
            If bIsSingleUser Then
                ' The statement is skipped when the wanted mode already holds for the
                ' database, as judged by IsDatabaseSingleUser once.
                If ForceToSingleUser Then
                    Exit Sub
                End If
            End If
            If Not bIsSingleUser AndAlso Not ForceToSingleUser Then
                Exit Sub
            End If
            ' ROLLBACK IMMEDIATE rolls back other sessions' open transactions and disconnects
            ' them at once. Example: "a]b" set to multi-user gives "ALTER DATABASE [a]]b] SET
            ' MULTI_USER".
            Dim sqlcmd As String = String.Format("ALTER DATABASE {0} {1}", QuoteSqlName(DBName), IIf(ForceToSingleUser, "SET SINGLE_USER WITH ROLLBACK IMMEDIATE", "SET MULTI_USER"))
            Dim SqlCmdPtr As New SqlCommand(sqlcmd, m_SQLServer.ConnectionContext.SqlConnectionObject)
            m_SQLServer.ConnectionContext.SqlConnectionObject.Open()
            SqlCmdPtr.ExecuteNonQuery()

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            MELRADEXEx = New MELRADEXException("ErrorToString setting user mode.", ex)
        Finally
            If m_SQLServer.ConnectionContext.IsOpen() Then m_SQLServer.ConnectionContext.SqlConnectionObject.Close()
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try
    End Sub

    ''' <summary>True when the database, not the server, is set to single-user access.</summary>
    Private Function IsDatabaseSingleUser(ByVal DBName As String) As Boolean
        Dim sqlCmd As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name = @DBName AND user_access = 1", m_SQLServer.ConnectionContext.SqlConnectionObject)
        sqlCmd.Parameters.AddWithValue("@DBName", If(DBName, ""))
        m_SQLServer.ConnectionContext.SqlConnectionObject.Open()
        Try
            Return CInt(sqlCmd.ExecuteScalar()) > 0
        Finally
            m_SQLServer.ConnectionContext.SqlConnectionObject.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates DBName_Snapshot as a snapshot with one sparse file per data file under SnapPath.
    ''' SnapPath must end in a separator, since names are appended directly. Rethrows on
    ''' failure.
    ''' </summary>
    Private Function DoSnapshot(ByVal DBName As String, ByVal SnapPath As String) As Boolean
        Dim FileList As String = ""
        Dim currentdate As DateTime = DateTime.UtcNow
        Dim DestinationString As String 'create the folder and file name for the backup, put it on the specified UNC path
        Dim sqlcmd As String
        Dim ri As Integer
        Dim bSuccess As Boolean = False

        DestinationString = SnapPath

        Try
            '--- Build the filegroup list
            With m_SQLServer.Databases(DBName)
                For Each fg As FileGroup In .FileGroups
                    For Each dfile As DataFile In fg.Files
                        ' Example: SnapPath "S:\Snap\" and data file "Sales_Data" give
                        ' FILENAME 'S:\Snap\Sales_Data.snap'. Apostrophes in the path are
                        ' doubled for the string literal.
                        FileList = FileList & "(NAME=" & QuoteSqlName(dfile.Name) & ", FILENAME='" & (DestinationString & dfile.Name & ".snap").Replace("'", "''") & "'), "
                    Next
                Next
                ' Drops the final ", ". A database with no data files leaves the string empty,
                ' and Substring then throws.
                FileList = FileList.Substring(0, FileList.Length - 2)

                '--- Make the snapshot
                sqlcmd = "CREATE DATABASE " & QuoteSqlName(DBName & "_Snapshot") & " ON " & FileList & " AS SNAPSHOT OF " & QuoteSqlName(DBName)
                .ExecuteNonQuery(sqlcmd)
            End With
            bSuccess = True

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try

        Return bSuccess
    End Function

    Private Sub CreateServer(ByVal InstanceName As String, ByVal AuthType As DBAuthenticationCodes, ByVal AgentReg1 As String, ByVal AgentReg2 As String)
        Dim ri As Integer

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.CreateServer", -2)

            ' The cached connection is kept when its instance matches both SQLServerInstanceName
            ' and InstanceName, compared case-insensitively; otherwise it and m_SQLServer are
            ' rebuilt. A kept connection keeps the login it was built with, so AuthType and
            ' credentials passed on later calls do not change it.
            If Not m_SrvConnection Is Nothing AndAlso (0 <> String.Compare(m_SrvConnection.ServerInstance, SQLServerInstanceName, True) OrElse 0 <> String.Compare(m_SrvConnection.ServerInstance, InstanceName, True)) Then
                m_SrvConnection = Nothing
                m_SQLServer = Nothing
            End If

            ' SMO opens the connection on first use, so a wrong instance name or login shows
            ' up at the first query, not in this method.
            If m_SrvConnection Is Nothing Then
                m_SrvConnection = New ServerConnection()
                With m_SrvConnection
                    .ServerInstance = InstanceName
                    ' DBAuthenticationCodes.None takes neither branch and leaves the login
                    ' settings as constructed.
                    If AuthType = DBAuthenticationCodes.WindowsAuth Then
                        .LoginSecure = True
                    ElseIf AuthType = DBAuthenticationCodes.SQLAuth Then
                        .LoginSecure = False
                        ' AgentReg1 and AgentReg2 arrive in translated form and are turned
                        ' back with TranslateFrom using 1 and 2. SetImpersonation uses the
                        ' same pairing for Reg1 and Reg2.
                        .Login = MELRADEXCrypto.Symmetric.TranslateFrom(AgentReg1, 1)
                        .Password = MELRADEXCrypto.Symmetric.TranslateFrom(AgentReg2, 2)
                    End If
                    ' The hour-long statement and lock timeouts apply to each command on this
                    ' connection, so one step running past 3600 seconds is cancelled by the
                    ' client.
                    .ConnectTimeout = 30 'Seconds
                    .StatementTimeout = 3600 'Seconds
                    .LockTimeout = 3600 'Seconds
                End With

                '--- Connect to the server
                m_SQLServer = New Server(m_SrvConnection)
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try
    End Sub

    ''' <summary>Set impersonation for filesystem operations initiated by the SQL server</summary>
    ''' <param name="Reg1">First registration field (Windows username for example)</param>
    ''' <param name="Reg2">Second registration field (not used in filecopy)</param>
    ''' <returns>True if impersonation successful or impersonation suppressed, False if impersonation failed</returns>
    ''' <remarks>Prepared for extructibility, but only supports impersonation of a simple windows username by using
    ''' service credentials to make the impersonation happen.  Calling service must be running at the 
    ''' LOCALSERVICE or SYSTEMSERVICE levels to function.</remarks>
    Private Function SetImpersonation(ByVal Reg1 As String, ByVal Reg2 As String) As Boolean
        Dim ri As Integer
        Dim lHandle As IntPtr
        Dim Un As String = ""
        Dim Pd As String = ""
        Dim wId As WindowsIdentity = Nothing
        Dim bSuccess As Boolean = False

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.SetImpersonation", -2)

            '--- Ensure we have rights to do this impersonation (service must be Localservice or systemservice
            Dim CWi As WindowsIdentity = WindowsIdentity.GetCurrent
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Current user name is {0}", CWi.Name), True, True)

            If Not String.IsNullOrEmpty(Reg1) Then
                Un = MELRADEXCrypto.Symmetric.TranslateFrom(Reg1, 1)
            End If
            If Not String.IsNullOrEmpty(Reg2) Then
                Pd = MELRADEXCrypto.Symmetric.TranslateFrom(Reg2, 2)
            End If

            '--- If no registered username (that's what this host runs as) or password (indicating the user's local acount)
            '    then there is no impersonation necessary
            If String.IsNullOrEmpty(Un) OrElse String.IsNullOrEmpty(Pd) Then
                ' An empty user or password means no logon: the current identity is
                ' impersonated, which changes nothing but still sets
                ' m_CurrentImpersonationContext.
                wId = CWi 'If no impersonation required, impersonation user is the same as current user.  Needed for log entry below
            Else
                ' When the decoded name already equals the current identity, compared
                ' case-insensitively, True is returned without impersonating.
                ' ProcessBrowseRequest then has no context to undo.
                If String.Compare(CWi.Name, Un, True) = 0 Then
                    'Already impersonating this user.
                    bSuccess = True
                    Return bSuccess
                End If
            End If

            If wId Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Will impersonate id={0}", Un), True, True)

                '--- To provide the domain name for this call, we must:
                '---    First, if Un is an FQN using backslash syntax, i.e., DomanName\Users\Login.name, copy Un to strLogin, set domain = "" and strUN = "DomainName\Login.name")
                '---    Another form is Login.name@DomainName     strLogin = "Login.name" strDomain = "DomainName"
                '---    Otherwise, we use the DomainName provided by the app (may be empty string, indicating local machine)
                Dim strLogin As String
                Dim strDomain As String
                Dim lBackSlashPos As Integer = InStr(Un, "\")
                Dim AtPos As Integer

                If lBackSlashPos = 0 Then
                    AtPos = InStr(Un, "@")
                    If AtPos = 0 Then
                        '--- No slash or at, so assume local
                        strLogin = Un
                        ' "." asks LogonUser for an account on this machine.
                        strDomain = "."
                    Else
                        '--- At format
                        strLogin = Un
                        ' An empty domain leaves the whole "name@domain" string as the login.
                        strDomain = ""
                    End If
                Else
                    '--- Backslash format
                    strLogin = Mid(Un, lBackSlashPos + 1)
                    strDomain = Left(Un, lBackSlashPos - 1)
                End If

                '--- Since it appears that we don't use VMs, permissions may be too restrictive for the user to succeed in 
                '    an interactive logon impersonation.  
                Dim NewLogonType As WinAPIs.LogonType = WinAPIs.LogonType.LOGON32_LOGON_BATCH
                Dim LogonSuccess As Boolean = False
                Do
                    If Not WinAPIs.LogonUser(strLogin, strDomain, Pd, NewLogonType, WinAPIs.LogonProvider.LOGON32_PROVIDER_DEFAULT, lHandle) Then
                        lHandle = IntPtr.Zero
                        Dim LastError As Integer = Marshal.GetLastWin32Error
                        cMELRADEX.MELRADEX_ErrAttach(0, String.Format("LogonUser {0}\{1} LogonType={2} failed. ", strDomain, strLogin, NewLogonType), True, False, LastError, False, _
                                           MELRADEXCommon.EventSeverity.None, MELRADEXCommon.EventCategory.None, Nothing, "")

                        '--- If couldn't log on with the indicated logon type, cycle through the set.
                        If LastError = 1385 Then
                            If NewLogonType = WinAPIs.LogonType.LOGON32_LOGON_NETWORK Then
                                Exit Function
                            ElseIf NewLogonType = WinAPIs.LogonType.LOGON32_LOGON_BATCH Then
                                NewLogonType = WinAPIs.LogonType.LOGON32_LOGON_SERVICE
                            ElseIf NewLogonType = WinAPIs.LogonType.LOGON32_LOGON_SERVICE Then
                                NewLogonType = WinAPIs.LogonType.LOGON32_LOGON_INTERACTIVE
                            Else
                                NewLogonType = WinAPIs.LogonType.LOGON32_LOGON_NETWORK
                            End If
                        Else
                            Exit Function
                        End If
                    Else
                        LogonSuccess = True

                        '--- Got it
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Logon success for {0}\{1} using type {2}.", strDomain, strLogin, NewLogonType), True, True)

                    End If
                Loop While Not LogonSuccess

                ' The token handle is kept so ProcessBrowseRequest can close it after Undo.
                m_CurrentLogonHandle = lHandle
                wId = New WindowsIdentity(m_CurrentLogonHandle)
            Else
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Will impersonate id={0}, Current={1}", wId.Name, CWi.Name), True, True)
            End If

            ' Impersonation applies to the current thread only and lasts until
            ' ProcessBrowseRequest's Finally. The request handler and the return delegate both
            ' run as this identity.
            m_CurrentImpersonationContext = wId.Impersonate
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Thread now running as {0}", WindowsIdentity.GetCurrent.Name), True, True)
            bSuccess = True
        Catch ex As Exception
            ' Any exception returns False.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try

        Return bSuccess
    End Function

    ''' <summary>Verify the backup that was just created.</summary>
    ''' <param name="DBName">Name of the database being verified.</param>
    ''' <param name="RestoreStagingPath">Path to the backup file.</param>
    ''' <param name="ServerInstanceName">String containing the SQL instance to use.</param>
    ''' <param name="AuthType">Code describing the authentication type</param>
    ''' <param name="ErrorMsg">String that is set describing the error when the function returns False.</param>
    ''' <param name="ActionActivtyChkDelegate">Method to be called to verify the verification is making progress</param>
    ''' <returns>True if the backup is verified as valid.</returns>
    Public Function VerifyBackup(ByVal DBName As String, ByVal RestoreStagingPath As String, _
                                ByVal ServerInstanceName As String, ByVal AuthType As DBAuthenticationCodes, _
                                 ByRef ErrorMsg As String, ByVal ActionActivtyChkDelegate As ActivityCheckDelegate, Optional ByVal AgentReg1 As String = "", Optional ByVal AgentReg2 As String = "") As Boolean
        ' Runs RESTORE VERIFYONLY on the server against the file at RestoreStagingPath.
        ' Returns True once the wait loop ends; any exception, a Failed status included,
        ' returns False.
        Dim rtn As Boolean = False
        Dim ri As Integer

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.VerifyBackup", -2)

            '--- Connect to the server
            CreateServer(ServerInstanceName, AuthType, AgentReg1, AgentReg2)

            '--- Make the restore/verify object and verify 
            Dim restObj As New Restore
            Dim BkupDev As New BackupDeviceItem(RestoreStagingPath, DeviceType.File)
            restObj = New Restore()
            restObj.Devices.Add(BkupDev)
            restObj.Database = DBName
            ' restObj is a local, not a WithEvents field, so Complete is wired by hand to set
            ' the wait event.
            AddHandler restObj.Complete, AddressOf m_BackupObj_Complete
            restObj.SqlVerifyAsync(m_SQLServer)

            ' Same wait as DoBackup: the event or Succeeded ends it, Failed throws, and
            ' InProgress calls the activity delegate every 10 seconds.
            m_ActivityCheckEvent.Reset()
            Do While Not m_ActivityCheckEvent.WaitOne(10000) AndAlso restObj.AsyncStatus.ExecutionStatus <> ExecutionStatus.Succeeded
                If restObj.AsyncStatus.ExecutionStatus = ExecutionStatus.Failed Then
                    Throw restObj.AsyncStatus.LastException
                End If

                If restObj.AsyncStatus.ExecutionStatus = ExecutionStatus.InProgress Then
                    If Not ActionActivtyChkDelegate Is Nothing Then
                        ActionActivtyChkDelegate.Invoke()
                    End If
                ElseIf restObj.AsyncStatus.ExecutionStatus = ExecutionStatus.Inactive Then
                    '---- This should never happen. Log a message if it occurs.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Received ExecutionStatus.Inactive on Verify.", True, True)
                    End If
                End If
            Loop

            rtn = True

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try

        Return rtn
    End Function

    ''' <summary>Cancels the task that is currently being processed.</summary>
    ''' <param name="MELRADEXEx">If not _Nothing, the cancellation was not successful.</param>
    ''' <remarks>Should only be called if the object is busy.  Otherwise, unexpected results may happen if the 
    ''' active task finishes immediately before this object is called.</remarks>
    Public Sub CancelActiveTask(ByRef MELRADEXEx As MELRADEXException)
        Dim ri As Integer

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.CancelActiveTask", -2)

            ' Aborts the backup if one is set, otherwise the restore. With neither set, the
            ' call does nothing.
            If Not m_BackupObj Is Nothing Then
                m_BackupObj.Abort()
            ElseIf Not m_RestoreObj Is Nothing Then
                m_RestoreObj.Abort()
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            MELRADEXEx = New MELRADEXException(MELRADEX_Msg(5868), ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try
    End Sub

    ''' <summary>
    ''' Lists what has been restored into DbName, from msdb. On any error the list returned is
    ''' empty.
    ''' </summary>
    Private Function GetRestoreHistory(ByVal DbName As String, ByVal MELRADEXEx As MELRADEXException) As List(Of MELRADEXSqlBackupFile)
        Dim ri As Integer
        Dim rtn As New List(Of MELRADEXSqlBackupFile)
        Dim Svr As Server = Nothing

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.GetRestoreHistory", -2)

            '--- Restore history knows what we have restored, but not what we have available to restore.
            Dim BkQryTmpl As String = "Select R.restore_date, R.restore_type, B.first_lsn, B.last_lsn, B.database_backup_lsn, " & _
                "B.backup_start_date, B.server_name as BackupServer, B.database_name AS BackupDatabaseName, M.media_count, " & _
                "M.physical_device_name FROM restorehistory AS R INNER JOIN backupset AS B ON B.backup_set_id = R.backup_set_id " & _
                "INNER JOIN backupmediafamily AS M ON M.media_set_id = B.media_set_id WHERE R.destination_database_name = @DbName ORDER BY " & _
                "R.restore_date DESC"

            ' A copy of the connection is used, so switching to msdb and opening it leave
            ' m_SQLServer's own database context and connection state untouched.
            Svr = New Server(m_SQLServer.ConnectionContext.Copy)
            ' Set before Open so that the unqualified restorehistory, backupset and
            ' backupmediafamily names resolve in msdb.
            Svr.ConnectionContext.DatabaseName = "msdb"
            Dim sqlcmd2 As New SqlCommand(BkQryTmpl, Svr.ConnectionContext.SqlConnectionObject)
            ' The name goes in as a parameter, so quotes or brackets in it need no escaping;
            ' Nothing is sent as an empty string.
            sqlcmd2.Parameters.AddWithValue("@DbName", If(DbName, ""))
            Dim sqlAdptr As New SqlDataAdapter()
            sqlAdptr.SelectCommand = sqlcmd2
            Dim dt As New DataTable
            Svr.ConnectionContext.SqlConnectionObject.Open()
            sqlAdptr.Fill(dt)
            If Not dt Is Nothing AndAlso dt.Rows.Count <> 0 Then
                '--- For each file backed up since the last full backup of this database, or if there hasn't been a restore since the
                '    last full backup, then just use newest full and its predecessors
                Dim SqlBuFiles As New List(Of MELRADEXSqlBackupFile)
                ' Rows arrive newest first. RestTypeFnd counts the rows above the newest full
                ' database restore (restore_type "D"), so it ends as that row's index.
                Dim RestTypeFnd As Integer = 0
                For Each LstR As DataRow In dt.Rows
                    If CType(LstR.Item("restore_type"), String) = "D" Then
                        Exit For
                    End If
                    RestTypeFnd += 1
                Next
                ' Walking from that index down to zero returns the last full restore followed
                ' by every later restore, oldest first. Example: newest-first types L, L, D, L
                ' give RestTypeFnd 2 and rows 2, 1, 0, that is D, L, L. The older L is left
                ' out.
                For RowNo As Integer = RestTypeFnd To 0 Step -1
                    Dim r As DataRow = dt.Rows(RowNo)

                    '--- Get the first media set.
                    Dim PInfo As New MELRADEXPathInfo(CType(r.Item("physical_device_name"), String), False, False, 0, False, 0, "")

                    Dim sqlFBack As New MELRADEXSqlBackupFile
                    sqlFBack.BackupDate = CType(r.Item("backup_start_date"), Date)
                    ' History rows carry no backup type, so BackupType is always 0 here;
                    ' RestoreType holds the restore history code instead.
                    sqlFBack.BackupType = 0
                    sqlFBack.BkupFileName = PInfo.FileNameAndExt
                    sqlFBack.DatabaseBackupLSN = CType(r.Item("database_backup_lsn"), Decimal) ' Database_BackupLSN
                    sqlFBack.DataBaseName = CType(r.Item("BackupDatabaseName"), String)
                    sqlFBack.FirstLSN = CType(r.Item("first_lsn"), Decimal)
                    sqlFBack.FromSQLServer = True
                    sqlFBack.LastLSN = CType(r.Item("last_lsn"), Decimal)
                    sqlFBack.MediaCount = CType(r.Item("media_count"), Integer)
                    sqlFBack.RestoredDate = CType(r.Item("restore_date"), Date)
                    sqlFBack.RestoreType = CType(r.Item("restore_type"), String)
                    sqlFBack.ServerName = CType(r.Item("BackupServer"), String)
                    ' StagingPath keeps only the drive or share and the folder of the device;
                    ' BkupFileName holds the file name.
                    sqlFBack.StagingPath = PInfo.DriveOrShare(False) & PInfo.Directory

                    '--- Add to collection.
                    SqlBuFiles.Add(sqlFBack)
                Next
                rtn = SqlBuFiles
            End If


        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            MELRADEXEx = New MELRADEXException(MELRADEX_Msg(5868), ex)
        Finally
            If Svr.ConnectionContext.IsOpen Then
                Svr.ConnectionContext.SqlConnectionObject.Close()
            End If
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try

        Return rtn
    End Function

    ''' <summary>
    ''' Lists every recorded backup of DbName from msdb. On any error the list returned is
    ''' empty.
    ''' </summary>
    Private Function GetBackupHistory(ByVal DbName As String, ByVal MELRADEXEx As MELRADEXException) As List(Of MELRADEXSqlBackupFile)
        Dim ri As Integer
        Dim rtn As New List(Of MELRADEXSqlBackupFile)
        Dim Svr As Server = Nothing

        Try
            ri = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSql.GetBackupHistory", -2)

            '--- Backup history knows what we have backuped up, but not necessarily what is available
            Dim BkQryTmpl As String = "Select B.first_lsn, B.last_lsn, B.database_backup_lsn, " & _
                "B.backup_start_date, B.server_name as BackupServer, B.database_name AS BackupDatabaseName, M.media_count, " & _
                "M.physical_device_name FROM backupset AS B INNER JOIN backupmediafamily AS M " & _
                "ON M.media_set_id = B.media_set_id WHERE B.database_name = @DbName ORDER BY B.backup_start_date DESC"

            Svr = New Server(m_SQLServer.ConnectionContext.Copy)
            Svr.ConnectionContext.DatabaseName = "msdb"
            Dim sqlcmd2 As New SqlCommand(BkQryTmpl, Svr.ConnectionContext.SqlConnectionObject)
            sqlcmd2.Parameters.AddWithValue("@DbName", If(DbName, ""))
            Dim sqlAdptr As New SqlDataAdapter()
            sqlAdptr.SelectCommand = sqlcmd2
            Dim dt As New DataTable
            Svr.ConnectionContext.SqlConnectionObject.Open()
            sqlAdptr.Fill(dt)
            If Not dt Is Nothing AndAlso dt.Rows.Count <> 0 Then
                Dim SqlBuFiles As New List(Of MELRADEXSqlBackupFile)
                ' backupmediafamily has one row per media family, so a backup striped over
                ' several files yields one entry per file, all with the same LSNs. Rows come
                ' newest first, with no cut-off at the last full backup.
                For Each r As DataRow In dt.Rows
                    '--- Get the first media set.
                    Dim PInfo As New MELRADEXPathInfo(CType(r.Item("physical_device_name"), String), False, False, 0, False, 0, "")

                    Dim sqlFBack As New MELRADEXSqlBackupFile
                    sqlFBack.BackupDate = CType(r.Item("backup_start_date"), Date)
                    sqlFBack.BackupType = 0
                    sqlFBack.BkupFileName = PInfo.FileNameAndExt
                    sqlFBack.DatabaseBackupLSN = CType(r.Item("database_backup_lsn"), Decimal) ' Database_BackupLSN
                    sqlFBack.DataBaseName = CType(r.Item("BackupDatabaseName"), String)
                    sqlFBack.FirstLSN = CType(r.Item("first_lsn"), Decimal)
                    sqlFBack.FromSQLServer = True
                    sqlFBack.LastLSN = CType(r.Item("last_lsn"), Decimal)
                    sqlFBack.MediaCount = CType(r.Item("media_count"), Integer)
                    sqlFBack.ServerName = CType(r.Item("BackupServer"), String)
                    sqlFBack.StagingPath = PInfo.DriveOrShare(False) & PInfo.Directory

                    '--- Add to collection.
                    SqlBuFiles.Add(sqlFBack)
                Next
                rtn = SqlBuFiles
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            MELRADEXEx = New MELRADEXException(MELRADEX_Msg(5868), ex)
        Finally
            If Svr.ConnectionContext.IsOpen Then
                Svr.ConnectionContext.SqlConnectionObject.Close()
            End If
            cMELRADEX.MELRADEX_RoutinePop(ri)
        End Try

        Return rtn
    End Function

    ''' <summary>Quotes a database object name for use in a T-SQL statement.</summary>
    Private Shared Function QuoteSqlName(ByVal Name As String) As String
        ' Doubling ] keeps the name inside one bracketed identifier. Example: "a]b" becomes
        ' "[a]]b]", and Nothing becomes "[]".
        Return "[" & If(Name, "").Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Handles Complete from both WithEvents fields; VerifyBackup also attaches it to its own
    ''' Restore. Setting the event wakes whichever wait loop is running.
    ''' </summary>
    Private Sub m_BackupObj_Complete(ByVal sender As Object, ByVal e As ServerMessageEventArgs) Handles m_BackupObj.Complete, m_RestoreObj.Complete
        m_ActivityCheckEvent.Set()
    End Sub

End Class
