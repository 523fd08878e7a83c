Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Threading
Imports DorleTra
Imports MELRADEXComServiceSetLib
Imports MELRADEXVssLibInterface.MELRADEXVss
Imports ZendaTec

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Partial Public Class FileIOService

    ''' <summary>The one file I/O service of this program.</summary>
    Friend Shared cFileIOService As FileIOService

    ''' <summary>The hidden folder at a root that copies are written to before they take their names.</summary>
    Friend Const SureSyncTempFolder As String = "~MELRADEXTemp"

    Private m_NumActiveFileCopies As Integer

    ''' <summary>
    ''' Creates the file I/O service of this agent and opens it (StartService): its job states, request queues,
    ''' the threads that run the received requests and send the completed ones back, and the 30-second timer.
    ''' </summary>
    Public Sub New(ByVal ServiceTraceFlags As MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels, ByVal clsValriRia As ValriRiaLib.ValriRia,
                   ByVal CallersMELRADEXCommon As MELRADEXCommon)
        Dim RoutineId As Integer
        ModuleName = "FileIOService"
        cMELRADEX = CallersMELRADEXCommon
        m_clsMELRADEX = cMELRADEX
        cFileIOService = Me
        m_ServiceLogTaskId = ValriRiaLib.ServiceConfig.ServiceName_FileIOService
        m_ServiceTraceFlags = ServiceTraceFlags
        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", -2)
            JobStatesLock = New Object
            FileCopyProgressLock = New Object
            BufferedLinesMax = 1000
            m_JobStates = New Dictionary(Of Guid, JobStateItem)
            m_DelayedCopyProgress = New Dictionary(Of String, List(Of FileActionStatus))
            m_BrowseItems = New Dictionary(Of Guid, BrowseItem)
            m_BrowseLock = New Object
            m_ReceivedRequestQueue = New PriorityQueue(Of FileTaskRequest)
            m_ReceviedRequestAvailable = New ManualResetEvent(False)
            m_DelayedFileCopies = New Queue(Of FileTaskRequest)
            m_FileTaskPool = New Dictionary(Of Guid, FileTask)
            m_RequestsToReturnPool = New PriorityQueue(Of RequestToReturn)
            m_RequestsAvailableForReturn = New ManualResetEvent(False)
            m_CopyBlockTasksForRemotes = New Dictionary(Of Guid, CopyBlockTask)
            m_CopyBlockTasksLock = New Object
            m_LogicalDriveThrottles = New Dictionary(Of String, List(Of PhysicalDiskThrottleInfo))(StringComparer.OrdinalIgnoreCase)
            m_UNCPathConnections = New Dictionary(Of String, UNCPathConnection)(StringComparer.OrdinalIgnoreCase)
            m_UNCPathJobKeysToRelease = New HashSet(Of Guid)
            m_ServiceStartTime = Date.UtcNow
            m_ServiceSet = New ComServiceSet(cMELRADEX)

            m_ReceivedRequestThread = New Thread(AddressOf ReceiveRequestThread) With {.IsBackground = True}
            m_ReceivedRequestThread.Start()
            m_ReturnRequestThread = New Thread(AddressOf ReturnRequestThread) With {.IsBackground = True}
            m_ReturnRequestThread.Start()
            m_FileIOTimer = New Timers.Timer(30000)
            m_FileIOTimer.Enabled = True
            InitializeDiskThrottling()

            StartService(GetType(IFileIOService), ValriRiaLib.ServiceConfig.ServiceName_FileIOService, clsValriRia, Nothing, 0, GetType(IUdpFileIOService))
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>The agents this service talks to, and the programs connected to it.</summary>
    Friend ReadOnly Property ServiceSet As ComServiceSet
        Get
            Return m_ServiceSet
        End Get
    End Property

    ''' <summary>The service's shadow copies, made when first needed.</summary>
    Friend Shared ReadOnly Property cVssFunctions As MELRADEXVss
        Get
            If _cVSSFunctions Is Nothing Then _cVSSFunctions = New MELRADEXVss
            Return _cVSSFunctions
        End Get
    End Property

    ''' <summary>The data block size a task uses when neither the request nor the agents name one; 0 leaves the task's own default.</summary>
    Friend Property BlockSize As Integer

    ''' <summary>How many copies may run at once; further copies wait in the delayed queue.</summary>
    Friend Property MaxActiveFileCopies As Integer = 20

    Friend ReadOnly Property NumActiveFileCopies As Integer
        Get
            Return m_NumActiveFileCopies
        End Get
    End Property

    Friend Sub NumActiveFileCopiesIncrement(ByVal Count As Integer)
        Interlocked.Add(m_NumActiveFileCopies, Count)
    End Sub

    ''' <summary>
    ''' The program (ComServiceItem) a call comes from, by the SourceMachine and SourceId headers of its message;
    ''' this computer's item when the message names no computer.
    ''' </summary>
    Private Function ExtractHeaderValues(ByRef SourceId As Guid, ByRef SessionId As String, ByRef SourceMachine As String) As ComServiceItem
        Dim Headers As MessageHeaders = OperationContext.Current?.IncomingMessageHeaders
        If Headers Is Nothing Then Return m_ServiceSet.LocalServiceItem
        Dim HeaderSourceId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Headers, "SourceId")
        If HeaderSourceId <> Guid.Empty Then SourceId = HeaderSourceId
        Dim HeaderMachine As String = MELRADEXMsgHeader(Of String).ValueFromHeaders(Headers, "SourceMachine")
        If Len(HeaderMachine) > 0 Then SourceMachine = HeaderMachine
        SessionId = cMELRADEX.LogTaskId
        If Len(SourceMachine) = 0 Then Return m_ServiceSet.LocalServiceItem
        Return m_ServiceSet.FindOrCreateServiceItem(SourceMachine, "", MELRADEXEnumLib.MFTEnums.AgentConfig_Flags.ActiveCallback)
    End Function

    ''' <summary>The requests a program gets back completed: all but the ones sent to keep a copy going.</summary>
    Friend Function IsResponseRequired(ByVal Request As FileTaskRequest) As Boolean
        Return Request.FileAction <> FileTaskRequest.ActionRequests.WriteFileBlock AndAlso (Request.Flags And FileTaskRequest.RequestFlags.DummyCopyTask) = 0
    End Function

    ''' <summary>A task has finished its request: it is queued to go back to the program that sent it (Nothing: queued).</summary>
    Friend Function FileTaskRequestComplete(ByVal Request As FileTaskRequest) As MELRADEXException
        QueueRequestForReturn(New RequestToReturn With {.Request = Request})
        Return Nothing
    End Function

    Private Sub QueueRequestForReturn(ByVal RequestToReturn As RequestToReturn)
        SyncLock m_RequestsToReturnPool
            m_RequestsToReturnPool.Enqueue(RequestToReturn)
            m_RequestsAvailableForReturn.Set()
        End SyncLock
    End Sub

    ''' <summary>Sends each completed request back through the callback channel of the service set that queued it.</summary>
    Private Sub ReturnRequestThread()
        Thread.CurrentThread.Name = "FileIOReturnRequest"
        Do
            m_RequestsAvailableForReturn.WaitOne()
            If cMELRADEX.MELRADEX_TerminateProgram Then Exit Do
            Dim Item As RequestToReturn
            SyncLock m_RequestsToReturnPool
                Item = m_RequestsToReturnPool.Dequeue
                If Item Is Nothing Then m_RequestsAvailableForReturn.Reset()
            End SyncLock
            If Item Is Nothing Then Continue Do
            Dim Request As FileTaskRequest = Item.Request
            Try
                cMELRADEX.LogTaskId = Request.JobDisplayId
                If Request.ex IsNot Nothing Then Request.exData = New MELRADEXExceptionData(Request.ex)
                For Each Path As ActionPath In Request.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso p.ResultEx IsNot Nothing)
                    Path.ResultExData = New MELRADEXExceptionData(Path.ResultEx)
                Next
                Dim Client As ComServiceItem = TryCast(Request.ServiceItem, ComServiceItem)
                Request.ServiceItem = Nothing
                If Client Is Nothing OrElse Not Client.FileIOSendResponse(Request) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"No callback to return RequestId={Request.RequestId}, SourceId={Request.SourceId}", True, True)
                End If
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
            End Try
        Loop
    End Sub

    ''' <summary>Spaces the disk reads and writes on the drive Drive so that each takes at least the time its throttle asks; IOTime is what this one took.</summary>
    Friend Sub DelayDiskIO(ByVal Drive As String, ByVal IOTime As Double)
        Dim Throttles As List(Of PhysicalDiskThrottleInfo) = Nothing
        SyncLock m_LogicalDriveThrottles
            If Not m_LogicalDriveThrottles.TryGetValue(If(Drive, "").TrimEnd("\"c), Throttles) Then Return
        End SyncLock
        For Each Throttle As PhysicalDiskThrottleInfo In Throttles
            Throttle.TransfersInInterval += 1
            If Throttle.DesiredMsPerIO > IOTime Then Thread.Sleep(CInt(Throttle.DesiredMsPerIO - IOTime))
        Next
    End Sub

    ''' <summary>Ends the tasks of a job: its copy tasks and file tasks stop, and its state is dropped.</summary>
    Friend Sub CancelJobTasks(ByVal JobId As Guid)
        Dim JobState As JobStateItem = Nothing
        SyncLock JobStatesLock
            m_JobStates.TryGetValue(JobId, JobState)
        End SyncLock
        If JobState Is Nothing Then Return
        TerminateCopyBlockTasksForJob(JobState)
        TerminateFileTasksForJob(JobState)
    End Sub

    ''' <summary>Ends the tasks of a job whose state was replaced, and disposes of the state.</summary>
    Private Sub DisposeOfJobState(ByVal JobState As JobStateItem)
        Try
            TerminateCopyBlockTasksForJob(JobState)
            TerminateFileTasksForJob(JobState)
            JobState.Dispose()
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a request to the agent it names (IsServiceConnected picks the connection: this program's own,
    ''' or back through the caller's callback) and waits for it to come back completed, in Request. False, with
    ''' the reason in MELRADEXEx, when it could not be sent or did not come back.
    ''' </summary>
    Friend Function SendRequestToRemotes(ByRef Request As FileTaskRequest, ByRef MELRADEXEx As MELRADEXException, ByVal ParentSourceId As Guid,
                                         ByVal ParentSourceAgent As ComServiceItem, ByVal ForwardingRequest As Boolean) As Boolean
        Dim ServiceForSending As ComServiceItem = Nothing
        Dim DestServerName As String = ""
        Try
            If Not IsServiceConnected(Request, ParentSourceId, ParentSourceAgent, ServiceForSending, ForwardingRequest, DestServerName) Then
                ServiceForSending = If(ServiceForSending, m_ServiceSet.FindOrCreateServiceItem(DestServerName, Request.ComServiceAccessName, MELRADEXEnumLib.MFTEnums.AgentConfig_Flags.GUI))
                If Not ServiceForSending.FileIOConnectToService(MELRADEXEx) Then Return False
            End If
            If Request.SourceId <> Guid.Empty Then
                ' The caller is reached through its callback: the request goes back to it like a completed one.
                Dim Sent As FileTaskRequest = Request.Clone(False)
                Sent.exData = If(Sent.ex Is Nothing, Nothing, New MELRADEXExceptionData(Sent.ex))
                Return ServiceForSending.FileIOSendResponse(Sent)
            End If
            Dim Reply As FileTaskRequest = ServiceForSending.FileIOFileTaskRequest(Request, True)
            If Reply.ex IsNot Nothing Then
                MELRADEXEx = CreateDroppedConnectionException(Reply.ex, ServiceForSending.ComServerName, ServiceForSending.AccessName, ViaCallback:=False)
                Return False
            End If
            Request = Reply
            Return True
        Catch ex As Exception
            MELRADEXEx = CreateDroppedConnectionException(ex, DestServerName, If(ServiceForSending Is Nothing, DestServerName, ServiceForSending.AccessName), ViaCallback:=False)
            Return False
        End Try
    End Function

    ''' <summary>Gives up waiting for a request sent to another agent.</summary>
    Friend Sub CancelQueuedRemoteRequest(ByVal RequestId As Guid)
        m_ServiceSet.FileIORequestAborted(RequestId)
    End Sub

    ''' <summary>
    ''' The Windows privileges (backup, restore, take ownership) a task's thread holds for the files of a computer.
    ''' Each thread a task runs on has one; the service keeps none between tasks.
    ''' </summary>
    Friend Class ThreadPoolItem
        Private m_Privileges As MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges
        Private m_ServerName As String = ""

        ''' <summary>Enables the privileges Privileges names, on the computer ServerName, for the calling thread.</summary>
        Public Sub SetPrivileges(ByVal Privileges As MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges, ByVal ServerName As String)
            m_Privileges = Privileges
            m_ServerName = ServerName
            ResetPrivileges(ServerName)
        End Sub

        ''' <summary>Enables the thread's privileges again (after a file was refused); False when one can't be.</summary>
        Public Function ResetPrivileges(ByVal ServerName As String) As Boolean
            Dim AllEnabled As Boolean = True
            For Each Privilege In {New KeyValuePair(Of MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges, String)(MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges.Backup, "SeBackupPrivilege"),
                                   New KeyValuePair(Of MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges, String)(MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges.Restore, "SeRestorePrivilege"),
                                   New KeyValuePair(Of MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges, String)(MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges.TakeOwnership, "SeTakeOwnershipPrivilege")}
                If (m_Privileges And Privilege.Key) <> 0 AndAlso Not cFileIOService.EnablePrivilege(Privilege.Value, If(ServerName, m_ServerName)) Then AllEnabled = False
            Next
            Return AllEnabled
        End Function

        ''' <summary>Ends the threads the service keeps; it keeps none between tasks.</summary>
        Public Shared Sub TerminateAllThreads()
        End Sub

        Public Shared Sub ReleaseIdleThreads()
        End Sub
    End Class

End Class
