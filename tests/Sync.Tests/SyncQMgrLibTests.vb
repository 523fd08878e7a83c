Imports ZendaTec
Imports SyncQMgrLib

''' <summary>The test's own file I/O service: each request it is handed is done and sent back through the callback.</summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class FileIOServiceStandIn
    Implements IFileIOService
    ''' <summary>
    ''' Service calls may arrive on several threads (ConcurrencyMode.Multiple), so the collected
    ''' requests use a concurrent bag.
    ''' </summary>
    Public ReadOnly Requests As New Concurrent.ConcurrentBag(Of FileTaskRequest)

    ''' <summary>
    ''' Whatever the arguments, the service answers as computer FILESRV.
    ''' </summary>
    Public Function ConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData Implements IFileIOService.ConnectToService
        Return New FileIOConnectData With {.ComputerName = "FILESRV"}
    End Function

    ''' <summary>
    ''' The same request object is recorded, filled in and sent back through the calling client's
    ''' callback, which is how the queue manager learns it is done.
    ''' </summary>
    Public Sub QueueReceivedRequest(Request As FileTaskRequest) Implements IFileIOService.QueueReceivedRequest
        Requests.Add(Request)
        If Request.FindData IsNot Nothing Then ListFolder(Request.FindData)
        ' If(..., {}) lets requests without action paths pass. Every path present is marked
        ' Completed without touching any file.
        For Each Path In If(Request.ActionPaths, {})
            Path.ActionResult = ActionPath.ActionResults.Completed
        Next
        OperationContext.Current.GetCallbackChannel(Of IFileIOCallback).FileIOResponse(Request)
    End Sub

    ''' <summary>A find's first step lists the entries of its folder (a path of this computer) that match its mask; the next finds no more.</summary>
    Private Shared Sub ListFolder(Find As MELRADEXFindData)
        Dim Search As String = Find.SearchPath.FullPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
        Dim Folder As New IO.DirectoryInfo(IO.Path.GetDirectoryName(Search))
        ' Only a FindFirst request lists entries, and any later step gets error code 18. A missing
        ' folder gets error code 3 instead.
        If Find.RequestType <> MELRADEXFindData.MELRADEXFindData_Requests.FindFirst Then
            Find.ErrorCode = 18
        ElseIf Not Folder.Exists Then
            Find.ErrorCode = 3
        Else
            ' Times are converted to UTC file times, and directories report size 0 because only
            ' FileInfo has a Length.
            Find.FindDataMembers = Folder.GetFileSystemInfos(IO.Path.GetFileName(Search)).Select(Function(Entry) New MELRADEXFindDataMember With {
                .FileName = Entry.Name, .dwFileAttributes = CType(Entry.Attributes, MELRADEXEnumLib.WinAPIs.FileAttributes), .ftCreationTime = Entry.CreationTimeUtc.ToFileTimeUtc,
                .ftLastWriteTime = Entry.LastWriteTimeUtc.ToFileTimeUtc, .ftLastAccessTime = Entry.LastAccessTimeUtc.ToFileTimeUtc,
                .FileSize = If(TypeOf Entry Is IO.FileInfo, CType(Entry, IO.FileInfo).Length, 0)}).ToArray
        End If
    End Sub

    Public Function SetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData Implements IFileIOService.SetCredentials
        Throw New NotSupportedException
    End Function
    Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus Implements IFileIOService.GetServiceStatus
        Throw New NotSupportedException
    End Function
    Public Sub FileIOResponseViaService(Request As FileTaskRequest) Implements IFileIOService.FileIOResponseViaService
    End Sub
    Public Function FileIOResponseViaServiceWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOService.FileIOResponseViaServiceWithReply
        Throw New NotSupportedException
    End Function
    Public Sub SendConnectionStatus(ConnectionStatus As ConnectionStatus) Implements IFileIOService.SendConnectionStatus
    End Sub
    Public Function SendConnectionStatusWithReply(ConnectionStatus As ConnectionStatus) As ConnectionStatus Implements IFileIOService.SendConnectionStatusWithReply
        Throw New NotSupportedException
    End Function
    Public Sub PingCopyBlockTask(TaskId As Guid) Implements IFileIOService.PingCopyBlockTask
    End Sub
    Public Function GetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus() Implements IFileIOService.GetCopyProgress
        Throw New NotSupportedException
    End Function
    Public Function BrowseWithReply(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOService.BrowseWithReply
        Throw New NotSupportedException
    End Function
End Class

''' <summary>
''' Placing the class in the AgentConfig collection keeps xUnit from running it in parallel with
''' other classes of that collection.
''' </summary>
<Collection("AgentConfig")>
Public Class SyncQMgrLibTests
    ''' <summary>A delete of \docs\a.txt on the computer FILESRV, whose change events are to be filtered.</summary>
    Private Shared Function NewDelete(WhenToProcess As Date) As FileTaskRequest
        ' The ChangeEventFiltered flag makes the queue record this delete for event filtering,
        ' which SearchEventFilter later checks.
        Dim Target As New ActionPath With {.ComServerName = "FILESRV", .RootIndex = 1, .FileName = "a.txt", .ActionResult = ActionPath.ActionResults.Pending,
                                           .Flags = ActionPath.FileHistoryFlags.ChangeEventFiltered}
        ' The NodeItemId pairs IdxRel 2 with the upper-cased subfolder. The same key is planted
        ' into the queue index later.
        Return New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.Delete, .ComServerName = "FILESRV", .IdxRel = 2, .NodeItemId = "2|\DOCS\",
                                         .Subfolder = "\docs\", .PrimaryFileName = "a.txt", .WhenToProcess = WhenToProcess, .ActionPaths = {Target}}
    End Function

    ''' <summary>Queues Request (a delete for FILESRV when Nothing), the file I/O services of FILESRV and of this computer being the stand-in, and returns the request that comes back.</summary>
    Private Shared Function RunRequest(ByRef Queue As TaskQueueManager, StandIn As FileIOServiceStandIn, Optional Request As FileTaskRequest = Nothing) As FileTaskRequest
        Dim Common = NewCommon()
        Dim Config = NewConfig(Common)
        Dim Host As New ServiceHost(StandIn)
        For Each Computer In {"FILESRV", MachineName.LocalMachineName}
            Dim Port As Integer = FreePort()
            AddAgent(Config, Computer, Port)
            ' The address ends in the service name followed by the numeric encryption type, the
            ' same form the agent port and binding use here.
            Host.AddServiceEndpoint(GetType(IFileIOService), ServiceConfig.CreateBinding(Nothing, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.None, 65536, True, 0),
                                    $"net.tcp://localhost:{ServicePort(Port, 1)}/{ServiceConfig.ServiceName_FileIOService}{CInt(MFTEnums.EncryptionTypes.None)}")
        Next
        ' The agent configuration is written before the host opens and the queue manager is built.
        ServiceConfig.WriteXMLDatabase()
        Host.Open()
        Try
            Dim ServiceSet As New MELRADEXComServiceSetLib.ComServiceSet(Common)
            ServiceSet.FindOrCreateServiceItem("FILESRV", "", MFTEnums.AgentConfig_Flags.SQM_Server)
            ' Assigning through ByRef lets the caller dispose the queue, even if the wait below
            ' times out.
            Queue = New TaskQueueManager(Common, ServiceSet)
            Queue.QueueFileTaskRequest(If(Request, NewDelete(Date.UtcNow)))
            ' The loop polls every 100 ms for up to 30 seconds and returns Nothing on timeout,
            ' which is why the caller asserts NotNull.
            Dim Until As Date = Date.UtcNow.AddSeconds(30)
            Do
                Dim Completed As FileTaskRequest = Queue.GetCompletedFileTskReq()
                If Completed IsNot Nothing OrElse Date.UtcNow > Until Then Return Completed
                Threading.Thread.Sleep(100)
            Loop
        Finally
            ' Aborting in Finally closes the endpoints without waiting, after the return value is
            ' already taken.
            Host.Abort()
        End Try
    End Function

    <Fact>
    Public Sub QueuedRequestIsDoneByItsComputersServiceAndComesBackCompleted()
        Dim Queue As TaskQueueManager = Nothing
        Dim StandIn As New FileIOServiceStandIn
        Dim Completed = RunRequest(Queue, StandIn)
        ' Once every queue is empty, an index entry left behind still lets the work count as complete.
        CType(GetType(TaskQueueManager).GetField("m_QueueIndexes", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Queue), Dictionary(Of String, Integer)).Add("2|\DOCS\", 1)
        ' SpinUntil returns False if AllTaskRequestsComplete stays false for 5000 ms.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Queue.AllTaskRequestsComplete, 5000))
        Queue.Dispose()
        Assert.NotNull(Completed)
        ' Assert.Single also proves that exactly one request reached the service.
        Assert.Equal(FileTaskRequest.ActionRequests.Delete, Assert.Single(StandIn.Requests).FileAction)
        Assert.Equal(ActionPath.ActionResults.Completed, Completed.ActionPaths(0).ActionResult)

        ' A copy of a file of FILESRV is done by this computer's service, and comes back as the copy it was.
        Dim Copy As FileTaskRequest = NewDelete(Date.UtcNow)
        Copy.FileAction = FileTaskRequest.ActionRequests.Copy
        ' SourcePathIdx 0 refers to the first action path, which is flagged as the source. The
        ' second path is root 2 on the same computer.
        Copy.SourcePathIdx = 0
        Copy.ActionPaths = {New ActionPath With {.ComServerName = "FILESRV", .RootIndex = 1, .FileName = "a.txt", .ActionResult = ActionPath.ActionResults.Pending, .IsSourcePath = True},
                            New ActionPath With {.ComServerName = "FILESRV", .RootIndex = 2, .FileName = "a.txt", .ActionResult = ActionPath.ActionResults.Pending}}
        StandIn = New FileIOServiceStandIn
        Completed = RunRequest(Queue, StandIn, Copy)
        Queue.Dispose()
        ' The service receives a CopyLocal, while the caller gets back its original Copy action.
        Assert.Equal(FileTaskRequest.ActionRequests.CopyLocal, Assert.Single(StandIn.Requests).FileAction)
        Assert.Equal(FileTaskRequest.ActionRequests.Copy, Completed.FileAction)
    End Sub

    <Fact>
    Public Sub ChangeEventTheProgramCausedIsFilteredAndAnUnrelatedOneIsNot()
        Dim Queue As TaskQueueManager = Nothing
        ' Taking the time before the run puts the delete inside the window that SearchEventFilter
        ' examines.
        Dim Before As Date = Date.UtcNow
        RunRequest(Queue, New FileIOServiceStandIn)
        Try
            ' Relation 2, root 1 and subfolder plus file name match the delete that was queued.
            Assert.True(Queue.SearchEventFilter(2, 1, "\docs\a.txt", Before, MELRADEXEnums.USN_ReasonCodes.USN_REASON_FILE_DELETE))
            Assert.False(Queue.SearchEventFilter(2, 1, "\other\b.txt", Before, MELRADEXEnums.USN_ReasonCodes.USN_REASON_FILE_DELETE))
        Finally
            Queue.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub QueuedRequestsOfACancelledJobAreDropped()
        Dim Common = NewCommon()
        NewConfig(Common)
        Dim Queue As New TaskQueueManager(Common, New MELRADEXComServiceSetLib.ComServiceSet(Common))
        Try
            ' Because it is due an hour ahead, the request stays queued, and no service is needed.
            Queue.QueueFileTaskRequest(NewDelete(Date.UtcNow.AddHours(1)))
            Assert.Equal(1, Queue.RequestQueueCount)
            ' Cancelling the job empties the queue of its pending requests.
            Queue.CancelJob(False)
            Assert.Equal(0, Queue.RequestQueueCount)
        Finally
            Queue.Dispose()
        End Try
    End Sub
End Class
