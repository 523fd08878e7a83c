Imports System.Collections.Concurrent
Imports ZendaTec

''' <summary>A job's side of the journal service: keeps what the service calls back with.</summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Public Class JrnlJobClient
    Implements IMELRADEXFileJrnlCallback
    Public ReadOnly Replies As New BlockingCollection(Of Object)

    ''' <summary>The next reply of type T within 20 seconds, or Nothing.</summary>
    Public Function NextReply(Of T As Class)(Optional Seconds As Integer = 20) As T
        Dim Reply As Object = Nothing, GiveUp As Date = Date.UtcNow.AddSeconds(Seconds)
        Do While Replies.TryTake(Reply, CInt(Math.Max(0, (GiveUp - Date.UtcNow).TotalMilliseconds)))
            If TypeOf Reply Is T Then Return CType(Reply, T)
        Loop
        Return Nothing
    End Function

    Public Function CallbackMonitorEvents(Response As ResponseMonitorEvents) As Boolean Implements IMELRADEXFileJrnlCallback.CallbackMonitorEvents
        Replies.Add(Response)
        Return False
    End Function
    Public Sub CallbackResponse(Response As ResponseToRequest) Implements IMELRADEXFileJrnlCallback.CallbackResponse
        Replies.Add(Response)
    End Sub
    Public Function CallbackResponseWithReply(Response As ResponseToRequest) As String Implements IMELRADEXFileJrnlCallback.CallbackResponseWithReply
        Replies.Add(Response)
        Return Nothing
    End Function
    Public Sub CallbackQueryJournal(Response As ResponseQueryJournal) Implements IMELRADEXFileJrnlCallback.CallbackQueryJournal
        Replies.Add(Response)
    End Sub
    Public Function CallbackQueryJournalWithReply(Response As ResponseQueryJournal) As String Implements IMELRADEXFileJrnlCallback.CallbackQueryJournalWithReply
        Replies.Add(Response)
        Return Nothing
    End Function
    Public Sub CallbackLockList(LockList As LockList) Implements IMELRADEXFileJrnlCallback.CallbackLockList
        Replies.Add(LockList)
    End Sub
    Public Function CallbackLockListWithReply(LockList As LockList) As String Implements IMELRADEXFileJrnlCallback.CallbackLockListWithReply
        Replies.Add(LockList)
        Return Nothing
    End Function
End Class

