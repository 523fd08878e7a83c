Imports System.ServiceModel

''' <summary>
''' The client side of the computer's journal service (ZendaTec's contract IMELRADEXFileJrnl): one
''' duplex connection per item, through which the service sends back the events, replies and lock
''' lists of the set's job, raised as the set's events.
''' </summary>
Partial Public Class ComServiceItem
    Private Const ServiceName_JrnlService As String = "MELRADEXFileJrnl"

    ''' <summary>
    ''' Tests the connection to the computer's change journal service: cc is the port it is reached on (Nothing when
    ''' the computer has none), ex the error when the service can't be reached or does not answer.
    ''' </summary>
    Public Sub JrnlTestConnection(ByVal DestConfigId As Guid, ByRef ex As MELRADEXException, ByRef cc As ValriRiaLib.ConnectionConfig)
        cc = m_Set.m_Config.FindOrCreateServiceConfig(Me.MachineName.ComputerName, "", m_Flags, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.Default, 0).ListenPorts.FirstOrDefault(Function(p) p.BindingType <> MFTEnums.BindingTypes.Udp)
        If cc Is Nothing Then Return
        Dim Encryption As MFTEnums.EncryptionTypes = cc.EncryptionTypeResolved
        Dim Binding = ValriRiaLib.ServiceConfig.CreateBinding(m_Set.m_Common, cc.BindingType, Encryption, ValriRiaLib.ServiceConfig.DefaultMaxBuffSize, False, cc.TimeoutSeconds)
        Dim Factory As New DuplexChannelFactory(Of IMELRADEXFileJrnl)(New InstanceContext(New JrnlTestCallback), Binding, ServiceBaseUri(cc, 2) & "/" & ServiceName_JrnlService & CInt(Encryption).ToString)
        Try
            Factory.CreateChannel().GetServiceStatus(Guid.Empty, m_Set.m_Common.MELRADEXProgramId, MachineName.LocalMachineName, m_Set.m_Common.AssemblyVersion, 0)
            Factory.Close()
        Catch e As Exception
            Factory.Abort()
            ex = New MELRADEXException(m_Set.m_Common, e, 0, e.Message, MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.ComService)
        End Try
    End Sub

    ''' <summary>The callback of a connection test, which asks for nothing that would be called back.</summary>
    Private Class JrnlTestCallback
        Implements IMELRADEXFileJrnlCallback

        Public Function CallbackMonitorEvents(Response As ResponseMonitorEvents) As Boolean Implements IMELRADEXFileJrnlCallback.CallbackMonitorEvents
            Return False
        End Function
        Public Sub CallbackResponse(Response As ResponseToRequest) Implements IMELRADEXFileJrnlCallback.CallbackResponse
        End Sub
        Public Function CallbackResponseWithReply(Response As ResponseToRequest) As String Implements IMELRADEXFileJrnlCallback.CallbackResponseWithReply
            Return ""
        End Function
        Public Sub CallbackQueryJournal(Response As ResponseQueryJournal) Implements IMELRADEXFileJrnlCallback.CallbackQueryJournal
        End Sub
        Public Function CallbackQueryJournalWithReply(Response As ResponseQueryJournal) As String Implements IMELRADEXFileJrnlCallback.CallbackQueryJournalWithReply
            Return ""
        End Function
        Public Sub CallbackLockList(LockList As LockList) Implements IMELRADEXFileJrnlCallback.CallbackLockList
        End Sub
        Public Function CallbackLockListWithReply(LockList As LockList) As String Implements IMELRADEXFileJrnlCallback.CallbackLockListWithReply
            Return ""
        End Function
    End Class

    Private ReadOnly m_JrnlLock As New Object
    Private m_JrnlFactory As DuplexChannelFactory(Of IMELRADEXFileJrnl)
    Private m_JrnlChannel As IMELRADEXFileJrnl

    ''' <summary>The journal records of the last monitor events the service returned, and those it read past.</summary>
    Public Property JrnlNumItemsReturned As Long
    Public Property JrnlNumItemsSkipped As Long

    Public ReadOnly Property JrnlConnected As Boolean
        Get
            Dim Channel = TryCast(m_JrnlChannel, ICommunicationObject)
            Return Channel IsNot Nothing AndAlso Channel.State = CommunicationState.Opened
        End Get
    End Property

    ''' <summary>
    ''' Connects to the journal service of the computer's agent, at the first listen port of the
    ''' computer's agent configuration. False, with the error in ConnectException, when it fails.
    ''' </summary>
    Public Function JrnlConnectToService(Optional ByRef ConnectException As MELRADEXException = Nothing) As Boolean
        SyncLock m_JrnlLock
            If JrnlConnected Then Return True
            Try
                Dim Config As ValriRiaLib.ServiceConfig = m_Set.m_Config.FindOrCreateServiceConfig(Me.MachineName.ComputerName, "", m_Flags, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.Default, 0)
                Dim Port As ValriRiaLib.ConnectionConfig = Config.ListenPorts.First(Function(p) p.BindingType <> MFTEnums.BindingTypes.Udp)
                If Len(m_AccessName) > 0 Then Port = New ValriRiaLib.ConnectionConfig(Config, m_AccessName, Nothing, Port.AgentConfigsRow)
                Dim Encryption As MFTEnums.EncryptionTypes = Port.EncryptionTypeResolved
                Dim Binding = ValriRiaLib.ServiceConfig.CreateBinding(m_Set.m_Common, Port.BindingType, Encryption, ValriRiaLib.ServiceConfig.DefaultMaxBuffSize, True, Port.TimeoutSeconds)
                Dim Address As String = ServiceBaseUri(Port, 2) & "/" & ServiceName_JrnlService & CInt(Encryption).ToString
                If m_Set.m_Common.cMELRADEXLog.LogIsActive Then m_Set.m_Common.cMELRADEXLog.InsertMsg("JrnlConnectToService " & Address, True, True)
                m_JrnlFactory = New DuplexChannelFactory(Of IMELRADEXFileJrnl)(New InstanceContext(New JrnlCallback(m_Set)), Binding, Address)
                m_JrnlChannel = m_JrnlFactory.CreateChannel()
                CType(m_JrnlChannel, ICommunicationObject).Open()
            Catch ex As Exception
                JrnlDropConnection()
                ConnectException = If(TryCast(ex, MELRADEXException), New MELRADEXException(m_Set.m_Common, ex, 0, ex.Message, MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.ComService))
            End Try
            Return JrnlConnected
        End SyncLock
    End Function

    Public Sub JrnlDropConnection()
        SyncLock m_JrnlLock
            If m_JrnlFactory IsNot Nothing Then m_JrnlFactory.Abort()
            m_JrnlFactory = Nothing
            m_JrnlChannel = Nothing
        End SyncLock
    End Sub

    ''' <summary>Queues Request to the service as the set's job; the reply comes as the set's Response event. Throws the service's error.</summary>
    Public Sub JrnlQueueMonRequest(Request As RequestMonitor)
        Request.JobKey = m_Set.JobKey
        JrnlCall(Sub(c) ThrowOnError(c.QueueRequest(Request)))
    End Sub

    ''' <summary>Queues a query of a volume's journal; the reply comes as the set's QueryJournal event.</summary>
    Public Sub JrnlQueueQueryJournal(Request As RequestMonitor)
        JrnlQueueMonRequest(Request)
    End Sub

    ''' <summary>Sends the job's locks to the service.</summary>
    Public Sub JrnlSendLockList(LockList As LockList)
        JrnlCall(Sub(c) c.ExchangeLockLists(LockList))
    End Sub

    ''' <summary>Calls the service with this computer named in the message's SourceMachine header; a failed call drops the connection and throws.</summary>
    Private Sub JrnlCall(Operation As Action(Of IMELRADEXFileJrnl))
        Dim ConnectException As MELRADEXException = Nothing
        If Not JrnlConnectToService(ConnectException) Then Throw ConnectException
        Try
            SyncLock m_JrnlLock
                Using New OperationContextScope(CType(m_JrnlChannel, IContextChannel))
                    MELRADEXMsgHeader(Of String).Current("SourceMachine") = MachineName.LocalMachine.ComputerName
                    Operation(m_JrnlChannel)
                End Using
            End SyncLock
        Catch ex As CommunicationException
            JrnlDropConnection()
            Throw New MELRADEXException(m_Set.m_Common, ex, 0, ex.Message, MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.ComService)
        End Try
    End Sub

    ''' <summary>The callback of the journal service: its calls become the set's events.</summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Private Class JrnlCallback
        Implements IMELRADEXFileJrnlCallback
        Private ReadOnly m_Set As ComServiceSet

        Public Sub New(ServiceSet As ComServiceSet)
            m_Set = ServiceSet
        End Sub

        Public Function CallbackMonitorEvents(Response As ResponseMonitorEvents) As Boolean Implements IMELRADEXFileJrnlCallback.CallbackMonitorEvents
            Return m_Set.OnJrnlMonitorEvents(Response)
        End Function

        Public Sub CallbackResponse(Response As ResponseToRequest) Implements IMELRADEXFileJrnlCallback.CallbackResponse
            m_Set.OnJrnlResponse(Response)
        End Sub

        Public Function CallbackResponseWithReply(Response As ResponseToRequest) As String Implements IMELRADEXFileJrnlCallback.CallbackResponseWithReply
            m_Set.OnJrnlResponse(Response)
            Return ""
        End Function

        Public Sub CallbackQueryJournal(Response As ResponseQueryJournal) Implements IMELRADEXFileJrnlCallback.CallbackQueryJournal
            m_Set.OnJrnlQueryJournal(Response)
        End Sub

        Public Function CallbackQueryJournalWithReply(Response As ResponseQueryJournal) As String Implements IMELRADEXFileJrnlCallback.CallbackQueryJournalWithReply
            m_Set.OnJrnlQueryJournal(Response)
            Return ""
        End Function

        Public Sub CallbackLockList(LockList As LockList) Implements IMELRADEXFileJrnlCallback.CallbackLockList
            m_Set.OnJrnlLockList(LockList)
        End Sub

        Public Function CallbackLockListWithReply(LockList As LockList) As String Implements IMELRADEXFileJrnlCallback.CallbackLockListWithReply
            m_Set.OnJrnlLockList(LockList)
            Return ""
        End Function
    End Class
End Class
