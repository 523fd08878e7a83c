' Wraps one computer's row in the Servers table as a bindable object. A ServerInfo structure held
' in memory mirrors the row's identity and OS columns, while most settings read and write the row
' directly and raise PropertyChanged so bound views refresh. The constructor either builds a new
' row with defaults or adopts an existing one. When adopting, it checks the row's Security2
' checksum and encoded name and marks the item void on a mismatch. UseServer later refreshes the
' in-memory information through a communication service, writes it back with CopySvrInfoToRecord
' and recomputes the checksum. PrepareForWrite must run before the tables are saved: it stamps the
' alter fields and cascades to the item's AgentConfig and ConnectionItem children, the same
' collections DeleteServer and RejectChanges work through.
Imports ZendaTec
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib.WinAPIs
Imports MELRADEXEnumLib.MFTEnums
Imports MELRADEXLicenseLib4
Imports MELRADEXMsgManager4
Imports QuaroTo.MELRADEXServerSet

Public Class MELRADEXServerItem
    Implements IDisposable
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Trace label passed to the routine push and pop calls. The constructor appends the server id
    ''' and name, so each instance's trace entries read like "MELRADEXServerItem[3,FS01].UseServer".
    ''' </summary>
    Private ModuleName As String = "MELRADEXServerItem"
#Region "Server Definition"

    ''' <summary>
    ''' Key linking this item to its Servers row; the ServersRow getter uses it to find the row
    ''' again after the held row has been detached.
    ''' </summary>
    Private m_ServerId As Integer
    ''' <summary>
    ''' In-memory server information, copied to and from the row field by field. A SV_Type of 0
    ''' marks it as not yet validated, which makes UseServer query the server again.
    ''' </summary>
    Private m_SvrInfo As ServerInfo
    ''' <summary>
    ''' Set when the server cannot be trusted or reached; the ServerVoid setter, UseServer and the
    ''' constructor keep _ServerVoidReason in step with it.
    ''' </summary>
    Private m_ServerVoid As Boolean
    ''' <summary>
    ''' Communication service for this server, created lazily by ComService and dropped by
    ''' DeleteServer when its name matches this server's.
    ''' </summary>
    Friend m_ComService As MELRADEXComServiceSetLib.ComServiceItem
    Friend m_ServerSet As MELRADEXServerSet
    Private m_ServerActivated As Boolean = True
    Private m_ActivationChecked As Boolean = True

#End Region

#Region "Server File Record"
    ' The ServersRow is connected to the MELRADEXServerItem by the ServerId.
    ' For Add the record is added after the ServerItem is constructed.  The ServerItem is placed in the ServerList by the dataset Row Changed Event.
    ' For Delete the ServerItem is taken from the ServerList by the dataset Row Changing Event.
    Private _ServersRow As DBServers.ServersRow
    Friend Property ServersRow As DBServers.ServersRow
        Get
            ' Per-instance static guard: while the row is being swapped, handlers of the signalled
            ' PropertyChanged events may read ServersRow again, and this makes those nested reads
            ' return the new row instead of re-entering the lookup.
            Static ResettingToCurrentRow As Boolean
            Dim ThisServerRow As DBServers.ServersRow
            If ResettingToCurrentRow Then Return Me._ServersRow

            ' A detached row no longer belongs to the table. The current row with the same
            ' ServerId is looked up and, if found, replaces it, and all bound properties are
            ' re-signalled. If none is found the detached row is still returned.
            If Me._ServersRow.RowState = DataRowState.Detached Then
                ThisServerRow = g_ServersTables.Servers.FindByServerId(m_ServerId)
                If ThisServerRow IsNot Nothing Then
                    Me._ServersRow = ThisServerRow
                    ResettingToCurrentRow = True
                    SignalAllPropertiesChanged()
                    ResettingToCurrentRow = False
                End If
            End If

            Return Me._ServersRow
        End Get
        Set(ByVal value As DBServers.ServersRow)
            ' Setting copies the row's identity and OS columns into m_SvrInfo, writing only the
            ' fields that differ, and raises no change events; callers that need views refreshed
            ' must signal them themselves.
            Me._ServersRow = value
            If Me._ServersRow IsNot Nothing Then
                ' Copy all of the record values to the members, assuring that none need to be set by the IDE by their data change events.
                Me.m_ServerId = Me._ServersRow.ServerId
                With Me._ServersRow
                    If Me.m_SvrInfo.ServerName <> .ServerName Then Me.m_SvrInfo.ServerName = .ServerName
                    If Me.m_SvrInfo.SV_Type <> .SV_Type Then Me.m_SvrInfo.SV_Type = .SV_Type
                    If Me.m_SvrInfo.SID <> .SID Then Me.m_SvrInfo.SID = .SID
                    If Me.m_SvrInfo.DomainName <> .DomainName Then Me.m_SvrInfo.DomainName = .DomainName
                    If Me.m_SvrInfo.Provider <> .Provider Then Me.m_SvrInfo.Provider = .Provider
                    If Me.m_SvrInfo.VersionMajor <> .VersionMajor Then Me.m_SvrInfo.VersionMajor = .VersionMajor
                    If Me.m_SvrInfo.VersionMinor <> .VersionMinor Then Me.m_SvrInfo.VersionMinor = .VersionMinor
                    ' Copies only the row's NetType column, which holds the high word; the
                    ' constructor's trusted-record branch rebuilds the full value with NetSubType
                    ' afterwards.
                    If Me.m_SvrInfo.NetType <> .NetType Then Me.m_SvrInfo.NetType = .NetType
                    If Me.m_SvrInfo.Flags <> .SV_Flags Then Me.m_SvrInfo.Flags = .SV_Flags
                End With
            End If
        End Set
    End Property

    ''' <summary>
    ''' Signals changes in all displayable property values.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SignalAllPropertiesChanged()
        ' Each name is raised in turn, and OnPropertyChanged follows every one with a
        ' "ClassChanged" notification, so listeners see two events per entry.
        OnPropertyChanged("IsWin7")
        OnPropertyChanged("IsVista")
        OnPropertyChanged("IsWin2008R2")
        OnPropertyChanged("IsWin2008")
        OnPropertyChanged("IsWin2003")
        OnPropertyChanged("ServerType")
        OnPropertyChanged("ServerName")
        OnPropertyChanged("SID")
        OnPropertyChanged("Domain")
        OnPropertyChanged("Provider")
        OnPropertyChanged("OperSysName")
        OnPropertyChanged("AgentRunning")
        OnPropertyChanged("LicensedUse")
        OnPropertyChanged("ProductUse")
        OnPropertyChanged("SystemLimitMbps")
        OnPropertyChanged("SystemLimitPercent")
        OnPropertyChanged("TracePath")
        OnPropertyChanged("ServerVoid")
        OnPropertyChanged("ServerId")
        OnPropertyChanged("AgentRunning")
        OnPropertyChanged("RunsScheduler")
        OnPropertyChanged("TraceDriver")
        OnPropertyChanged("TraceIOService")
        OnPropertyChanged("TraceJrnlService")
        OnPropertyChanged("TraceStatusService")
        OnPropertyChanged("ServiceVersion")
        OnPropertyChanged("Flags")
        OnPropertyChanged("DiscoverOtherServices")
        OnPropertyChanged("AgentReg1C")
        OnPropertyChanged("AgentReg2C")
        OnPropertyChanged("HasScheduler")
        OnPropertyChanged("SchedBusyProcessId")
        OnPropertyChanged("PathAgentReg1")
        OnPropertyChanged("PathAgentReg2")
        OnPropertyChanged("OperSysName")
    End Sub

    ''' <summary>
    ''' Exception describing why the item is void; set back to Nothing whenever m_ServerVoid is
    ''' cleared by the ServerVoid setter, UseServer or the constructor.
    ''' </summary>
    Private _ServerVoidReason As DorleTra.MELRADEXException
    Public ReadOnly Property ServerVoidReason As DorleTra.MELRADEXException
        Get
            Return Me._ServerVoidReason
        End Get
    End Property