<Collection("AgentConfig")>
Public Class ZennoRioTests
    ''' <summary>Starts the journal service from this computer's configuration, with a tcp listen port on localhost, and connects Client to it.</summary>
    Private Shared Function StartJournal(Common As MELRADEXCommon, Client As JrnlJobClient, ByRef Channel As IMELRADEXFileJrnl) As ZennoRio.MELRADEXFileJrnl
        Dim Port = FreePort()
        AddAgent(NewConfig(Common), MachineName.LocalMachine.ComputerName, Port)
        ServiceConfig.WriteXMLDatabase()
        Dim Service As New ZennoRio.MELRADEXFileJrnl(RequestTrace.RequestTypes.RtypeNull, 0, New ValriRia(Common), False, Common)
        Dim Binding = ServiceConfig.CreateBinding(Common, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.None, 65536, True, 20)
        Dim Address = String.Format("net.tcp://localhost:{0}/{1}{2}", ServicePort(Port, 2), ValriRia.ServiceName_JrnlService, CInt(MFTEnums.EncryptionTypes.None))
        Channel = New DuplexChannelFactory(Of IMELRADEXFileJrnl)(New InstanceContext(Client), Binding, Address).CreateChannel()
        Return Service
    End Function

    ''' <summary>A request of the job JobKey for the root C:\Data\. The job is older than 7.2.2010.21, so the service calls it back one way:
    ''' under Mono a call back that waits for its reply gets none.</summary>
    Private Shared Function NewRequest(JobKey As Guid, RequestType As RequestMonitor.RequestTypes) As RequestMonitor
        Return New RequestMonitor With {.RequestId = Guid.NewGuid, .RequestType = RequestType, .JobKey = JobKey, .JobId = JobKey, .JobDisplayId = "7",
            .RelationId = 1, .RootIndex = 1, .RootPath = "C:\Data\", .Rules = {}}
    End Function

    ''' <summary>Queues Request as jobs do, with the name of this computer in its headers.</summary>
    Private Shared Function Queue(Channel As IMELRADEXFileJrnl, Request As RequestMonitor) As MELRADEXExceptionData
        Using New OperationContextScope(CType(Channel, IContextChannel))
            MELRADEXMsgHeader(Of String).Current("SourceMachine") = MachineName.LocalMachine.ComputerName
            Return Channel.QueueRequest(Request)
        End Using
    End Function

    <Fact>
    Public Sub MonitorOfARootOnAVolumeWithoutAChangeJournalRepliesWithTheError()
        Dim Common = NewCommon()
        Dim Client As New JrnlJobClient, Channel As IMELRADEXFileJrnl = Nothing
        Using Service = StartJournal(Common, Client, Channel)
            Assert.Null(Queue(Channel, NewRequest(Guid.NewGuid, RequestMonitor.RequestTypes.StartMonitor)))
            Dim Reply = Client.NextReply(Of ResponseToRequest)
            Assert.Equal(RequestMonitor.RequestTypes.StartMonitor, Reply.RequestType)
            ' The first Windows call, which opens the root, fails here.
            Assert.Contains("CreateFile", Reply.ExData.Message)
        End Using
    End Sub

    <Fact>
    Public Sub RequestForARootWithoutADriveLetterIsRefused()
        Dim Common = NewCommon()
        Dim Client As New JrnlJobClient, Channel As IMELRADEXFileJrnl = Nothing
        Using Service = StartJournal(Common, Client, Channel)
            Dim Request = NewRequest(Guid.NewGuid, RequestMonitor.RequestTypes.StartMonitor)
            Request.RootPath = "\\SERVER\Data\"
            Assert.Contains("drive letter", Queue(Channel, Request).Message)
        End Using
    End Sub

    <Fact>
    Public Sub ServiceStatusTellsAClientBelowVersion8_0_1_1ItIsTooOld()
        Dim Common = NewCommon()
        Dim Client As New JrnlJobClient, Channel As IMELRADEXFileJrnl = Nothing
        Using Service = StartJournal(Common, Client, Channel)
            Dim Status = Channel.GetServiceStatus(Guid.NewGuid, 0, MachineName.LocalMachine.ComputerName, "8.0.1.1", 0)
            Assert.Equal(JrnlServiceStatus.JrnlStatus_Flags.None, Status.Flags)
            Status = Channel.GetServiceStatus(Guid.NewGuid, 0, MachineName.LocalMachine.ComputerName, "8.0.1.0", 0)
            Assert.Equal(JrnlServiceStatus.JrnlStatus_Flags.ClientVersionError, Status.Flags)
        End Using
    End Sub

    ''' <summary>In the process of the service, a job reaches it through the journal bus, and is called back through CallbackJrnl.</summary>
    <Fact>
    Public Sub LockListBlocksAreTakenInTheirOrder()
        Dim Common = NewCommon()
        Dim Client As New JrnlJobClient, Channel As IMELRADEXFileJrnl = Nothing
        Using Service = StartJournal(Common, Client, Channel)
            RalveTec.MELRADEXJrnlBus.CallbackJrnl = Client
            Dim JobKey = Guid.NewGuid
            RalveTec.MELRADEXJrnlBus.ptrQueueRequest(NewRequest(JobKey, RequestMonitor.RequestTypes.QueryJournal))
            ' The volume has no journal to query: the error is the reply.
            Assert.NotNull(Client.NextReply(Of ResponseQueryJournal).ExData)
            ' A new job gets the agent's full list, and is asked for its own.
            Assert.Equal(LockList.LockList_Flags.IsFullList Or LockList.LockList_Flags.ListTruncated, Client.NextReply(Of LockList).Flags)

            ' Block 1, which asks again for the full list, waits for block 0.
            RalveTec.MELRADEXJrnlBus.ptrExchangeLockLists(New LockList With {.JobKey = JobKey, .BlockNumber = 1, .Flags = LockList.LockList_Flags.ListTruncated})
            Assert.Null(Client.NextReply(Of LockList)(1))
            RalveTec.MELRADEXJrnlBus.ptrExchangeLockLists(New LockList With {.JobKey = JobKey, .BlockNumber = 0})
            Assert.Equal(LockList.LockList_Flags.IsFullList, Client.NextReply(Of LockList).Flags)

            ' Blocks 13 down to 3 arrive in reverse: the eleventh one waiting has them all taken, and block 14 is next.
            For Block As Integer = 13 To 3 Step -1
                RalveTec.MELRADEXJrnlBus.ptrExchangeLockLists(New LockList With {.JobKey = JobKey, .BlockNumber = Block})
            Next
            RalveTec.MELRADEXJrnlBus.ptrExchangeLockLists(New LockList With {.JobKey = JobKey, .BlockNumber = 14, .Flags = LockList.LockList_Flags.ListTruncated})
            Assert.Equal(LockList.LockList_Flags.IsFullList, Client.NextReply(Of LockList).Flags)
        End Using
    End Sub

    <Fact>
    Public Sub TraceRequestOfTheServiceWritesItsTraceInTheFolderItNames()
        Dim Common = NewCommon()
        Dim Client As New JrnlJobClient, Channel As IMELRADEXFileJrnl = Nothing
        Using Service = StartJournal(Common, Client, Channel)
            Dim Folder = NewFolder()
            Assert.Null(RalveTec.MELRADEXJrnlBus.ExecuteRequest(New RequestTrace With {.RequestType = RequestTrace.RequestTypes.TraceStart, .TraceFolder = Folder}))
            Assert.Null(RalveTec.MELRADEXJrnlBus.ExecuteRequest(New RequestTrace With {.RequestType = RequestTrace.RequestTypes.TraceStop}))
            Assert.NotEmpty(IO.Directory.GetFiles(Folder))
        End Using
    End Sub

    ''' <summary>The subfolder masks of a rule (Job.MaskIncludesSubfolder): the last mask that matches decides, and DoSubs covers the folders below.</summary>
    <Fact>
    Public Sub SubfolderMasksOfARuleDecideInTheirOrder()
        Dim JobType = GetType(ZennoRio.MELRADEXFileJrnl).Assembly.GetType("ZennoRio.Job")
        Dim Job = Runtime.Serialization.FormatterServices.GetUninitializedObject(JobType)
        Dim Rule As New MonitorRule With {.Subfolders = {New MonitorRule.TSubfolder With {.SubfolderMask = "\DATA\"},
                                                          New MonitorRule.TSubfolder With {.SubfolderMask = "\DATA\TEMP\", .Exclude = True}}}
        Dim Includes = Function(Folder As String) CBool(JobType.GetMethod("MaskIncludesSubfolder", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Job, {Folder, Rule}))
        Assert.True(Includes("\DATA\"))
        Assert.False(Includes("\DATA\SUB\"))
        Rule.Flags = MonitorRule.MonitorRule_Flags.DoSubs
        Assert.True(Includes("\DATA\SUB\"))
        Assert.False(Includes("\DATA\TEMP\OLD\"))
        Assert.False(Includes("\OTHER\"))
    End Sub
End Class
