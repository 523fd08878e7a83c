Imports System.ServiceModel

''' <summary>
''' The connection of an item to its agent's status service: a duplex channel, opened by
''' StatusConnectToService with the subscription of its set's job, whose calls back come as the
''' set's events. A call that fails on the connection closes it and raises ConnectionLost.
''' </summary>
Partial Public Class ComServiceItem
    Private ReadOnly m_StatusLock As New Object
    Private m_StatusFactory As DuplexChannelFactory(Of IMELRADEXStatus)
    Private m_StatusChannel As IMELRADEXStatus
    Private m_StatusWasConnected As Boolean
    Private m_StatusTracingJob As RequestTrace.RequestTypes

    ''' <summary>The key of the item in its set's status events (ComServiceId).</summary>
    Public ReadOnly Property ComServerGuid As Guid = Guid.NewGuid

    Friend ReadOnly Property ServiceSet As ComServiceSet
        Get
            Return m_Set
        End Get
    End Property

    ''' <summary>UTC time of the last call from the status service; 1/1/1900 before any.</summary>
    Public Property StatusLastMsgTime As Date = #1/1/1900#

    Public ReadOnly Property StatusClientState As CommunicationState
        Get
            Dim Channel = TryCast(m_StatusChannel, ICommunicationObject)
            Return If(Channel Is Nothing, CommunicationState.Closed, Channel.State)
        End Get
    End Property

    Public ReadOnly Property StatusConnected As Boolean
        Get
            Return StatusClientState = CommunicationState.Opened
        End Get
    End Property

    ''' <summary>How the agent's status service is to trace; setting it asks the service when connected.</summary>
    Public Property StatusTracingJob As RequestTrace.RequestTypes
        Get
            Return m_StatusTracingJob
        End Get
        Set(value As RequestTrace.RequestTypes)
            m_StatusTracingJob = value
            If StatusConnected Then StatusTrace(value)
        End Set
    End Property

    ''' <summary>
    ''' Connects to the agent's status service at the first listen port of the computer's agent
    ''' configuration, subscribed with the default details. False, with the error in exMELRADEX,
    ''' when it can't.
    ''' </summary>
    Public Function StatusConnectToService(Optional ByRef exMELRADEX As MELRADEXException = Nothing) As Boolean
        Dim Recovered As Boolean
        SyncLock m_StatusLock
            If StatusConnected Then Return True
            Dim Factory As DuplexChannelFactory(Of IMELRADEXStatus) = Nothing
            Try
                Dim Config As ValriRiaLib.ServiceConfig = m_Set.m_Config.FindOrCreateServiceConfig(Me.MachineName.ComputerName, "", m_Flags, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.Default, 0)
                Dim Port As ValriRiaLib.ConnectionConfig = Config.ListenPorts.First(Function(p) p.BindingType <> MFTEnums.BindingTypes.Udp)
                If Len(m_AccessName) > 0 Then Port = New ValriRiaLib.ConnectionConfig(Config, m_AccessName, Nothing, Port.AgentConfigsRow)
                Dim Encryption As MFTEnums.EncryptionTypes = Port.EncryptionTypeResolved
                Dim Binding = ValriRiaLib.ServiceConfig.CreateBinding(m_Set.m_Common, Port.BindingType, Encryption, ValriRiaLib.ServiceConfig.DefaultMaxBuffSize, True, Port.TimeoutSeconds)
                Dim Address As String = Port.BaseUri & "/" & ValriRiaLib.ServiceConfig.ServiceName_StatusService & CInt(Encryption).ToString
                If m_Set.m_Common.cMELRADEXLog.LogIsActive Then m_Set.m_Common.cMELRADEXLog.InsertMsg("StatusConnectToService " & Address, True, True)
                Factory = New DuplexChannelFactory(Of IMELRADEXStatus)(New InstanceContext(New StatusCallback(Me)), Binding, Address)
                Dim Channel As IMELRADEXStatus = Factory.CreateChannel()
                Subscribe(Channel, New SubscribeRequest With {.DetailsNeeded = SubscribeRequest.StatusDetailFlags.StatusDetailDefault})
                m_StatusFactory = Factory
                m_StatusChannel = Channel
                Recovered = m_StatusWasConnected
                m_StatusWasConnected = True
                Dim Trace As RequestTrace.RequestTypes = If(m_StatusTracingJob <> 0, m_StatusTracingJob, m_Set.TraceStatusServices)
                If Trace <> 0 Then StatusTrace(Trace)
            Catch ex As Exception
                If Factory IsNot Nothing Then Factory.Abort()
                exMELRADEX = If(TryCast(ex, MELRADEXException), New MELRADEXException(m_Set.m_Common, ex))
                Return False
            End Try
        End SyncLock
        m_Set.OnConnection(Me, Recovered)
        Return True
    End Function

    ''' <summary>Subscribes for what Request asks; throws when the service refuses.</summary>
    Public Sub StatusSubscribe(ByVal Request As SubscribeRequest)
        StatusCall(Function(c)
                       Subscribe(c, Request)
                       Return True
                   End Function)
    End Sub

    Private Sub Subscribe(ByVal Channel As IMELRADEXStatus, ByVal Request As SubscribeRequest)
        With Request
            .RequestorJobId = m_Set.JobId
            .SubscriberType = m_Set.m_Common.MELRADEXProgramId
            .RequestorMachine = DorleTra.MachineName.LocalMachine.ComputerName
            .RequestorUserId = Environment.UserDomainName & "\" & Environment.UserName
            .ComServiceId = ComServerGuid
            .ClientVersion = ClientVersion()
        End With
        ThrowOnError(Channel.Subscribe(Request))
    End Sub

    ''' <summary>Publishes Status as this program's job; throws the service's error.</summary>
    Public Sub StatusPublish(ByVal Status As PublisherInfo)
        Status.ComServiceId = ComServerGuid
        Status.ClientVersion = ClientVersion()
        If Len(Status.PublisherMachine) = 0 Then Status.PublisherMachine = DorleTra.MachineName.LocalMachine.ComputerName
        If Status.PublisherType = 0 Then Status.PublisherType = m_Set.m_Common.MELRADEXProgramId
        ThrowOnError(StatusCall(Function(c) c.Publish(Status)))
    End Sub

    ''' <summary>Answers a command the status service handed this program (the set's StatusCommand).</summary>
    Public Sub StatusSendCommandCompletion(ByVal Command As CommandRequest)
        ThrowOnError(StatusCall(Function(c) c.SendCommandCompletion(Command)))
    End Sub

    ''' <summary>Merges Config, an agent configuration in XML, into the agent's, as this computer's.</summary>
    Public Sub StatusMergeConfig(ByVal Config As String)
        ThrowOnError(StatusCall(Function(c)
                                    Using New OperationContextScope(CType(c, IContextChannel))
                                        MELRADEXMsgHeader(Of String).Current("SourceMachine") = DorleTra.MachineName.LocalMachine.ComputerName
                                        MELRADEXMsgHeader(Of Guid).Current("SourceId") = ComServerGuid
                                        Return c.MergeConfig(Config, m_Set.JobDisplayId, 0)
                                    End Using
                                End Function))
    End Sub

    Public Function StatusGetServiceStatus() As StatusServiceStatus
        Return StatusCall(Function(c) c.GetServiceStatus())
    End Function

    ''' <summary>
    ''' Tries a connection to the agent's status service; cc is the listen port tried (Nothing when
    ''' the configuration has none), ex the error (Nothing when it answered).
    ''' </summary>
    Public Sub StatusTestConnection(ByVal DestConfigId As Guid, ByRef ex As MELRADEXException, ByRef cc As ValriRiaLib.ConnectionConfig)
        cc = m_Set.m_Config.FindOrCreateServiceConfig(Me.MachineName.ComputerName, "", m_Flags, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.Default, 0).ListenPorts.FirstOrDefault(Function(p) p.BindingType <> MFTEnums.BindingTypes.Udp)
        If cc IsNot Nothing AndAlso StatusConnectToService(ex) Then
            Try
                StatusGetServiceStatus()
            Catch e As MELRADEXException
                ex = e
            End Try
        End If
    End Sub

    Private Sub StatusTrace(ByVal RequestType As RequestTrace.RequestTypes)
        Dim Request As New RequestTrace With {.RequestType = RequestType, .LogDetailLevel = m_Set.LogDetailLevel,
            .RequestorMachine = DorleTra.MachineName.LocalMachine.ComputerName, .RequestorUserId = Environment.UserName}
        ThrowOnError(StatusCall(Function(c) c.TraceRequest(Request)))
    End Sub

    ''' <summary>Makes a call on the status channel, connecting first; a failure of the connection closes it, raises ConnectionLost and comes back as a MELRADEXException.</summary>
    Private Function StatusCall(Of T)(ByVal Operation As Func(Of IMELRADEXStatus, T)) As T
        Dim NotConnected As MELRADEXException = Nothing
        If Not StatusConnectToService(NotConnected) Then Throw NotConnected
        Dim Channel As IMELRADEXStatus = m_StatusChannel
        Try
            Return Operation(Channel)
        Catch ex As Exception When (TypeOf ex Is CommunicationException AndAlso Not TypeOf ex Is FaultException) OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is ObjectDisposedException
            Dim Lost As New MELRADEXException(m_Set.m_Common, ex, 0, "Lost the connection to the status service on " & DisplayName & ". ", MELRADEXCommon.EventSeverity.SysError)
            SyncLock m_StatusLock
                If m_StatusChannel Is Channel Then
                    m_StatusChannel = Nothing
                    m_StatusFactory.Abort()
                End If
            End SyncLock
            m_Set.OnConnectionLost(Me, Lost)
            Throw Lost
        End Try
    End Function

    Private Sub ThrowOnError(ByVal ExData As MELRADEXExceptionData)
        If ExData IsNot Nothing AndAlso ExData.EventSeverity > MELRADEXCommon.EventSeverity.Warning Then Throw ExData.CreateMELRADEXException(m_Set.m_Common)
    End Sub

    Private Function ClientVersion() As Integer
        Dim Version As Version = Nothing
        If Not System.Version.TryParse(m_Set.m_Common.AssemblyVersion, Version) Then Return 0
        Return m_Set.m_Common.BytesToInt(CByte(Version.Major And 255), CByte(Version.Minor And 255), CByte(Math.Max(Version.Build, 0) And 255), CByte(Math.Max(Version.Revision, 0) And 255))
    End Function
End Class
