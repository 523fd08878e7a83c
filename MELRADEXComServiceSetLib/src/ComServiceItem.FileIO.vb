Imports System.ServiceModel
Imports System.Threading

''' <summary>
''' The client side of the computer's file I/O service (ZendaTec's contract IFileIOService): one
''' duplex connection per item, through which the service sends back each completed request.
''' </summary>
Partial Public Class ComServiceItem
    ''' <summary>The form of FileIOFileTaskRequest that callers run asynchronously.</summary>
    Public Delegate Function FileIOFileTaskRequestDelegate(Request As FileTaskRequest, WaitForReply As Boolean, TimeoutMs As Integer) As FileTaskRequest

    Private ReadOnly m_FileIOLock As New Object
    Private m_FileIOFactory As DuplexChannelFactory(Of IFileIOService)
    Private m_FileIOChannel As IFileIOService

    ''' <summary>True while the service is too busy with copies to take another.</summary>
    Public Property DelayFileCopies As Boolean

    ''' <summary>When the file I/O service last answered (UTC); 12/31/2078 until it has.</summary>
    Public Property FileIOLastMsgTime As Date = #12/31/2078#

    ''' <summary>
    ''' Connects to the file I/O service of the computer's agent, at the first listen port of the
    ''' computer's agent configuration. False, with the error in ConnectException, when it fails.
    ''' </summary>
    Public Function FileIOConnectToService(Optional ByRef ConnectException As MELRADEXException = Nothing) As Boolean
        SyncLock m_FileIOLock
            If Me.FileIOConnected Then Return True
            Try
                Dim Config As ValriRiaLib.ServiceConfig = m_Set.m_Config.FindOrCreateServiceConfig(Me.MachineName.ComputerName, "", m_Flags, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.Default, 0)
                Dim Port As ValriRiaLib.ConnectionConfig = Config.ListenPorts.First(Function(p) p.BindingType <> MFTEnums.BindingTypes.Udp)
                If Len(m_AccessName) > 0 Then Port = New ValriRiaLib.ConnectionConfig(Config, m_AccessName, Nothing, Port.AgentConfigsRow)
                Dim Encryption As MFTEnums.EncryptionTypes = Port.EncryptionTypeResolved
                Dim Binding = ValriRiaLib.ServiceConfig.CreateBinding(m_Set.m_Common, Port.BindingType, Encryption, ValriRiaLib.ServiceConfig.DefaultIOMaxBuffSize, True, Port.TimeoutSeconds)
                Dim Address As String = ServiceBaseUri(Port, 1) & "/" & ValriRiaLib.ServiceConfig.ServiceName_FileIOService & CInt(Encryption).ToString
                If m_Set.m_Common.cMELRADEXLog.LogIsActive Then m_Set.m_Common.cMELRADEXLog.InsertMsg("FileIOConnectToService " & Address, True, True)
                m_FileIOFactory = New DuplexChannelFactory(Of IFileIOService)(New InstanceContext(New FileIOCallback(m_Set)), Binding, Address)
                m_FileIOChannel = m_FileIOFactory.CreateChannel()
                Dim ClientData As New FileIOConnectData With {.ProductId = m_Set.m_Common.MELRADEX_ProductId, .VersionString = m_Set.m_Common.AssemblyVersion,
                                                              .ComputerName = MachineName.LocalMachineName}
                Dim Reply As FileIOConnectData
                Using New OperationContextScope(CType(m_FileIOChannel, IContextChannel))
                    AddSourceHeaders()
                    Reply = m_FileIOChannel.ConnectToService(m_Set.m_Common.MELRADEXProgramId, Me.AccessName, Guid.Empty, m_Set.m_Common.LogTaskId, ClientData)
                End Using
                If Reply.ExData IsNot Nothing Then Throw Reply.ExData.CreateMELRADEXException(m_Set.m_Common)
                If Len(Reply.VersionString) > 0 Then _FileSvcDLLVersion = Reply.VersionString
                _AgentVersion = Reply.VersionInt
                _FileIOConnected = True
            Catch ex As Exception
                If m_FileIOFactory IsNot Nothing Then m_FileIOFactory.Abort()
                m_FileIOFactory = Nothing
                ConnectException = If(TryCast(ex, MELRADEXException), New MELRADEXException(m_Set.m_Common, ex, 0, ex.Message, MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.ComService))
            End Try
            Return Me.FileIOConnected
        End SyncLock
    End Function

    ''' <summary>
    ''' Hands Request to the computer's file I/O service. With WaitForReply the call waits up to
    ''' TimeoutMs for the service to send the request back completed, and returns that request;
    ''' else it returns Request as sent. A request that could not be sent, was aborted or timed out
    ''' comes back with its error in ex.
    ''' </summary>
    Public Function FileIOFileTaskRequest(Request As FileTaskRequest, WaitForReply As Boolean, Optional TimeoutMs As Integer = Integer.MaxValue) As FileTaskRequest
        Dim ConnectException As MELRADEXException = Nothing
        If Not FileIOConnectToService(ConnectException) Then
            Request.ex = ConnectException
            Return Request
        End If
        Request.SourceId = m_Set.SourceId
        Request.ComServerName = Me.MachineName.ComputerName
        If Request.ex IsNot Nothing Then Request.exData = New MELRADEXExceptionData(Request.ex)
        Dim Waiter As ComServiceSet.PendingFileIORequest = Nothing
        If WaitForReply Then Waiter = m_Set.AddPendingFileIORequest(Request.RequestId)
        Try
            SyncLock m_FileIOLock
                Using New OperationContextScope(CType(m_FileIOChannel, IContextChannel))
                    AddSourceHeaders()
                    m_FileIOChannel.QueueReceivedRequest(Request)
                End Using
            End SyncLock
        Catch ex As Exception
            SyncLock m_FileIOLock
                _FileIOConnected = False
                m_FileIOFactory.Abort()
            End SyncLock
            m_Set.FileIORequestAborted(Request.RequestId)
            Request.ex = New MELRADEXException(m_Set.m_Common, ex, 0, ex.Message, MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.ComService)
            Return Request
        End Try
        If Not WaitForReply Then Return Request
        If Not Waiter.Done.WaitOne(TimeoutMs) Then m_Set.FileIORequestAborted(Request.RequestId)
        If Waiter.Reply Is Nothing Then
            Request.ex = New MELRADEXException(m_Set.m_Common, Nothing, 0, String.Format(MELRADEX_Msg(6214), Me.DisplayName), MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.QueueWork)
            Return Request
        End If
        FileIOLastMsgTime = Date.UtcNow
        Return Waiter.Reply
    End Function

    ''' <summary>
    ''' Hands a step of a folder listing (FindData's RequestType) to the computer's file I/O
    ''' service with the agent's login, waits for it and returns the listing the service sends
    ''' back; the error of the request, if any, comes back in ex.
    ''' </summary>
    Public Function FindDataRequest(FindData As MELRADEXFindData, AgentReg1 As String, AgentReg2 As String, ByRef ex As MELRADEXException) As MELRADEXFindData
        Dim Request As New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.FindData, .FindData = FindData,
            .ActionPaths = {New ActionPath With {.ActionResult = ActionPath.ActionResults.Pending, .ServerName = FindData.ServerName, .AgentReg1 = AgentReg1, .AgentReg2 = AgentReg2}}}
        Request = FileIOFileTaskRequest(Request, True)
        ex = Request.ex
        Return If(Request.FindData, FindData)
    End Function

    ''' <summary>Names this program's service set and computer in the outgoing message, so the service answers them.</summary>
    Private Sub AddSourceHeaders()
        MELRADEXMsgHeader(Of Guid).Current("SourceId") = m_Set.SourceId
        MELRADEXMsgHeader(Of String).Current("SourceMachine") = MachineName.LocalMachineName
    End Sub

    ''' <summary>How far the computer's clock is ahead of this one's, as its file I/O service last told.</summary>
    Public ReadOnly Property ServerTimeDiff As TimeSpan

    ''' <summary>The state of the computer's file I/O service; Nothing when it can't be reached.</summary>
    Public Function GetIOServiceStatus() As IOServiceStatus
        If Not FileIOConnectToService() Then Return Nothing
        Try
            Dim Status As IOServiceStatus
            SyncLock m_FileIOLock
                Status = m_FileIOChannel.GetServiceStatus(Guid.Empty, m_Set.m_Common.MELRADEXProgramId, MachineName.LocalMachineName)
            End SyncLock
            _RDCVersion = Status.RDCVersion
            _ServerTimeDiff = Status.CurrentUTCTime - Date.UtcNow
            If Len(Status.ServiceVersionString) > 0 Then _FileSvcDLLVersion = Status.ServiceVersionString
            Dim Delay As Boolean = (Status.SystemFeatureFlags And IOServiceStatus.SystemFeatures.ServiceThrottleDisabled) <> 0
            If Delay <> DelayFileCopies Then
                DelayFileCopies = Delay
                m_Set.OnDelayFileCopiesChanged(Me)
            End If
            Return Status
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>The progress of the copies the service runs for the job JobId (with none, for the jobs started from it); Nothing when it can't be reached.</summary>
    Public Function GetCopyProgress(Optional JobId As Guid = Nothing) As FileActionStatus()
        If Not FileIOConnectToService() Then Return Nothing
        Try
            SyncLock m_FileIOLock
                Return m_FileIOChannel.GetCopyProgress(New CopyProgressRequest With {.JobId = JobId})
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>The callback of the file I/O service: completed requests go to the set's waiters.</summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Private Class FileIOCallback
        Implements IFileIOCallback
        Private ReadOnly m_Set As ComServiceSet

        Public Sub New(ServiceSet As ComServiceSet)
            m_Set = ServiceSet
        End Sub

        Public Sub FileIOResponse(Request As FileTaskRequest) Implements IFileIOCallback.FileIOResponse
            m_Set.EnqueueFileIOResponse(Request)
        End Sub

        Public Sub BrowseResponse(Request As BrowseRequest) Implements IFileIOCallback.BrowseResponse
        End Sub

        Public Sub CallbackConnectionStatus(ConnectionStatus As ConnectionStatus) Implements IFileIOCallback.CallbackConnectionStatus
        End Sub
    End Class
End Class