#Region "Data Used for Data Binding"

    Public ReadOnly Property AgentConfigs As ObjectModel.ObservableCollection(Of AgentConfig)
        Get
            Return Me._AgentConfigs
        End Get
    End Property
    ''' <summary>
    ''' Configurations of this server's agent, filled by AgentRunning and FindOrAddListenPort;
    ''' DeleteAllAgentConfigs and RejectChanges remove entries from it.
    ''' </summary>
    Private WithEvents _AgentConfigs As New ObjectModel.ObservableCollection(Of AgentConfig)
    ''' <summary>
    ''' Chosen by callers; while it is unset, AgentAccessName falls back to ServerName.
    ''' </summary>
    Private _PrimaryAgentConfig As AgentConfig
    Public Property PrimaryAgentConfig As AgentConfig
        Get
            Return Me._PrimaryAgentConfig
        End Get
        Set(ByVal value As AgentConfig)
            Me._PrimaryAgentConfig = value
        End Set
    End Property

    ''' <summary>
    ''' True when the row or any agent config or connection has pending changes. Reading
    ''' ConnectionsFromAgent here builds that collection from the table on first use.
    ''' </summary>
    Public ReadOnly Property HasChanges As Boolean
        Get
            If Me._ServersRow Is Nothing Then Return False
            ' A state other than Unchanged is passed to cAdoNet.VerifyRowChanged and read again
            ' afterwards, so the row counts as changed only if its state is still not Unchanged
            ' after that call.
            If Me._ServersRow.RowState <> DataRowState.Unchanged Then
                cAdoNet.VerifyRowChanged(g_ServersTables.Servers, Me._ServersRow)
                If Me._ServersRow.RowState <> DataRowState.Unchanged Then Return True
            End If
            For Each cf As AgentConfig In Me.AgentConfigs
                If cf.HasChanges Then Return True
            Next
            For Each ci As ConnectionItem In ConnectionsFromAgent
                If ci.HasChanges Then Return True
            Next
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Raised by UseServer and by the constructor just before the remote server's information is
    ''' queried, so listeners can prepare the connection first.
    ''' </summary>
    Public Event GettingServerInfo(ServerItem As MELRADEXServerItem)

    Private _PrivilegesNeeded As MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges
    Public Property PrivilegesNeeded As MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges
        Get
            Return Me._PrivilegesNeeded
        End Get
        Set(ByVal value As MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges)
            Me._PrivilegesNeeded = value
        End Set
    End Property

    Private _PrivilegesEnabled As MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges
    Public Property PrivilegesEnabled As MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges
        Get
            Return Me._PrivilegesEnabled
        End Get
        Set(ByVal value As MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges)
            Me._PrivilegesEnabled = value
        End Set
    End Property

    Private _Volumes As Object
    Public Property Volumes As Object
        Get
            Return Me._Volumes
        End Get
        Set(ByVal value As Object)
            Me._Volumes = value
        End Set
    End Property

    Private _ShareSet As Object
    Public Property ShareSet As Object
        Get
            Return Me._ShareSet
        End Get
        Set(ByVal value As Object)
            Me._ShareSet = value
        End Set
    End Property

    ''' <summary>
    ''' Counts values accepted by the AgentReg2 setter, which stops accepting new ones at 10;
    ''' PrepareForWrite resets it to 0 when it returns True.
    ''' </summary>
    Private _NumPswdChanges As Integer
    Public Property NumPswdChanges As Integer
        Get
            Return Me._NumPswdChanges
        End Get
        Set(ByVal value As Integer)
            Me._NumPswdChanges = value
        End Set
    End Property

    Private _RootRefCount As Integer
    Public Property RootRefCount As Integer
        Get
            Return Me._RootRefCount
        End Get
        Set(ByVal value As Integer)
            Me._RootRefCount = value
        End Set
    End Property

    Public ReadOnly Property ComService As MELRADEXComServiceSetLib.ComServiceItem
        Get
            ' Created on first read and then cached. If the agent is not running, the set's local
            ' service item is used; otherwise an item is found or created by ServerName with the
            ' unsecured RPC flag. Later changes to AgentRunning do not replace the cached item.
            If m_ComService Is Nothing Then
                If AgentRunning = False Then
                    m_ComService = m_ServerSet.m_ComServiceSet.LocalServiceItem
                Else
                    m_ComService = m_ServerSet.m_ComServiceSet.FindOrCreateServiceItem(ServerName, "", MELRADEXEnumLib.MFTEnums.AgentConfig_Flags.RPCUnsecured)
                End If
            End If
            Return m_ComService
        End Get
    End Property

    ''' <summary>
    ''' The server name is returned with "[xxx]" appended if there is another server item with the same server name and a different server id.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayName As String
        Get
            Dim name As String = ServerName

            ' Compares names case-insensitively against every other item in g_ServerSet, skipping
            ' this one by ServerId. For example, items named "FS01" and "fs01" each append their
            ' own AgentAccessName, as in "FS01[FS01B]"; the loop stops at the first duplicate.
            For Each sv As MELRADEXServerItem In g_ServerSet.Servers
                If sv.ServerId <> Me.m_ServerId AndAlso sv.ServerName.Equals(Me.ServerName, StringComparison.InvariantCultureIgnoreCase) Then
                    name &= "[" & AgentAccessName & "]"
                    Exit For
                End If
            Next
            Return name
        End Get
    End Property

    ''' <summary>
    ''' Rejects all changes to the ServerItem and its related items since the last database update or the ServerItem was created.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RejectChanges()
        ' The row is rolled back first; DataRow.RejectChanges detaches a row that was still in the
        ' Added state.
        If Me._ServersRow IsNot Nothing Then Me._ServersRow.RejectChanges()
        ' Reset all inner-class data to new field values
        Dim addedrcds As New List(Of AgentConfig)
        For Each ac As AgentConfig In Me.AgentConfigs
            If ac.HasChanges Then
                If ac.AgentConfigsRow.RowState = DataRowState.Added Then addedrcds.Add(ac)
                ac.RejectChanges()
            End If
        Next

        ' Removes the rolled-back new configs, which no longer have rows in the table; connection
        ' items are left as they are.
        For Each ac As AgentConfig In addedrcds
            Me.AgentConfigs.Remove(ac)
        Next
        SignalAllPropertiesChanged()
    End Sub

    ''' <summary>
    ''' The delete server process begins by marking all related server rows in Servers.mdf for deletion.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub DeleteServer()
        Dim PushCount As Integer

        Try
            ' The push/pop pair brackets the routine in the trace stack; the count returned here
            ' is what the Finally pops, so both must stay paired in every routine that uses them.
            PushCount = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DeleteServer", -2)
            'Move all of the Mft rows with this Agent to a copy of the connection changes.

            For Each ServerItem In g_ServerSet.Servers
                ' Each pass stops at the first change and starts over, because removing from the
                ' ObservableCollection while enumerating it would invalidate the For Each. The
                ' While ends only after a full pass changes nothing, so each DeleteConnection call
                ' must leave its item either Deleted or no longer pointing at this server.
                Dim loopflag = True
                While loopflag
                    loopflag = False
                    For Each CI In ServerItem.ConnectionsFromAgent
                        ' Items whose rows are already marked Deleted are dropped from the
                        ' collection, including those deleted during the previous pass.
                        If CI.AgentConnectionsRow.RowState = DataRowState.Deleted Then
                            ServerItem.ConnectionsFromAgent.Remove(CI)
                            loopflag = True
                            Exit For
                        End If
                        ' A connection is removed if this server is its source, routing or
                        ' destination agent. Every server in the set is scanned, not just this
                        ' one.
                        If (CI.SourceAgentId = Me.ServerId OrElse CI.RoutingAgentId = Me.ServerId OrElse CI.DestAgentId = Me.ServerId) Then
                            CI.DeleteConnection()
                            loopflag = True
                            Exit For
                        End If
                    Next
                End While
            Next
            'Delete the AgentConfigs records
            'Create a list of the AgentConfig rows and delete them from the table with a for each statement because the entries in the list are Datarowview which is not an AgentConfigsRow
            Dim acrecs = (From c As DBServers.AgentConfigsRow In g_ServersTables.AgentConfigs Where c.AgentId = Me.ServerId Select c).ToList
            ' Rows that were never saved are removed from the table outright; saved rows are only
            ' marked Deleted so the deletion reaches the database when the table is updated.
            ' ToList built the list first, so the table can change during this loop.
            For Each cf In acrecs
                If cf.RowState = DataRowState.Added Then
                    g_ServersTables.AgentConfigs.Rows.Remove(cf)
                Else
                    cf.Delete()
                End If
            Next

            ' The name is taken before the row is deleted and compared with the com service's
            ' upper-cased name, so a service item registered under another name is kept.
            Dim ServerNameUpper As String = Me.ServerName.ToUpperInvariant
            ' The Servers row is deleted only after the connections and configs above have been
            ' handled.
            Me.ServersRow.Delete()
            If Me.m_ComService IsNot Nothing AndAlso Me.m_ComService.ComServerNameUpper = ServerNameUpper Then
                Me.m_ServerSet.m_ComServiceSet.RemoveComServiceItem(Me.m_ComService)
                Me.m_ComService = Nothing
            End If
        Catch ex As Exception
            ' Errors are attached to the trace and rethrown; rows already marked or removed stay
            ' in their new state.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Sub

    ''' <summary>
    ''' This routine writes the SureSync license use in a term list to trace.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TraceLicenses()
        ' Trace the server's licenses
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            ' Each licensed product adds its text followed by ", ", so the last one keeps a
            ' trailing separator. For example, a server with ComAgent and ArchiveSource logs "FS01
            ' is licensed as a Server for: Communications Service, Archive Source, ".
            Dim sb As New System.Text.StringBuilder(1024)
            sb.Append(Me.ServerName)
            If (Me.Flags And ServersFlags.Workstation) <> 0 Then
                sb.Append(" is licensed as a Workstation for: ")
            Else
                sb.Append(" is licensed as a Server for: ")
            End If
            If (Me.LicensedUse And ProductFlags.SureSync) <> 0 Then sb.Append("SureSync, ")
            If (Me.LicensedUse And ProductFlags.ComAgent) <> 0 Then sb.Append("Communications Service, ")
            If (Me.LicensedUse And ProductFlags.ArchiveSource) <> 0 Then sb.Append("Archive Source, ")
            If (Me.LicensedUse And ProductFlags.MigratePro) <> 0 Then sb.Append("MigratePro, ")
            If (Me.LicensedUse And ProductFlags.Locking) <> 0 Then sb.Append("Locking, ")
            If (Me.LicensedUse And ProductFlags.SyncEndpoint) <> 0 Then sb.Append("SureSync Endpoint, ")
            If (Me.LicensedUse And ProductFlags.SQLProtect) <> 0 Then sb.Append("SQL Protect, ")
            cMELRADEX.cMELRADEXLog.InsertMsg(sb.ToString, True, True)
        End If

    End Sub

    Public Property ServerVoid As Boolean
        Get
            Return Me.m_ServerVoid
        End Get
        Set(ByVal value As Boolean)
            ' Setting True builds a critical UI-error reason from message 5852 formatted with
            ' ServerName, with no inner exception; setting False clears the reason. The
            ' notification is raised even when the value did not change.
            Me.m_ServerVoid = value
            If Me.m_ServerVoid Then
                Me._ServerVoidReason = New DorleTra.MELRADEXException(MELRADEXMsgManager4.cMELRADEX, Nothing, 0, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5852), Me.ServerName),
                                                    EventSeverity.Critical, EventCategory.UIError, "")
            Else
                Me._ServerVoidReason = Nothing
            End If
            Me.OnPropertyChanged("ServerVoid")
        End Set
    End Property

    Public ReadOnly Property PlatformId() As Integer
        Get
            Return Me.m_SvrInfo.PlatformID
        End Get
    End Property

    Public ReadOnly Property ServerName() As String
        Get
            Return Me.m_SvrInfo.ServerName
        End Get
    End Property

    Public Property ServerId() As Integer
        Get
            Return m_ServerId
        End Get
        Friend Set(ByVal value As Integer)
            Me.m_ServerId = value
            ' Written through to the row so both keys stay equal; the ServersRow getter relies on
            ' m_ServerId to find the row again.
            Me.ServersRow.ServerId = Me.m_ServerId
            Me.OnPropertyChanged("ServerId")
        End Set
    End Property

    Public Property SID() As String
        Get
            ' Returned upper-cased with the invariant culture, while the stored value keeps the
            ' case it was set with.
            Return Me.m_SvrInfo.SID.ToUpperInvariant
        End Get
        Friend Set(ByVal value As String)
            Me.m_SvrInfo.SID = value
        End Set
    End Property

    Public ReadOnly Property SIDNameUse As MELRADEXEnumLib.WinAPIs.SID_NAME_USE
        Get
            Return Me.m_SvrInfo.SIDNameUse
        End Get
    End Property

    Public ReadOnly Property NICMAC As String
        Get
            Return $"{Me.m_SvrInfo.VersionMajor}.{Me.m_SvrInfo.VersionMinor}"
        End Get
    End Property

    Public ReadOnly Property VersionMajor As Integer
        Get
            Return Me.m_SvrInfo.VersionMajor
        End Get
    End Property

    Public ReadOnly Property VersionMinor As Integer
        Get
            Return Me.m_SvrInfo.VersionMinor
        End Get
    End Property

    Public Sub SetOSVersion(VersionMajor As Integer, VersionMinor As Integer)
        Dim PushCount As Integer
        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetOSVersion", -2)
            ' Writes the version to both m_SvrInfo and the row, then recomputes Security2 from the
            ' row's columns. Without that, the constructor's checksum test would void this server
            ' the next time its row is loaded.
            Me.m_SvrInfo.VersionMajor = VersionMajor
            Me.m_SvrInfo.VersionMinor = VersionMinor
            With Me.ServersRow
                .VersionMajor = VersionMajor
                .VersionMinor = VersionMinor
                .Security2 = Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
            End With
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Sub
    Public ReadOnly Property ServerType() As MELRADEXEnumLib.WinAPIs.SV_101_TYPES
        Get
            Return Me.m_SvrInfo.SV_Type
        End Get
    End Property

    Public ReadOnly Property Comment() As String
        Get
            Return Me.m_SvrInfo.Comment
        End Get
    End Property

    Public ReadOnly Property Domain() As String
        Get
            Return Me.m_SvrInfo.DomainName
        End Get
    End Property

    Public ReadOnly Property Provider() As String
        Get
            Return Me.m_SvrInfo.Provider
        End Get
    End Property

    Public ReadOnly Property NetType() As Integer
        Get
            Return Me.m_SvrInfo.NetType
        End Get
    End Property

    Public ReadOnly Property ProviderVersion() As Integer
        Get
            Return Me.m_SvrInfo.ProviderVersion
        End Get
    End Property

    ''' <summary>
    ''' Each OS test first requires the NT bit in SV_Type, then compares major.minor. Version 6.1
    ''' passes every test up to IsWin7 and IsWin2008R2 but not IsWin8; version 5.2 passes IsWin2K,
    ''' IsWinXP and IsWin2003 but none of the version-6 tests.
    ''' </summary>
    Public ReadOnly Property IsWinNT As Boolean
        Get
            Return (Me.m_SvrInfo.SV_Type And MELRADEXEnumLib.WinAPIs.SV_101_TYPES.SV_TYPE_NT) <> 0
        End Get
    End Property

    Public ReadOnly Property IsWin2K As Boolean
        Get
            Return (Me.m_SvrInfo.SV_Type And MELRADEXEnumLib.WinAPIs.SV_101_TYPES.SV_TYPE_NT) <> 0 AndAlso
                    Me.m_SvrInfo.VersionMajor >= 5
        End Get
    End Property

    Public ReadOnly Property IsWin2003 As Boolean
        Get
            ' A major version above 5 passes whatever the minor; at major 5 the minor must be 2 or
            ' more, so 5.1 fails and 6.0 passes.
            Return (Me.m_SvrInfo.SV_Type And MELRADEXEnumLib.WinAPIs.SV_101_TYPES.SV_TYPE_NT) <> 0 AndAlso
            (Me.m_SvrInfo.VersionMajor > 5 OrElse (Me.m_SvrInfo.VersionMajor = 5 AndAlso Me.m_SvrInfo.VersionMinor >= 2))
        End Get
    End Property

    Public ReadOnly Property IsWin2008 As Boolean
        Get
            Return (Me.m_SvrInfo.SV_Type And MELRADEXEnumLib.WinAPIs.SV_101_TYPES.SV_TYPE_NT) <> 0 AndAlso
                    Me.m_SvrInfo.VersionMajor >= 6
        End Get
    End Property

    Public ReadOnly Property IsWin2008R2 As Boolean
        Get
            Return (Me.m_SvrInfo.SV_Type And MELRADEXEnumLib.WinAPIs.SV_101_TYPES.SV_TYPE_NT) <> 0 AndAlso
            (Me.m_SvrInfo.VersionMajor > 6 OrElse (Me.m_SvrInfo.VersionMajor = 6 AndAlso Me.m_SvrInfo.VersionMinor >= 1))
        End Get
    End Property

    ''' <summary>
    ''' Same test as IsWin2008, so both are True for any NT version 6.0 or later.
    ''' </summary>
    Public ReadOnly Property IsVista As Boolean
        Get
            Return (Me.m_SvrInfo.SV_Type And MELRADEXEnumLib.WinAPIs.SV_101_TYPES.SV_TYPE_NT) <> 0 AndAlso
                    Me.m_SvrInfo.VersionMajor >= 6
        End Get
    End Property

    Public ReadOnly Property IsWin7 As Boolean
        Get
            Return (Me.m_SvrInfo.SV_Type And MELRADEXEnumLib.WinAPIs.SV_101_TYPES.SV_TYPE_NT) <> 0 AndAlso
            (Me.m_SvrInfo.VersionMajor > 6 OrElse (Me.m_SvrInfo.VersionMajor = 6 AndAlso Me.m_SvrInfo.VersionMinor >= 1))
        End Get
    End Property

    Public ReadOnly Property IsWin8 As Boolean
        Get
            Return (Me.m_SvrInfo.SV_Type And MELRADEXEnumLib.WinAPIs.SV_101_TYPES.SV_TYPE_NT) <> 0 AndAlso
            (Me.m_SvrInfo.VersionMajor > 6 OrElse (Me.m_SvrInfo.VersionMajor = 6 AndAlso Me.m_SvrInfo.VersionMinor >= 2))
        End Get
    End Property

    Public ReadOnly Property IsWinXP As Boolean
        Get
            Return (Me.m_SvrInfo.SV_Type And MELRADEXEnumLib.WinAPIs.SV_101_TYPES.SV_TYPE_NT) <> 0 AndAlso
            (Me.m_SvrInfo.VersionMajor > 5 OrElse (Me.m_SvrInfo.VersionMajor = 5 AndAlso Me.m_SvrInfo.VersionMinor >= 1))
        End Get
    End Property

    Public ReadOnly Property IsServer As Boolean
        Get
            Return (Me.m_SvrInfo.Flags And ServerInfo.MELRADEXServerInfoFlags.IsServer) <> 0
        End Get
    End Property

    Public ReadOnly Property IsNetwareNet As Boolean
        Get
            ' Only the high word of NetType names the network provider and the low word is a
            ' subtype, so &HFFFF0000 masks the subtype off before the comparison.
            Return (Me.m_SvrInfo.NetType And &HFFFF0000) = DorleTra.MELRADEXCommon.NetworkTypes.NETWARE
        End Get
    End Property

    Public ReadOnly Property IsNFSServer As Boolean
        Get
            ' The masked high word is matched against the three NFS server types; any other value,
            ' including 0 for a server with no known provider, returns False.
            Select Case CType(Me.m_SvrInfo.NetType And &HFFFF0000, DorleTra.MELRADEXCommon.NetworkTypes)
                Case DorleTra.MELRADEXCommon.NetworkTypes.NETWORK_NFS10_SERVER,
                     DorleTra.MELRADEXCommon.NetworkTypes.NETWORK_NFS20_SERVER,
                     DorleTra.MELRADEXCommon.NetworkTypes.NETWORK_NFS30_SERVER
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    Public ReadOnly Property IsBanyanNet As Boolean
        Get
            Return (Me.m_SvrInfo.NetType And &HFFFF0000) = DorleTra.MELRADEXCommon.NetworkTypes.BANYAN
        End Get
    End Property

    Public ReadOnly Property IsSyncEndpointClient As Boolean
        Get
            ' Read from the row's Flags, which the constructor sets for endpoint clients; unlike
            ' the OS tests these do not depend on m_SvrInfo.
            Return (ServersRow.Flags And ServersFlags.SyncEndpointClient) <> 0
        End Get
    End Property
    Public Property IsSyncEndpointClientEnabled As Boolean
        Get
            Return (ServersRow.Flags And ServersFlags.SyncEndpointClientEnabled) <> 0
        End Get
        Set(value As Boolean)
            ' Only the enabled bit is toggled; every other bit in the row's Flags is kept.
            If value Then
                ServersRow.Flags = ServersRow.Flags Or ServersFlags.SyncEndpointClientEnabled
            Else
                ServersRow.Flags = ServersRow.Flags And (Not ServersFlags.SyncEndpointClientEnabled)
            End If
            OnPropertyChanged("IsSyncEndpointClientEnabled")
        End Set
    End Property

    Public Property AgentRunning As Boolean
        Get
            ' The agent counts as running when the ComAgent bit is set in the row's ProductUse.
            Return (Me.ServersRow.ProductUse And ProductFlags.ComAgent) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' The setter exits early when the bit already has the requested value. Otherwise it
            ' changes the bit through ProductUse, whose setter masks LicensedUse to the new
            ' product bits, so clearing ComAgent here also clears it from LicensedUse.
            If value Then
                ' The SureSync Agent is now running.  Assure that at least one record is present.
                If (Me.ProductUse And ProductFlags.ComAgent) <> 0 Then Exit Property
                Me.ProductUse = Me.ProductUse Or ProductFlags.ComAgent
            Else
                If (Me.ProductUse And ProductFlags.ComAgent) = 0 Then Exit Property
                Me.ProductUse = Me.ProductUse And (Not ProductFlags.ComAgent)
            End If
            ' Whenever the bit actually changes and the server has no configs, two default TCP
            ' listen configs on dynamic port 0 are created. One is unsecured with no encryption;
            ' the other is secured, uses the default encryption type and allows local control.
            ' PrepareForWrite deletes every config again if the agent is not running when the
            ' tables are saved.
            If Me.AgentConfigs.Count = 0 Then   'Create a Config record
                Dim agc = g_ServersTables.AgentConfigs.NewAgentConfigsRow
                With agc
                    ' Each config gets a new GUID string as its key, and AgentId ties it to this
                    ' ServerId, which DeleteServer uses to find the rows.
                    .AgentConfigId = Guid.NewGuid().ToString()
                    .AgentId = Me.ServerId
                    .AlterDate = Date.UtcNow
                    .AlterUser = MELRADEXCommon.UserAndMachineNames
                    .BindingType = MELRADEXEnumLib.MFTEnums.BindingTypes.TCP
                    .EncryptionType = MELRADEXEnumLib.MFTEnums.EncryptionTypes.None
                    .Flags = AgentConfig_Flags.RPCUnsecured
                    .ListenAccessName = Me.ServerName
                    .PortNumber = 0  ' This is a dynamic port
                End With
                g_ServersTables.AgentConfigs.AddAgentConfigsRow(agc)
                Me.AgentConfigs.Add(New AgentConfig(Me, agc))

                agc = g_ServersTables.AgentConfigs.NewAgentConfigsRow
                With agc
                    .AgentConfigId = Guid.NewGuid().ToString()
                    .AgentId = Me.ServerId
                    .AlterDate = Date.UtcNow
                    .AlterUser = MELRADEXCommon.UserAndMachineNames
                    .BindingType = MELRADEXEnumLib.MFTEnums.BindingTypes.TCP
                    .EncryptionType = ValriRiaLib.ConnectionConfig.DefaultConfigEncryptionType
                    .Flags = AgentConfig_Flags.RPCSecured Or AgentConfig_Flags.AllowLocalControl
                    .ListenAccessName = Me.ServerName
                    .PortNumber = 0  ' This is a dynamic port
                End With
                g_ServersTables.AgentConfigs.AddAgentConfigsRow(agc)
                Me.AgentConfigs.Add(New AgentConfig(Me, agc))
            End If
            OnPropertyChanged("AgentRunning")
        End Set
    End Property

    Public Property RunsScheduler As Boolean
        Get
            ' Reading can modify the row: for a server with a scheduler whose NotSchedulerDisabled
            ' bit is clear, the getter sets the bit, which leaves the row Modified and makes
            ' HasChanges True although only a getter ran.
            If Me.ServersRow.HasScheduler AndAlso (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.NotSchedulerDisabled) = 0 Then    ' Turn the service on if it has a scheduler
                Me.ServersRow.ServiceConfigFlags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.NotSchedulerDisabled
            End If
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.NotSchedulerDisabled) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' In that same state the setter turns the bit on whatever value was passed, so a False
            ' written then still reads back as True.
            If Me.ServersRow.HasScheduler AndAlso (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.NotSchedulerDisabled) = 0 Then    ' Turn the service on if it has a scheduler
                Me.ServersRow.ServiceConfigFlags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.NotSchedulerDisabled
            ElseIf value Then
                Me.ServersRow.ServiceConfigFlags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.NotSchedulerDisabled
            Else
                Me.ServersRow.ServiceConfigFlags = Me.ServersRow.ServiceConfigFlags And (Not Server_ServiceConfigsFlags.NotSchedulerDisabled)
            End If
            OnPropertyChanged("RunsScheduler")
        End Set
    End Property
    Public ReadOnly Property OptionsText() As String
        Get
            ' Message 4922 formatted with DisplayName, so duplicated server names show their
            ' access name here too.
            Return String.Format(MELRADEX_Msg(4922), Me.DisplayName)
        End Get
    End Property

    Public Property TraceIOService As Boolean
        Get
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceIOService) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' Clearing IO tracing also clears the wrap bit, but only while TraceIOForAllRuleSets
            ' is off, because wrap stays valid while either trace source is on. Notifications are
            ' raised only when the flag word actually changed.
            Dim Flags As Integer
            If value Then
                Flags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceIOService
            Else
                '  TraceIO and TraceIOwrap are pair, turn both off
                Flags = Me.ServersRow.ServiceConfigFlags And Not Server_ServiceConfigsFlags.TraceIOService
                If Not Me.TraceIOForAllRuleSets Then   'Not on for all
                    Flags = Flags And Not Server_ServiceConfigsFlags.TraceIOServiceWrap
                End If
            End If
            If Flags <> Me.ServersRow.ServiceConfigFlags Then
                Me.ServersRow.ServiceConfigFlags = Flags
                OnPropertyChanged("TraceIOServiceWrap")
                OnPropertyChanged("TraceIOService")
            End If
        End Set
    End Property

    Public Property TraceIOServiceWrap As Boolean
        Get
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceIOServiceWrap) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' Flags starts as the current value, so a True request while neither TraceIOService
            ' nor TraceIOForAllRuleSets is on leaves it unchanged and raises nothing; the wrap bit
            ' cannot exist without one of them.
            Dim Flags As Integer = Me.ServersRow.ServiceConfigFlags
            If value Then
                If Me.TraceIOService OrElse Me.TraceIOForAllRuleSets Then   ' Only set if Trace (all rule sets or one has been set).
                    Flags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceIOServiceWrap
                End If
            Else
                ' Turn the IOServiceWrap flag off.
                Flags = Me.ServersRow.ServiceConfigFlags And Not Server_ServiceConfigsFlags.TraceIOServiceWrap
            End If
            If Flags <> Me.ServersRow.ServiceConfigFlags Then
                Me.ServersRow.ServiceConfigFlags = Flags
                OnPropertyChanged("TraceIOServiceWrap")
            End If
        End Set
    End Property

    Public Property TraceIOForAllRuleSets As Boolean
        Get
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceAllRunTasks) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' Mirror of TraceIOService: dropping all-rule-sets tracing clears the wrap bit unless
            ' TraceIOService is still on.
            Dim Flags As Integer
            If value Then
                Flags = ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceAllRunTasks
            Else
                ' TraceIO and TraceIOwrap are paired, so turn both off.
                Flags = ServersRow.ServiceConfigFlags And Not Server_ServiceConfigsFlags.TraceAllRunTasks
                If Me.TraceIOService = False Then
                    Flags = Flags And Not Server_ServiceConfigsFlags.TraceIOServiceWrap
                End If
            End If
            If Flags <> Me.ServersRow.ServiceConfigFlags Then
                Me.ServersRow.ServiceConfigFlags = Flags
                OnPropertyChanged("TraceIOServiceWrap")
                OnPropertyChanged("TraceIOForAllRuleSets")
            End If
        End Set
    End Property

    Public Property TraceJrnlService As Boolean
        Get
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceJrnlService) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' Clearing journal tracing also clears TraceDriver, and clears the wrap bit unless
            ' journal tracing for all rule sets is on; the three notifications cover every bit
            ' that may have changed.
            Dim Flags As Integer
            If value Then
                Flags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceJrnlService
            Else
                '  TraceJrnl and TraceJrnlwrap are pair, turn both off
                Flags = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.TraceJrnlService Or
                                                                  Server_ServiceConfigsFlags.TraceDriver)
                If Not Me.TraceJournalForAllRuleSets Then   'Not on for all
                    Flags = Flags And Not Server_ServiceConfigsFlags.TraceJrnlServiceWrap
                End If
            End If
            If Flags <> Me.ServersRow.ServiceConfigFlags Then
                Me.ServersRow.ServiceConfigFlags = Flags
                OnPropertyChanged("TraceJrnlService")
                OnPropertyChanged("TraceJrnlServiceWrap")
                OnPropertyChanged("TraceDriver")
            End If
        End Set
    End Property

    Public Property TraceJrnlServiceWrap As Boolean
        Get
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceJrnlServiceWrap) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' Same rule as the IO wrap: a True request takes effect only while TraceJrnlService or
            ' TraceJournalForAllRuleSets is on.
            Dim Flags As Integer = Me.ServersRow.ServiceConfigFlags
            If value Then
                If Me.TraceJrnlService OrElse Me.TraceJournalForAllRuleSets Then   ' Only set if Trace (all rule sets or one has been set).
                    Flags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceJrnlServiceWrap
                End If
            Else
                ' Turn the JrnlServiceWrap flag off.
                Flags = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.TraceJrnlServiceWrap)
            End If
            If Flags <> Me.ServersRow.ServiceConfigFlags Then
                Me.ServersRow.ServiceConfigFlags = Flags
                OnPropertyChanged("TraceJrnlServiceWrap")
            End If
        End Set
    End Property

    Public Property TraceJournalForAllRuleSets As Boolean
        Get
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceAllWRunTasks) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' Uses the TraceAllWRunTasks bit; on clearing, the journal wrap bit is kept only while
            ' TraceJrnlService is still on.
            Dim Flags As Integer
            If value Then
                Flags = ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceAllWRunTasks
            Else
                ' TraceJrnl and TraceJrnlwrap are paired, so turn both off.
                Flags = ServersRow.ServiceConfigFlags And Not Server_ServiceConfigsFlags.TraceAllWRunTasks
                If Me.TraceJrnlService = False Then
                    Flags = Flags And Not Server_ServiceConfigsFlags.TraceJrnlServiceWrap
                End If
            End If
            If Flags <> Me.ServersRow.ServiceConfigFlags Then
                Me.ServersRow.ServiceConfigFlags = Flags
                OnPropertyChanged("TraceJrnlServiceWrap")
                OnPropertyChanged("TraceJournalForAllRuleSets")
            End If
        End Set
    End Property

    Public Property TraceDriver As Boolean
        Get
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceDriver) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' Turning the driver trace on also turns journal tracing on, the counterpart of
            ' TraceJrnlService's setter clearing the driver bit. Turning it off leaves journal
            ' tracing as it was.
            Dim Flags As Integer
            If value Then
                Flags = (Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceDriver) Or Server_ServiceConfigsFlags.TraceJrnlService
            Else
                Flags = Me.ServersRow.ServiceConfigFlags And Not Server_ServiceConfigsFlags.TraceDriver
            End If
            If Flags <> Me.ServersRow.ServiceConfigFlags Then
                Me.ServersRow.ServiceConfigFlags = Flags
                OnPropertyChanged("TraceJrnlService")
                OnPropertyChanged("TraceDriver")
            End If
        End Set
    End Property

    Public Property TraceStatusService As Boolean
        Get
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceStatusService) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' Unlike the IO and journal pairs, turning status tracing off always clears its wrap
            ' bit too, since no all-rule-sets bit exists for status tracing.
            Dim Flags As Integer
            If value Then
                Flags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceStatusService
            Else
                '  TraceStatus and TraceStatusWrap are pair, turn both off
                Flags = Me.ServersRow.ServiceConfigFlags And Not (Server_ServiceConfigsFlags.TraceStatusService Or
                                                                  Server_ServiceConfigsFlags.TraceStatusServiceWrap)
            End If
            If Flags <> Me.ServersRow.ServiceConfigFlags Then
                Me.ServersRow.ServiceConfigFlags = Flags
                OnPropertyChanged("TraceStatusService")
                OnPropertyChanged("TraceStatusServiceWrap")
            End If
        End Set
    End Property

    Public Property TraceStatusServiceWrap As Boolean
        Get
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.TraceStatusServiceWrap) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' Setting wrap also sets TraceStatusService, so wrap never stands alone; clearing wrap
            ' leaves the status trace on.
            Dim Flags As Integer
            If value Then
                Flags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.TraceStatusServiceWrap Or Server_ServiceConfigsFlags.TraceStatusService
            Else
                Flags = Me.ServersRow.ServiceConfigFlags And Not Server_ServiceConfigsFlags.TraceStatusServiceWrap
            End If
            If Flags <> Me.ServersRow.ServiceConfigFlags Then
                Me.ServersRow.ServiceConfigFlags = Flags
                OnPropertyChanged("TraceStatusService")
                OnPropertyChanged("TraceStatusServiceWrap")
            End If
        End Set
    End Property

    Public Property AgentTracePath() As String
        Get
            Return Me.ServersRow.AgentTracePath
        End Get
        Set(ByVal value As String)
            ' The string setters write only when the value differs, so equal input leaves the row
            ' untouched. VB's <> treats Nothing and "" as equal, so replacing one with the other
            ' is skipped.
            If value <> Me.ServersRow.AgentTracePath Then
                Me.ServersRow.AgentTracePath = value
                OnPropertyChanged("AgentTracePath")
            End If
        End Set
    End Property

    Public Property AlterUser As String
        Get
            Return Me.ServersRow.AlterUser
        End Get
        Set(ByVal value As String)
            If value <> Me.ServersRow.AlterUser Then
                Me.ServersRow.AlterUser = value
                OnPropertyChanged("AlterUser")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Auto-property held only in this object; it is neither read from nor written to the row's
    ''' AgentOptions column, which the constructor sets to 0.
    ''' </summary>
    Public Property AgentOptions As Integer

    Public Property CertFindType As Security.Cryptography.X509Certificates.X509FindType
        Get
            Return Me.ServersRow.CertFindType
        End Get
        Set(ByVal value As Security.Cryptography.X509Certificates.X509FindType)
            If value <> Me.ServersRow.CertFindType Then
                Me.ServersRow.CertFindType = value
                OnPropertyChanged("CertFindType")
            End If
        End Set
    End Property

    Public Property CertMatchValue As String
        Get
            Return Me.ServersRow.CertMatchValue
        End Get
        Set(ByVal value As String)
            If value <> Me.ServersRow.CertMatchValue Then
                Me.ServersRow.CertMatchValue = value
                OnPropertyChanged("CertMatchValue")
            End If
        End Set
    End Property

    Public Property MaxDiskBusy As Single
        Get
            Return Me.ServersRow.MaxDiskBusy
        End Get
        Set(ByVal value As Single)
            If value <> Me.ServersRow.MaxDiskBusy Then
                Me.ServersRow.MaxDiskBusy = value
                OnPropertyChanged("MaxDiskBusy")
            End If
        End Set
    End Property

    Public Property MaxFileCopies As Short
        Get
            Return Me.ServersRow.MaxFileCopies
        End Get
        Set(ByVal value As Short)
            If value <> Me.ServersRow.MaxFileCopies Then
                Me.ServersRow.MaxFileCopies = value
                OnPropertyChanged("MaxFileCopies")
            End If
        End Set
    End Property

    Public Property PriorityAdjust As Short
        Get
            Return Me.ServersRow.PriorityAdjust
        End Get
        Set(ByVal value As Short)
            If value <> Me.ServersRow.PriorityAdjust Then
                Me.ServersRow.PriorityAdjust = value
                OnPropertyChanged("PriorityAdjust")
            End If
        End Set
    End Property

    Public Property SendIPAddresses As String
        Get
            Return Me.ServersRow.SendIPAddress
        End Get
        Set(ByVal value As String)
            ' Spaces are stripped before the comparison, so "A, B" is stored as "A,B", and
            ' re-entering the same list with different spacing changes nothing.
            value = Replace(value, " ", "")
            If value <> Me.ServersRow.SendIPAddress Then
                Me.ServersRow.SendIPAddress = value
                OnPropertyChanged("SendIPAddresses")
            End If
        End Set
    End Property

    ''' <summary>The GUID of the database whose Servers table holds this computer, as the server set read it; Guid.Empty while it is not known.</summary>
    Public Property DBGuid As Guid

    Public Property ServiceVersion As String
        Get
            Return Me.ServersRow.ServiceVersion
        End Get
        Set(ByVal value As String)
            If value <> Me.ServersRow.ServiceVersion Then
                Me.ServersRow.ServiceVersion = value
                OnPropertyChanged("ServiceVersion")
                ' OperSysName is signalled too, because its text includes the service version.
                OnPropertyChanged("OperSysName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Bits of the row's Flags column. ForceCompression is an alias sharing the
    ''' CompressTransmissions bit, and RequiresActivation adds the activation line to OperSysName.
    ''' </summary>
    <Flags>
    Public Enum ServersFlags
        Workstation = &H2
        DFS_Root = &H20
        FTP = &H40
        UseFTPProfile = &H80
        LockingDriverInstalled = &H200
        SyncEndpointClient = &H400
        SyncEndpointClientEnabled = &H800
        CompressTransmissions = &H4000
        ForceCompression = CompressTransmissions
        RequiresActivation = &H800000
    End Enum

    Public Property Flags As ServersFlags
        Get
            Return CType(ServersRow.Flags, ServersFlags)
        End Get
        Set(ByVal value As ServersFlags)
            If ServersRow.Flags <> value Then
                ServersRow.Flags = value
            End If
            ' The row is written only when the value differs, but Flags and OperSysName are
            ' signalled on every set.
            OnPropertyChanged("Flags")
            OnPropertyChanged("OperSysName")
        End Set
    End Property

    ''' <summary>
    ''' Controls access to the license for a computer.
    ''' </summary>
    ''' <remarks></remarks>
    <Flags>
    Public Enum ProductFlags
        none = 0
        SureSync = &H1              ' License use for SureSync.
        MigratePro = &H2
        ComAgent = &H4              'SureSync Is running or Is a member of a SQueue
        ArchiveSource = &H8
        Locking = &H10
        SQLProtect = &H20
        SyncSlot = &H40             ' The computer holds one of the licensed server or workstation slots.
        SyncEndpoint = &H80
        ComAgentLicenseRequired = &H100
        ''' <summary>
        ''' Its value, &amp;H2, equals MigratePro's, which is why it only has meaning when tested
        ''' against Flags.
        ''' </summary>
        WorkStation = ServersFlags.Workstation  ' Tested against Flags, where it is the workstation bit.
    End Enum
    ''' <summary>
    ''' Controls access to the license for a computer.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LicensedUse As ProductFlags
        Get
            Return CType(ServersRow.LicensedUse, ProductFlags)
        End Get
        Set(ByVal value As ProductFlags)
            ' Stored as an integer column and cast to ProductFlags; the setter writes and signals
            ' only when the value differs.
            If ServersRow.LicensedUse <> value Then
                ServersRow.LicensedUse = value
                OnPropertyChanged("LicensedUse")
            End If
        End Set
    End Property

    Public Property ProductUse As ProductFlags
        Get
            Return CType(ServersRow.ProductUse, ProductFlags)
        End Get
        Set(ByVal value As ProductFlags)
            If ServersRow.ProductUse <> value Then
                ServersRow.ProductUse = value
                ' Licensed use is kept a subset of product use. For example, with LicensedUse =
                ' ComAgent|Locking (&H14) and a new ProductUse of Locking (&H10), LicensedUse
                ' becomes &H10, and its own setter raises LicensedUse.
                LicensedUse = LicensedUse And value
                OnPropertyChanged("ProductUse")
            End If
        End Set
    End Property

    Public Property DiscoverOtherServices As Boolean
        Get
            Return (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.DiscoverOtherServices) <> 0
        End Get
        Set(ByVal value As Boolean)
            Dim Flags As Server_ServiceConfigsFlags
            ' The integer column is cast to the flag enum for the bit work and back with CInt for
            ' comparing and storing.
            Flags = CType(Me.ServersRow.ServiceConfigFlags, Server_ServiceConfigsFlags)
            If value Then
                Flags = Flags Or Server_ServiceConfigsFlags.DiscoverOtherServices
            Else
                Flags = Flags And Not Server_ServiceConfigsFlags.DiscoverOtherServices
            End If
            If CInt(Flags) <> Me.ServersRow.ServiceConfigFlags Then
                Me.ServersRow.ServiceConfigFlags = CInt(Flags)
                OnPropertyChanged("DiscoverOtherServices")
            End If
        End Set
    End Property


    Public Property SystemLimitBytesPerMS As Single
        Get
            Return Me.ServersRow.SystemLimitBytesPerMS
        End Get
        Set(ByVal value As Single)
            ' Shares its column with SystemLimitMbps, so the setter signals the derived Mbps name.
            Me.ServersRow.SystemLimitBytesPerMS = value
            OnPropertyChanged("SystemLimitMbps")
        End Set
    End Property

    Public Property SystemLimitPercentOfNet As Single
        Get
            Return Me.ServersRow.SystemLimitPercentOfNet
        End Get
        Set(ByVal value As Single)
            Me.ServersRow.SystemLimitPercentOfNet = value
            OnPropertyChanged("SystemLimitPercent")
        End Set
    End Property

    Public Property SystemLimitMbps As Double
        Get
            ' Bytes per millisecond times 8 gives kilobits per second, and dividing by 1000 gives
            ' Mbps: 1250 bytes/ms reads as 10, and setting 10 stores 1250.
            Return Me.ServersRow.SystemLimitBytesPerMS * 8 / 1000
        End Get
        Set(ByVal value As Double)
            Me.ServersRow.SystemLimitBytesPerMS = CSng(value * 1000 / 8)
            OnPropertyChanged("SystemLimitMbps")
        End Set
    End Property

    Public Property SystemLimitPercent As Double
        Get
            ' The column holds a fraction of the network: 0.25 reads as 25, and setting 25 stores
            ' 0.25. The constructor's default of 1.0 reads as 100.
            Return Me.ServersRow.SystemLimitPercentOfNet * 100
        End Get
        Set(ByVal value As Double)
            Me.ServersRow.SystemLimitPercentOfNet = CSng(value / 100)
            OnPropertyChanged("SystemLimitPercent")
        End Set
    End Property

    Public ReadOnly Property AgentAccessName As String
        Get
            ' DisplayName and FindOrAddListenPort rely on this fallback when no primary config has
            ' been chosen.
            If PrimaryAgentConfig Is Nothing Then Return Me.ServerName

            Return Me.PrimaryAgentConfig.ListenAccessName
        End Get
    End Property

    Public Property AgentReg1 As String
        Get
            ' Returns an empty string unless the agent is running, although the row keeps its
            ' value; the setter writes whatever AgentRunning says and clears the cached
            ' AgentReg1S.
            Return If(AgentRunning, Me.ServersRow.AgentReg1, "")
        End Get
        Set(value As String)
            If Me.ServersRow.AgentReg1 <> value Then
                Me.ServersRow.AgentReg1 = value
                _AgentReg1S = Nothing
            End If
        End Set
    End Property

    Private _AgentReg1S As String
    Public ReadOnly Property AgentReg1S() As String
        Get
            ' Computed once through the com service's ProcessValue and cached; AgentReg1 and
            ' AgentReg1C clear the cache when the stored value changes. Reading it may create the
            ' com service item.
            If _AgentReg1S Is Nothing Then _AgentReg1S = Me.ComService.ProcessValue(Me.AgentReg1)
            Return _AgentReg1S
        End Get
    End Property

    Public Property AgentReg1C As String
        Get
            ' Decoded from the row with translation key 1, and again only while the agent is
            ' running.
            Return If(AgentRunning, MELRADEXCrypto.Symmetric.TranslateFrom(Me.ServersRow.AgentReg1, 1), "")
        End Get
        Set(value As String)
            ' When the stored value starts with "*7", it is re-encoded from the new value without
            ' a comparison. Otherwise it is rewritten only if the decoded text differs, so equal
            ' input leaves the row unchanged. The notification is raised either way.
            If Len(Me.ServersRow.AgentReg1) > 0 AndAlso Me.ServersRow.AgentReg1.StartsWith("*7") Then
                Me.ServersRow.AgentReg1 = MELRADEXCrypto.Symmetric.TranslateTo(value, 1)
                _AgentReg1S = Nothing
            ElseIf value <> MELRADEXCrypto.Symmetric.TranslateFrom(Me.ServersRow.AgentReg1, 1) Then
                Me.ServersRow.AgentReg1 = MELRADEXCrypto.Symmetric.TranslateTo(value, 1)
                _AgentReg1S = Nothing
            End If
            OnPropertyChanged("AgentReg1C")
        End Set
    End Property

    Public Property AgentReg2 As String
        Get
            Return If(AgentRunning, Me.ServersRow.AgentReg2, "")
        End Get

        Set(value As String)
            ' The cached AgentReg2S is cleared even when the write below is skipped.
            _AgentReg2S = Nothing
            ' Limit the changes for each password to 10 loads, for debugging.
            If Me.ServersRow.AgentReg2 <> value AndAlso Me.NumPswdChanges < 10 Then
                Me.ServersRow.AgentReg2 = value
                ' Once ten values have been accepted, further differing values are dropped without
                ' notice until PrepareForWrite returns True and resets the count; AgentReg2C
                ' writes the column directly and is not counted.
                Me.NumPswdChanges += 1
            End If
        End Set
    End Property

    Private _AgentReg2S As String
    Public ReadOnly Property AgentReg2S() As String
        Get
            If _AgentReg2S Is Nothing Then _AgentReg2S = Me.ComService.ProcessValue(Me.AgentReg2)
            Return _AgentReg2S
        End Get
    End Property

    Public Property AgentReg2C As String
        Get
            ' Decoded with translation key 2, only while the agent is running.
            Return If(AgentRunning, MELRADEXCrypto.Symmetric.TranslateFrom(Me.ServersRow.AgentReg2, 2), "")
        End Get
        Set(value As String)
            ' Same rule as AgentReg1C: a stored "*7" value is always re-encoded with key 2, other
            ' values only when the decoded text differs.
            If Len(Me.ServersRow.AgentReg2) > 0 AndAlso Me.ServersRow.AgentReg2.StartsWith("*7") Then
                Me.ServersRow.AgentReg2 = MELRADEXCrypto.Symmetric.TranslateTo(value, 2)
                _AgentReg2S = Nothing
            ElseIf value <> MELRADEXCrypto.Symmetric.TranslateFrom(Me.ServersRow.AgentReg2, 2) Then
                Me.ServersRow.AgentReg2 = MELRADEXCrypto.Symmetric.TranslateTo(value, 2)
                _AgentReg2S = Nothing
            End If
            OnPropertyChanged("AgentReg2C")
        End Set
    End Property

    Public Property HasScheduler As Boolean      'When Not present the agent configs has this flag
        Get
            Return Me.ServersRow.HasScheduler
        End Get
        Set(ByVal value As Boolean)
            If Me.ServersRow.HasScheduler <> value Then
                Me.ServersRow.HasScheduler = value
                ' Gaining a scheduler turns the NotSchedulerDisabled bit on, the same rule
                ' RunsScheduler's getter applies; losing one leaves the bit as it is.
                If Me.ServersRow.HasScheduler AndAlso (Me.ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.NotSchedulerDisabled) = 0 Then    ' Turn the service on if it has a scheduler
                    Me.ServersRow.ServiceConfigFlags = Me.ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.NotSchedulerDisabled
                    OnPropertyChanged("RunsScheduler")
                End If
                OnPropertyChanged("HasScheduler")
            End If
        End Set
    End Property

    Public Property SchedBusyProcessId As Integer
        Get
            Return Me.ServersRow.SchedBusyProcessId
        End Get
        Set(ByVal value As Integer)
            If Me.ServersRow.SchedBusyProcessId <> value Then
                Me.ServersRow.SchedBusyProcessId = value
                OnPropertyChanged("SchedBusyProcessId")
            End If
        End Set
    End Property

    Public ReadOnly Property SvrRowState As DataRowState
        Get
            ' Reads through ServersRow, so a detached row may first be swapped for the table's
            ' current one.
            Return Me.ServersRow.RowState
        End Get
    End Property
#End Region

    Public Sub ForceNewServerInfo()
        Dim PushCount As Integer
        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ForceNewServerInfo", -2)
            Me.m_SvrInfo.SV_Type = 0 '  This is done to assure that the server information is revalidated when the next server query is processed.

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Sub

    ''' <summary>
    ''' Assures that the current private server information agrees with what is in the Servername.mdf file.
    ''' </summary>
    ''' <remarks>
    ''' Returns true if the server information has changed since the last call.
    ''' Sets ServerVoid true if the server information cannot be accessed.
    ''' An SV_Type of 0 indicates that revalidation is needed.
    ''' </remarks>
    Public Function UseServer(ComService As MELRADEXComServiceSetLib.ComServiceItem) As Boolean
        Dim PushCount As Integer
        ' A Static local in an instance method, so each item keeps its own value across calls; it
        ' records when the periodic recheck first fired in no-UI mode.
        Static LastAltered As Date = #1/1/1900#
        Dim Today As Date
        Dim ServerChanged As Boolean

        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".UseServer", -2)
            Today = Date.UtcNow.Date
            ' A row saved as FTP whose agent now runs, queried through a given service, loses the
            ' FTP flag and is forced to revalidate as an ordinary server.
            If (Me.ServersRow.Flags And ServersFlags.FTP) <> 0 AndAlso Me.AgentRunning AndAlso ComService IsNot Nothing Then
                'The AgentRunning check is needed to reset the SV_Type if it had been saved as FTP.
                ' Reset the type so it is checked again
                Me.ServersRow.Flags = Me.ServersRow.Flags And Not ServersFlags.FTP
                Me.m_SvrInfo.SV_Type = 0
            End If
            ServerChanged = (Me.m_SvrInfo.SV_Type = 0)

            ' Without a user interface, a record last checked over six months ago is rechecked,
            ' but only if no such recheck has fired yet or the first one was under ten seconds
            ' ago. A record checked seven months ago is rechecked now and in calls during the next
            ' ten seconds; after that only an SV_Type of 0 triggers a refresh of this item.
            If Not ServerChanged AndAlso cMELRADEX.NoUserInterface Then
                ' Don't let the passwords get initialized repeatedly in customer situations.
                ServerChanged = Me.ServersRow.DateChecked.AddMonths(6) < Today AndAlso (LastAltered = #1/1/1900# OrElse Date.UtcNow < LastAltered.AddSeconds(10))
                If ServerChanged AndAlso LastAltered = #1/1/1900# Then LastAltered = Date.UtcNow
            End If

            If ServerChanged Then
                ' The void state is cleared up front; the Catch sets it again if the refresh
                ' throws.
                m_ServerVoid = False
                Me._ServerVoidReason = Nothing

                ' These values, captured before the refresh, decide the return value: True only if
                ' SV_Type, SID, the row's Flags or Security2 came out different. When no refresh
                ' runs the function returns False.
                Dim OldSVType As MELRADEXEnumLib.WinAPIs.SV_101_TYPES = Me.m_SvrInfo.SV_Type
                Dim OldSID As String = Me.m_SvrInfo.SID
                Dim OldFlags As Integer = Me.ServersRow.Flags
                Dim OldSecurity2 As Integer = Me.ServersRow.Security2

                ' Counts refreshes across the whole server set.
                g_ServerSet.ServerRecReChecks += 1

                Dim server As MELRADEXServerItem
                Dim ServerVoidException As DorleTra.MELRADEXException
                Dim VerifySvrInfo As ServerInfo

                ' FTP servers are not queried; a fixed server description with provider "FTP" and
                ' version 0.0 is written instead.
                If (Me.ServersRow.Flags And ServersFlags.FTP) <> 0 Then
                    ' This is an FTP server
                    Me.m_SvrInfo.SV_Type = SV_101_TYPES.SV_TYPE_SERVER
                    Me.m_SvrInfo.VersionMajor = 0
                    Me.m_SvrInfo.VersionMinor = 0
                    Me.m_SvrInfo.SID = ""
                    Me.m_SvrInfo.DomainName = ""
                    Me.m_SvrInfo.Provider = "FTP"
                    Me.m_SvrInfo.NetType = 0 ' NetworkTypes.NO_PREFERRED_VENDOR
                    Me.m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.IsServer
                    Me.ServersRow.DateChecked = Date.UtcNow
                    Me.CopySvrInfoToRecord()
                Else
                    ' Use the InstantAssist service to gather the Server's information.
                    RaiseEvent GettingServerInfo(Me)
                    ' The credentials and privileges come from the item for the machine the
                    ' service runs on, found by ComService.MachineName, which may be a different
                    ' item from this one. The query runs only when that item's service has a file
                    ' I/O connection; otherwise m_SvrInfo keeps its values.
                    server = Me.m_ServerSet.FindServer(ComService.MachineName.ComputerName)
                    If server.ComService.FileIOConnected Then
                        ServerVoidException = Nothing
                        VerifySvrInfo = ComService.GetServerInfo(Me.m_SvrInfo.ServerName, server.AgentReg1, server.AgentReg2, server.PrivilegesNeeded, ServerVoidException)
                        ' A returned exception is thrown so the Catch below marks the item void,
                        ' with it as the inner exception.
                        If ServerVoidException IsNot Nothing Then Throw ServerVoidException

                        ' Another error is returned by an NT machine when it is an unknown port.
                        If VerifySvrInfo.SV_Type <> 0 AndAlso VerifySvrInfo.VersionMajor > 0 Then
                            ' This is a recognized machine. i.e. NT Service, UNIX NFS, Exchange
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Ignoring error={VerifySvrInfo.ErrorCode} 0x{VerifySvrInfo.ErrorCode:x} from GetServerInfo", True, True)
                            ' A reply with a nonzero type and a major version above 0 describes
                            ' the machine well enough, so any error code on it is logged and
                            ' dropped.
                            VerifySvrInfo.ErrorCode = 0
                        End If

                        ' Only an error-free reply replaces the whole structure; otherwise the
                        ' previous information is kept and only the error code is taken over.
                        If VerifySvrInfo.ErrorCode = 0 Then
                            Me.m_SvrInfo = VerifySvrInfo
                        Else
                            Me.m_SvrInfo.ErrorCode = VerifySvrInfo.ErrorCode
                        End If

                        If Me.m_SvrInfo.ErrorCode <> 0 Then
                            ' For any error other than 53, the information is reset to a generic
                            ' server with version 0.0 and no SID or provider; for 53 the previous
                            ' values stay.
                            If Me.m_SvrInfo.ErrorCode <> 53 Then
                                Me.m_SvrInfo.SV_Type = SV_101_TYPES.SV_TYPE_SERVER
                                Me.m_SvrInfo.VersionMajor = 0
                                Me.m_SvrInfo.VersionMinor = 0
                                Me.m_SvrInfo.SID = ""
                                Me.m_SvrInfo.DomainName = ""
                                Me.m_SvrInfo.Provider = ""
                                Me.m_SvrInfo.NetType = 0 ' NetworkTypes.NO_PREFERRED_VENDOR
                                Me.m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.IsServer
                            Else
                                Me.ServersRow.DateChecked = Date.UtcNow
                            End If
                        End If
                        Me.ServersRow.DateChecked = Date.UtcNow
                    End If
                End If

                ' Update the record information with the current server information
                With Me.ServersRow
                    ' The refreshed values are written to the row before the Workstation bit is
                    ' derived from the IsServer flag. Security2 is recomputed last because the
                    ' checksum covers DateChecked and Flags.
                    CopySvrInfoToRecord()
                    ' With SV_Type still 0, as when no query ran, the Workstation bit is left
                    ' untouched.
                    If Me.m_SvrInfo.SV_Type <> 0 Then
                        If (Me.m_SvrInfo.Flags And ServerInfo.MELRADEXServerInfoFlags.IsServer) <> 0 Then
                            .Flags = .Flags And Not ServersFlags.Workstation
                        Else
                            .Flags = .Flags Or ServersFlags.Workstation
                        End If
                    End If

                    .DateChecked = Date.UtcNow
                    .Security2 = Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
                    UseServer = OldSVType <> Me.m_SvrInfo.SV_Type OrElse OldSID <> Me.m_SvrInfo.SID OrElse OldFlags <> Me.ServersRow.Flags OrElse OldSecurity2 <> .Security2
                End With
            End If

            ' Reset the trace path if the ComService returns a non-trivial version name
            If Len(ComService.FileSvcDLLVersion) > 0 Then Me.ServiceVersion = ComService.FileSvcDLLVersion

            ' Trace the server and agent configuration.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                ' The numeric text is the fallback if the value cannot be shown as a NetworkTypes
                ' name; the empty Catch keeps tracing from failing the refresh.
                Dim NetTypeString As String = Me.m_SvrInfo.NetType.ToString
                Try
                    NetTypeString = CType(Me.m_SvrInfo.NetType, DorleTra.MELRADEXCommon.NetworkTypes).ToString
                Catch
                End Try

                cMELRADEX.cMELRADEXLog.InsertMsg(
                    $"Domain={Me.Domain}, ServerName={Me.ServerName}, AgentAccessName={Me.AgentAccessName}, ServerVoid={Me.m_ServerVoid}" & vbCrLf &
                    $"Comment={Me.Comment}, Flags={Me.Flags.ToString}, ErrorCode={Me.m_SvrInfo.ErrorCode}" & vbCrLf &
                    $"NetType={NetTypeString}, PlatformId={Me.PlatformId}, Version={Me.VersionMajor & "." & Me.VersionMinor} {cMELRADEX.GetOperatingSystemName(Me.VersionMajor, Me.VersionMinor, Not Me.IsServer)}" & vbCrLf &
                    $"ServerType={Me.ServerType.ToString}, Provider={Me.Provider}, ProviderVersion={Me.ProviderVersion}" & vbCrLf &
                    $"IsServer={Me.IsServer}, IsWinNT={Me.IsWinNT}, IsWin2K={Me.IsWin2K}, IsNetwareNet={Me.IsNetwareNet}", True, True)

                Me.TraceLicenses()
            End If
        Catch ex As Exception
            ' Any failure, including a thrown query exception, is traced and turned into a void
            ' state instead of propagating; the reason wraps the original exception.
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, 0, 0, ex, "")
            Me.m_ServerVoid = True
            Me._ServerVoidReason = New DorleTra.MELRADEXException(MELRADEXMsgManager4.cMELRADEX, ex, 0, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5852), Me.ServerName),
                                                    EventSeverity.Critical, EventCategory.UIError, "")
        Finally
            ' Raised whether or not the refresh succeeded, covering every property that the
            ' m_SvrInfo and row changes above can affect.
            OnPropertyChanged("ServerVoid")
            OnPropertyChanged("ServiceVersion")
            OnPropertyChanged("Flags")
            OnPropertyChanged("PlatformId")
            OnPropertyChanged("VersionMajor")
            OnPropertyChanged("VersionMinor")
            OnPropertyChanged("Comment")
            OnPropertyChanged("NetType")
            OnPropertyChanged("ProviderVersion")
            OnPropertyChanged("IsServer")
            OnPropertyChanged("IsNFSServer")
            OnPropertyChanged("IsWin7")
            OnPropertyChanged("IsVista")
            OnPropertyChanged("IsWin2008R2")
            OnPropertyChanged("IsWin2008")
            OnPropertyChanged("IsWin2003")
            OnPropertyChanged("ServerType")
            OnPropertyChanged("ServerName")
            OnPropertyChanged("SID")
            OnPropertyChanged("SIDNameUse")
            OnPropertyChanged("Domain")
            OnPropertyChanged("Provider")
            OnPropertyChanged("OperSysName")
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Function

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        'PREVENT FINALIZE FROM BEING CALLED.
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal FromFinalize As Boolean)
        If FromFinalize Then
            cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & ".Finalize called", True, True)
        Else
            Try
                'DISPOSE OF MANAGED RESOURCES.
                Me.Volumes = Nothing
                GC.SuppressFinalize(Me)
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            End Try
        End If
    End Sub

    Friend Function PrepareForWrite() As Boolean
        Dim PushCount As Integer

        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PrepareForWrite", 0)
            ' Returns True with nothing to do for a missing or deleted row, which also lets the
            ' Finally reset the password-change count.
            If Me.ServersRow Is Nothing Then Return True
            If Me.ServersRow.RowState = DataRowState.Deleted Then Return True
            ' Copying the in-memory information first lets any difference from it count as a
            ' change in HasChanges.
            CopySvrInfoToRecord()

            Dim changed = Me.HasChanges
            ' VB's Or does not short-circuit, so every config of a stopped agent is deleted even
            ' when changes were already found, and the deletion result counts as a change.
            If Me.AgentRunning = False Then changed = changed Or DeleteAllAgentConfigs()
            ' Exit Function leaves the return value False, so an unchanged item keeps its alter
            ' stamp and its NumPswdChanges count.
            If Not changed Then Exit Function

            ' The alter stamp goes on the Servers row only; each child's PrepareForWrite handles
            ' its own row.
            Me.ServersRow.AlterDate = Date.UtcNow
            Me.ServersRow.AlterUser = MELRADEXCommon.UserAndMachineNames
            ' Update the AgentConfigs
            For Each AC As AgentConfig In Me.AgentConfigs
                AC.PrepareForWrite()
            Next
            ' Update the ConnectionsFromAgents Records
            For Each CI As ConnectionItem In Me.ConnectionsFromAgent
                CI.PrepareForWrite()
            Next
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Reads the function's return value: the count resets after a write or for a missing
            ' or deleted row, but not for an unchanged item or when an exception left the value
            ' False.
            If PrepareForWrite Then Me.NumPswdChanges = 0
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Function

    ''' <summary>
    ''' Called when the SureSync Agent is disabled, and it has entries in the AgentConfig table or a Service Name is specified.
    ''' All AgentConfigs entries are deleted.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DeleteAllAgentConfigs() As Boolean
        Dim PushCount As Integer

        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DeleteAllAgentConfigs", -2)

            ' When called from a thread other than the server set's dispatcher thread, the routine
            ' re-runs itself on the dispatcher through Invoke and returns that call's result; a
            ' Nothing result returns False.
            If m_ServerSet.Dispatcher IsNot Nothing AndAlso m_ServerSet.Dispatcher.Thread.ManagedThreadId <> Threading.Thread.CurrentThread.ManagedThreadId Then
                Dim R = m_ServerSet.Dispatcher.Invoke(Function() DeleteAllAgentConfigs(), New Object() {})       ' This does not work with real function & return value so use anonymous function & External return value.
                If R IsNot Nothing Then Return CBool(R)
                Exit Function
            End If

            ' Walks from the end so entries leaving the collection during DeleteConfig do not
            ' shift the indexes still to be visited; the result is True if any DeleteConfig
            ' returned True.
            For ndx As Integer = Me.AgentConfigs.Count - 1 To 0 Step -1
                DeleteAllAgentConfigs = DeleteAllAgentConfigs Or Me.AgentConfigs(ndx).DeleteConfig
            Next
            ' The collection is emptied afterwards, whatever each DeleteConfig returned.
            Me.AgentConfigs.Clear()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Function

    Private Sub CopySvrInfoToRecord()
        ' Each column is written only when it differs, so a row whose values already agree is not
        ' touched.
        With Me.ServersRow
            ' Update the Servers row information
            If .DomainName <> Me.m_SvrInfo.DomainName Then .DomainName = Me.m_SvrInfo.DomainName
            If .ServerName <> Me.m_SvrInfo.ServerName Then .ServerName = Me.m_SvrInfo.ServerName
            ' The Security column holds ServerName encoded with translation key 3; the constructor
            ' decodes it and voids the item when it no longer matches the name.
            If MELRADEXCrypto.Symmetric.TranslateFrom(.Security, 3) <> .ServerName Then .Security = MELRADEXCrypto.Symmetric.TranslateTo(.ServerName, 3)
            If .Provider <> Me.m_SvrInfo.Provider Then .Provider = Me.m_SvrInfo.Provider
            Dim IntVal As Short
            ' NetType is split into two Short columns, with the high word in NetType and the low
            ' word in NetSubType; for example, &H00020005 stores 2 and 5, and the constructor
            ' joins them again.
            IntVal = CShort(Me.m_SvrInfo.NetType >> 16)
            If .NetType <> IntVal Then .NetType = IntVal
            IntVal = CShort(Me.m_SvrInfo.NetType And &HFFFF)
            If .NetSubType <> IntVal Then .NetSubType = IntVal
            If .VersionMajor <> Me.m_SvrInfo.VersionMajor Then .VersionMajor = Me.m_SvrInfo.VersionMajor
            If .VersionMinor <> Me.m_SvrInfo.VersionMinor Then .VersionMinor = Me.m_SvrInfo.VersionMinor
            ' A change of SV_Type, SV_Flags or SID restamps DateChecked, which UseServer's
            ' six-month test reads.
            If .SV_Type <> Me.m_SvrInfo.SV_Type Then
                .SV_Type = CInt(Me.m_SvrInfo.SV_Type)
                .DateChecked = Date.UtcNow
            End If
            If .SV_Flags <> Me.m_SvrInfo.Flags Then
                .SV_Flags = CInt(Me.m_SvrInfo.Flags)
                .DateChecked = Date.UtcNow
            End If
            If .SID <> Me.m_SvrInfo.SID Then
                .SID = Me.m_SvrInfo.SID
                .DateChecked = Date.UtcNow
            End If
            ' Recomputed last because the checksum covers DateChecked and the other columns
            ' written above.
            Dim security2 As Integer = Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
            If .Security2 <> security2 Then .Security2 = security2
        End With
    End Sub

    Public Property SvrInfo As ServerInfo
        Get
            Return Me.m_SvrInfo
        End Get
        Set(ByVal value As ServerInfo)
            ' Replacing the whole structure writes it to the row at once and signals the
            ' properties derived from it.
            Me.m_SvrInfo = value
            CopySvrInfoToRecord()
            OnPropertyChanged("IsWin7")
            OnPropertyChanged("IsVista")
            OnPropertyChanged("IsWin2008R2")
            OnPropertyChanged("IsWin2008")
            OnPropertyChanged("IsWin2003")
            OnPropertyChanged("ServerType")
            OnPropertyChanged("ServerName")
            OnPropertyChanged("SID")
            OnPropertyChanged("Domain")
            OnPropertyChanged("Provider")
            OnPropertyChanged("OperSysName")
            OnPropertyChanged("AgentRunning")
            OnPropertyChanged("LicensedUse")
            OnPropertyChanged("ProductUse")
        End Set
    End Property

    Public ReadOnly Property OperSysName As String
        Get
            Dim Role As String
            ' A SV_Type of 0 means the information has not been validated, so message 4924 stands
            ' in for the OS text.
            If Me.SvrInfo.SV_Type = 0 Then
                Role = MELRADEX_Msg(4924)
            Else
                Role = $"OS Version {Me.VersionMajor}.{Me.VersionMinor} {cMELRADEX.GetOperatingSystemName(Me.VersionMajor, Me.VersionMinor, Not Me.IsServer)} "
            End If
            If Len(Me.ServiceVersion) > 0 Then Role &= String.Format(MELRADEX_Msg(4927), Me.ServiceVersion)
            ' Reading ComService here may create the service item. Message 4928 is added when the
            ' connected service reports an RDCVersion of 0.
            If Me.ComService IsNot Nothing AndAlso Me.ComService.FileIOConnected AndAlso Me.ComService.RDCVersion = 0 Then
                Role &= vbCrLf & MELRADEX_Msg(4928)
            End If

            If Me.ServersRow IsNot Nothing AndAlso (Me.ServersRow.Flags And ServersFlags.RequiresActivation) <> 0 Then
                Role &= vbCrLf & MELRADEX_Msg(5854)
            End If

            ' Every read writes a trace line while logging is active.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"MELRADEXServerItem ServerName={Me.ServerName}, OperSysName={Role}", True, True)
            Return Role
        End Get
    End Property

    Friend Sub New(ServerName As String, ServerId As Integer, ServersRow As DBServers.ServersRow, IsFTP As Boolean, ServerSet As MELRADEXServerSet, IsSyncEndpointClient As Boolean)
        Dim PushCount As Integer
        Try
            ' The id and name are appended to ModuleName before the first push, so every trace
            ' entry of this instance names its server.
            ModuleName &= $"[{ServerId},{ServerName}]"
            PushCount = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", -2)
            Me.m_ServerId = ServerId
            Me.m_ServerSet = ServerSet
            Me.Volumes = Nothing
            ' m_SvrInfo starts as an unvalidated server, with SV_Type 0 and the IsServer flag,
            ' until a row or a query supplies real values.
            Me.m_SvrInfo = New ServerInfo

            Me.m_SvrInfo.ServerName = ServerName
            Me.m_SvrInfo.Comment = ""
            Me.m_SvrInfo.SV_Type = 0
            Me.m_SvrInfo.VersionMajor = 0
            Me.m_SvrInfo.VersionMinor = 0
            Me.m_SvrInfo.SID = ""
            Me.m_SvrInfo.DomainName = ""
            Me.m_SvrInfo.Provider = ""
            Me.m_SvrInfo.NetType = 0
            Me.m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.IsServer


            ' Without a row, a new one is built with defaults, filled according to the server
            ' kind, and added to the table only at the end.
            If ServersRow Is Nothing Then
                ' Establish a new file server record
                Me._ServersRow = g_ServersTables.Servers.NewServersRow
                With Me._ServersRow
                    .ServerId = ServerId
                    ' Set the Agent options to the default length.
                    .AgentOptions = 0
                    .AgentReg1 = ""
                    .AgentReg2 = ""
                    .AgentTracePath = ""
                    .AlterDate = Date.UtcNow
                    .AlterUser = MELRADEXCommon.UserAndMachineNames
                    .CertFindType = Security.Cryptography.X509Certificates.X509FindType.FindByTimeNotYetValid
                    .CertMatchValue = ""
                    .ClientId = ""
                    ' This date marks a record that has never been checked.
                    .DateChecked = #1/1/1900#
                    .DBReg1 = ""
                    .DBReg2 = ""
                    .DomainName = ""
                    .Flags = 0
                    .HasScheduler = False
                    .IsEnabled = True
                    .LicensedUse = 0
                    .MaxDiskBusy = 1.0!
                    .MaxFileCopies = 0
                    .MonitorId = 0
                    .NetSubType = 0
                    .NetType = 0
                    .PriorityAdjust = 0
                    .ProductUse = 0
                    .Provider = ""
                    .SchedBusyProcessId = 0
                    .Security = ""
                    .Security2 = 0
                    .SendIPAddress = ""
                    .ServerName = ServerName
                    .ServiceConfigFlags = 0
                    .ServiceVersion = ""

                    .SID = ""
                    .StorageAccessName = ""
                    .StorageType = 0
                    .SV_Flags = 0
                    .SV_Type = 0
                    .SystemLimitBytesPerMS = 0            'Assure that the system limit is reset for incoming transfers from this server
                    .SystemLimitPercentOfNet = 1.0!
                    .VersionMajor = 0
                    .VersionMinor = 0
                    ' FTP servers are described locally and stamped as checked; endpoint clients
                    ' are set up as unchecked workstations with both endpoint bits set.
                    If IsFTP Then
                        ' This is an FTP server
                        Me.m_SvrInfo.SV_Type = SV_101_TYPES.SV_TYPE_SERVER
                        Me.m_SvrInfo.VersionMajor = 0
                        Me.m_SvrInfo.VersionMinor = 0
                        m_SvrInfo.SID = ""
                        Me.m_SvrInfo.DomainName = ""
                        Me.m_SvrInfo.Provider = "FTP"
                        Me.m_SvrInfo.NetType = 0 ' NetworkTypes.NO_PREFERRED_VENDOR
                        Me.m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.IsServer
                        .DateChecked = Date.UtcNow
                        .Flags = .Flags Or ServersFlags.FTP
                    ElseIf IsSyncEndpointClient Then
                        ' This is a SureSync EndPoint Client.
                        Me.m_SvrInfo.SV_Type = SV_101_TYPES.SV_TYPE_WORKSTATION
                        Me.m_SvrInfo.VersionMajor = 0
                        Me.m_SvrInfo.VersionMinor = 0
                        m_SvrInfo.SID = ""
                        Me.m_SvrInfo.DomainName = ""
                        Me.m_SvrInfo.Provider = ""
                        Me.m_SvrInfo.NetType = 0
                        Me.m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.None
                        .DateChecked = #1/1/1900#
                        .Flags = .Flags Or ServersFlags.SyncEndpointClient Or ServersFlags.SyncEndpointClientEnabled
                    ElseIf Me.m_ComService Is Nothing Then
                        ' This is a server without a service defined. which could happen when the DBS starts.
                        Me.m_SvrInfo.SV_Type = 0
                        Me.m_SvrInfo.VersionMajor = 0
                        Me.m_SvrInfo.VersionMinor = 0
                        m_SvrInfo.SID = ""
                        Me.m_SvrInfo.DomainName = ""
                        Me.m_SvrInfo.Provider = ""
                        Me.m_SvrInfo.NetType = 0
                        Me.m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.IsServer
                        .DateChecked = #1/1/1900#
                    Else
                        ' Set up the agent name
                        Dim ServerVoidException As MELRADEXException
                        Dim svrInfoTemp As ServerInfo

                        RaiseEvent GettingServerInfo(Me)  ' This sends a PingConnect to instantiate a service.
                        ServerVoidException = Nothing
                        svrInfoTemp = ComService.GetServerInfo(Me.m_SvrInfo.ServerName, Me.AgentReg1, Me.AgentReg2, Me.PrivilegesNeeded, ServerVoidException)
                        If ServerVoidException IsNot Nothing AndAlso ServerVoidException.EventSeverity >= MELRADEXCommon.EventSeverity.SysError Then
                            ' The server was not found.
                            MELRADEX_AssertNotify(ServerVoidException, String.Format(MELRADEX_Msg(4930), Me.ServerName), "", MsgBoxStyle.Critical)
                        Else
                            If svrInfoTemp.SV_Type <> 0 AndAlso svrInfoTemp.VersionMajor > 0 Then
                                ' This is a recognized machine. i.e. NT Service, UNIX NFS, Exchange
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Ignoring error={svrInfoTemp.ErrorCode} 0x{svrInfoTemp.ErrorCode:x} from GetServerInfo", True, True)
                                svrInfoTemp.ErrorCode = 0
                            End If
                            If svrInfoTemp.ErrorCode = 0 Then
                                Me.m_SvrInfo = svrInfoTemp
                            Else
                                Me.m_SvrInfo.ErrorCode = svrInfoTemp.ErrorCode
                            End If
                            If Me.m_SvrInfo.ErrorCode = 0 Then
                                .DateChecked = Date.UtcNow
                            Else
                                cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, Me.m_SvrInfo.ErrorCode, False, 0, 0, Nothing, "")
                                MELRADEX_AssertNotify(cMELRADEX.MELRADEXErr_LastException, String.Format(MELRADEX_Msg(4930), Me.ServerName), "", MsgBoxStyle.Critical)
                            End If
                        End If
                    End If

                    ' The Workstation bit follows the IsServer flag the branch above left in
                    ' m_SvrInfo, so endpoint clients get it and FTP servers do not; the row is
                    ' added only after every column is filled.
                    If IsServer Then .Flags = .Flags And Not ServersFlags.Workstation Else .Flags = .Flags Or ServersFlags.Workstation
                    g_ServersTables.Servers.AddServersRow(Me._ServersRow)
                End With
            Else
                ' An existing row goes through the ServersRow setter, which copies its columns
                ' into m_SvrInfo.
                Me.ServersRow = ServersRow
                With Me.ServersRow
                    m_ServerVoid = False
                    Me._ServerVoidReason = Nothing
                    ' Recomputing Security2 from the stored columns and comparing it with the
                    ' stored value detects rows changed without the checksum being recomputed.
                    If Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, .SV_Type, .SV_Flags, .LicensedUse, .ProductUse) <> .Security2 Then
                        ' The Server Record CheckSum is incorrect.  This means that we cannot trust it.  Set the class to be void until the SV_Type is assigned a value.
                        .DateChecked = #1/1/1900#
                        Me.m_SvrInfo.SV_Type = 0        ' Set this as the server is void.
                        ' A row still in the Added state is left valid; only stored rows are
                        ' voided here.
                        If Me.ServersRow.RowState <> DataRowState.Added Then
                            Me.m_ServerVoid = True
                            Me._ServerVoidReason = New DorleTra.MELRADEXException(MELRADEXMsgManager4.cMELRADEX, Nothing, 0, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5855), Me.ServerName),
                                                                EventSeverity.Critical, EventCategory.UIError, "")
                        End If
                        Me.m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.IsServer
                        .Flags = .Flags And Not ServersFlags.Workstation
                        ' Licensed use is cleared and the item is treated as a server until
                        ' UseServer revalidates it.
                        .LicensedUse = 0
                    ElseIf MELRADEXCrypto.Symmetric.TranslateFrom(.Security, 3) <> .ServerName Then
                        ' If the name has been changed, force a new server info to be fetched
                        Me.m_SvrInfo.SV_Type = 0
                        ' A stored name that no longer matches the encoded Security column voids
                        ' the item with message 5856 and forces a refresh through SV_Type 0.
                        Me.m_ServerVoid = True
                        Me._ServerVoidReason = New DorleTra.MELRADEXException(MELRADEXMsgManager4.cMELRADEX, Nothing, 0, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5856), Me.ServerName),
                                                                EventSeverity.Critical, EventCategory.UIError, "")
                        Me.m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.IsServer
                        .Flags = .Flags And Not ServersFlags.Workstation
                        .LicensedUse = 0
                    Else
                        ' Otherwise, set the ServerInfo value to those from the database
                        Me.m_SvrInfo.VersionMajor = .VersionMajor
                        Me.m_SvrInfo.VersionMinor = .VersionMinor
                        ' Joins the two Short columns back into one value: NetType 2 and
                        ' NetSubType 5 give &H00020005. The setter had copied only the NetType
                        ' column.
                        Me.m_SvrInfo.NetType = (CInt(.NetType) << 16) Or CInt(.NetSubType)
                        Me.m_SvrInfo.ProviderVersion = 0
                        Me.m_SvrInfo.Flags = CType(.SV_Flags, ServerInfo.MELRADEXServerInfoFlags)
                    End If
                End With
            End If
        Catch ex As Exception
            ' Construction failures are traced and rethrown, so no item is returned.
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, 0, 0, ex, "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Sub
#End Region

#Region "INotifyPropertyChanged Implementation"

    ''' <summary>
    ''' Sends a property changed event, if the property name is not empty; otherwise, sends a class changed event
    ''' </summary>
    ''' <param name="propname"></param>
    ''' <remarks></remarks>
    Private Sub OnPropertyChanged(ByVal propname As String)
        ' An empty or null name raises nothing; otherwise each named change is followed by a
        ' "ClassChanged" event.
        If Not String.IsNullOrEmpty(propname) Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propname))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ClassChanged"))
        End If
    End Sub
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Used by MELRADEXView"

    ''' <summary>
    ''' Finds the AgentConfig item with the AgentConfigId.
    ''' </summary>
    ''' <param name="AgentConfigId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindAgentConfig(ByVal AgentConfigId As String) As AgentConfig
        ' Linear search over this item's configs; returns the first config whose AgentConfigId
        ' matches, or Nothing.
        For Each ci In Me.AgentConfigs
            If ci.AgentConfigsRow.AgentConfigId = AgentConfigId Then
                Return ci
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Searches the Server-specific AgentConfigs table for a Listen port that matches the parameters.
    ''' </summary>
    ''' <param name="PortNumber">Note that PortNumber = 0 specifies a dynamic port that is assigned by the binding adapter.</param>
    ''' <param name="BindingType"></param>
    ''' <param name="EncryptionType"></param>
    ''' <param name="ErrorMessage"></param>
    ''' <param name="ListenAccessName"></param>
    ''' <returns>If an AgentConfigs entry is found, it is returned.  If not, a new AgentConfigs record is added using the parameters.</returns>
    ''' <remarks></remarks>
    Public Function FindOrAddListenPort(ByVal PortNumber As Integer, ByVal BindingType As MELRADEXEnumLib.MFTEnums.BindingTypes,
                         ByVal EncryptionType As MELRADEXEnumLib.MFTEnums.EncryptionTypes, ByRef ErrorMessage As String,
                         Optional ByVal ListenAccessName As String = "") As AgentConfig
        Dim PushCount As Integer
        Dim Config As AgentConfig = Nothing

        ErrorMessage = ""
        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FindOrAddListenPort", -2)
            Dim ListenPort As Integer = PortNumber
            ' Port 0 is resolved for the search only: TCP uses the library's default TCP port,
            ' HTTP uses 80, and other bindings stay 0. A config matches only when port, binding
            ' and encryption all agree.
            If ListenPort = 0 Then
                Select Case BindingType
                    Case MELRADEXEnumLib.MFTEnums.BindingTypes.TCP
                        ListenPort = ValriRiaLib.ServiceConfig.DefaultTCPPort
                    Case MELRADEXEnumLib.MFTEnums.BindingTypes.HTTP
                        ListenPort = 80
                End Select
            End If
            ' Is there a config we can use?
            Config = (From c In Me.AgentConfigs Where c.PortNumber = ListenPort AndAlso c.BindingType = BindingType AndAlso c.EncryptionType = EncryptionType Select c).FirstOrDefault
            If Config Is Nothing Then
                ' Add an entry to support the port type.
                Dim agc = g_ServersTables.AgentConfigs.NewAgentConfigsRow
                With agc
                    .AgentConfigId = Guid.NewGuid().ToString()
                    .AgentId = Me.ServerId
                    .AlterDate = Date.UtcNow
                    .AlterUser = MELRADEXCommon.UserAndMachineNames
                    .BindingType = BindingType
                    .EncryptionType = EncryptionType
                    .Flags = AgentConfig_Flags.None
                    If Len(ListenAccessName) > 0 Then
                        .ListenAccessName = ListenAccessName
                    Else
                        ' With no name given, the new config listens under AgentAccessName.
                        .ListenAccessName = Me.AgentAccessName

                    End If

                    ' The new row stores the caller's PortNumber, not the resolved ListenPort, so
                    ' a request for port 0 adds a dynamic-port config.
                    .PortNumber = PortNumber
                End With
                g_ServersTables.AgentConfigs.AddAgentConfigsRow(agc)
                Config = New AgentConfig(Me, agc)
                Me.AgentConfigs.Add(Config)
            End If
        Catch ex As Exception
            ' Errors are reported, not thrown: the caller gets Nothing and a message in
            ' ErrorMessage.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            ErrorMessage = "Unexpected error. " & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex)
            Config = Nothing
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
        Return Config
    End Function

    ''' <summary>
    ''' Searches the Servers table corresponding to the server for an AgentConnection from the SourceAgentId to this ServerId, with the configuration.
    ''' </summary>
    ''' <param name="SourceAgentId"></param>
    ''' <param name="AgentConfigId"></param>
    ''' <param name="ErrorMessage"></param>
    ''' <returns>If found, the ConnectionItem is created.  If not, a new connection database row is added.</returns>
    ''' <remarks></remarks>
    Public Function FindOrAddAgentConnection(ByVal SourceAgentId As Integer, AgentConfigId As String, ByRef ErrorMessage As String) As ConnectionItem
        Dim PushCount As Integer
        Dim ConnectionI As ConnectionItem = Nothing

        ErrorMessage = ""
        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".FindOrAddAgentConnection", -2)

            ' Matches on both SourceAgentId and AgentConfigId among this item's
            ' ConnectionsFromAgent, building that collection on first use.
            ConnectionI = (From C In Me.ConnectionsFromAgent Where C.SourceAgentId = SourceAgentId AndAlso C.AgentConfigId = AgentConfigId Select C).FirstOrDefault

            If ConnectionI Is Nothing Then
                ' A new row starts with default values: priority 100, no limit, and all of the
                ' network. Only SourceAgentId and AgentConfigId are taken from the arguments.
                Dim agc = g_ServersTables.AgentConnections.NewAgentConnectionsRow
                With agc
                    .AccessName = ""
                    .AgentConfigId = AgentConfigId
                    .BestBytesPerMS = 0
                    .Compression = 0
                    .ConnectionId = Guid.NewGuid().ToString()
                    .DestAgentId = 0
                    .Flags = 0
                    .Latency = 0
                    .LimitBytesPerMS = 0
                    .LimitPercentOfNet = 1
                    .PerformanceTestDate = #1/1/1900#
                    .Priority = 100
                    .RoutingAgentId = 0
                    .SendIPAddress = ""
                    .SourceAgentId = SourceAgentId
                    .TimeoutSeconds = 0
                End With
                ' The row goes into the table and its item into ConnectionsFromAgent together,
                ' since the cached collection is not rebuilt from the table.
                g_ServersTables.AgentConnections.AddAgentConnectionsRow(agc)
                ConnectionI = New ConnectionItem(Me, agc)
                Me.ConnectionsFromAgent.Add(ConnectionI)
            End If
        Catch ex As Exception
            ' On error, ErrorMessage is set and whatever ConnectionI held is returned, which is
            ' Nothing unless the item had already been created.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            ErrorMessage = "Unexpected error. " & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
        Return ConnectionI
    End Function

    ''' <summary>
    ''' Returns the collection of ConnectionItems for which this server is the Source Agent
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ConnectionsFromAgent As ObjectModel.ObservableCollection(Of ConnectionItem)
        Get
            ' Built once from the AgentConnections rows whose SourceAgentId is this ServerId,
            ' ordered by AccessName; later additions must go through the collection, as
            ' FindOrAddAgentConnection does.
            If Me._ConnectionsFromAgent Is Nothing Then
                Dim recs As Generic.List(Of DBServers.AgentConnectionsRow)
                Me._ConnectionsFromAgent = New ObjectModel.ObservableCollection(Of ConnectionItem)
                recs = (From r As DBServers.AgentConnectionsRow In g_ServersTables.AgentConnections Where r.SourceAgentId = Me.ServerId Order By r.AccessName Select r).ToList

                For Each r As DBServers.AgentConnectionsRow In recs
                    Me._ConnectionsFromAgent.Add(New ConnectionItem(Me, r))
                Next
            End If
            Return Me._ConnectionsFromAgent
        End Get
    End Property
    Private _ConnectionsFromAgent As ObjectModel.ObservableCollection(Of ConnectionItem)

#End Region

End Class
