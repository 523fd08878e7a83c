' Runs one change-journal monitoring job on its own worker thread. Service threads queue client
' requests and trace requests, and the worker takes them one per loop pass while also waiting on
' per-volume journal reads, a lock-status signal and a progress timer. Journal records arrive
' through ProcessUSN, are filtered against each root's rules, merged by file reference number and
' queued. PassEventsToClients then pages them to the client's callback, adding checkpoint and
' end-of-journal markers. With locking on, the job works with the lock manager to send lock lists
' and to test whether locked files have closed.
#Region "Imports statements"
Imports DorleTra
Imports MELRADEXEnumLib
Imports ZendaTec
Imports System.Collections.Generic
Imports System.Threading
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.ServiceModel
#End Region

''' <summary>
''' One instance per job key. The constructor starts the worker thread at its end, so every field
''' the thread reads must already be set by then. Disposal sets the terminate flag and joins that
''' thread before tearing down shared state.
''' </summary>
Friend Class Job
    Implements IDisposable

#Region "Module and Class level variables"
    ''' <summary>
    ''' The constructor appends "[display id]" so that routine-stack entries and log lines identify
    ''' the job.
    ''' </summary>
    Private ModuleName As String = "Job"

    Private m_JobId As Guid
    Private m_JobKey As Guid
    Private m_JobDisplayId As String
    Private m_ComServiceId As Guid
    ''' <summary>
    ''' Shared, so the limit of 50 concurrent event callbacks applies across all jobs in the
    ''' process, not to each job.
    ''' </summary>
    Private Shared m_CallbackSemaphore As New Semaphore(50, 50)

    ''' <summary>
    ''' Requests from service threads wait here until the worker thread dequeues them, one per loop
    ''' pass. Access happens only under m_RequestQueueLock.
    ''' </summary>
    Private m_RequestQueue As New Queue(Of RequestQueueItem)(50)
    Private m_RequestQueueLock As Object = New Object
    ''' <summary>
    ''' The request being handled right now. StartMonitor, StopMonitor, QueryJournal, ReadJournal,
    ''' ResizeJournal, JobEnd and SendResponseToRequest read it instead of taking a parameter. They
    ''' only make sense while ProcessRequest runs on the worker thread.
    ''' </summary>
    Private m_RequestQueueItem As RequestQueueItem = Nothing
    Private m_Thread As Thread = Nothing
    ''' <summary>
    ''' Index 0 is RequestPending and index 1 is SendLockStatus. Each journal reader that
    ''' StartMonitor adds appends its overlapped-I/O handle from index 2 on, so the index WaitAny
    ''' returns tells the worker why it woke.
    ''' </summary>
    Private m_WaitHandles As WaitHandle()
    ''' <summary>
    ''' Runs parallel to m_WaitHandles: the reader whose handle sits at index i is stored at index i
    ''' here. Slots 0 and 1 stay Nothing, so a WaitAny result of 2 or more maps straight to its
    ''' reader.
    ''' </summary>
    Private m_WaitJournalIO As JournalIO()
    ''' <summary>
    ''' QueueTraceRequest sets this on a service thread, and ProcessTraceRequest consumes and clears
    ''' it on the worker. A second trace request that arrives before the first is processed replaces
    ''' it.
    ''' </summary>
    Private m_TraceRequest As RequestTrace
    ''' <summary>
    ''' Running count of events handed to the client. PassEventsToClients and GetStatistics report
    ''' it.
    ''' </summary>
    Private m_NumRecsReturned As Int32
    ''' <summary>
    ''' Callback channel of the client that sent the latest request. Nothing means no client is
    ''' connected, and IsConnected, ProcessRequest and ConnectionLost rely on that.
    ''' </summary>
    Private m_EventCallback As IMELRADEXFileJrnlCallback
    ''' <summary>
    ''' Nothing when the request came without a service operation context. Callbacks then go
    ''' straight to the callback object, without message headers.
    ''' </summary>
    Private m_Context As System.ServiceModel.OperationContext
    ''' <summary>
    ''' Start time reported by GetStatistics, taken in UTC when the instance is created.
    ''' </summary>
    Private m_JobStartTime As DateTime = System.DateTime.UtcNow
    ''' <summary>
    ''' The 1900 date lies in the past, so a progress response counts as due from the start. The
    ''' worker sets it three seconds ahead, and PassEventsToClients moves it fifteen seconds past
    ''' each send.
    ''' </summary>
    Private m_NextProgressResponseNeeded As DateTime = New System.DateTime(1900, 1, 1)
    Private m_TraceRequestFlags As MELRADEXEnums.LogDetailLevels
    Private m_LockingDriverTraceRequested As Boolean
    Private m_LockingDriverTraceStarted As Boolean
    Private m_UNCLockingInitialized As Boolean

    Friend Property UsesLocking As Boolean
    Friend Property ReturnLocks As Boolean
    Friend Property LockException As MELRADEXException
    Friend Property ClientVersion As Int32

    ''' <summary>
    ''' These are stored here and exposed through ExpectedLockListBlockNumber and LockListQueue.
    ''' Nothing else in this class reads or writes them.
    ''' </summary>
    Private _ExpectedLockListBlockNumber As Int64
    Private _LockListQueue As SortedList(Of Int64, LockList)

    ''' <summary>
    ''' A client whose reported version is at or above this value gets the reply-expecting callback
    ''' variants. Older clients get one-way calls.
    ''' </summary>
    Private _SupportsTwoWayCallsMinVersion As Int32 = MELRADEXMsgManager4.cMELRADEX.BytesToInt(New Byte() {7, 2, 10, 21})  'Version 7.2.2010.21

    ''' <summary>
    ''' ClientVersion is refreshed from each processed request, so the answer can change when a
    ''' different client sends a request.
    ''' </summary>
    Friend ReadOnly Property ClientSupportsTwoWayCallbacks As Boolean
        Get
            Return Me.ClientVersion >= _SupportsTwoWayCallsMinVersion
        End Get
    End Property

    ''' <summary>
    ''' Wakes the worker for a request, a trace request or leftover events. The m_Terminate setter
    ''' also sets it, so a pending wait ends at once.
    ''' </summary>
    Friend RequestPending As New ManualResetEvent(False)

    ''' <summary>
    ''' Index 1 of the wait array. When it is set, the worker sends the lock list to the client.
    ''' </summary>
    Friend SendLockStatus As New ManualResetEvent(False)

    ''' <summary>
    ''' Reading this property has side effects. A channel in any state other than created, opening
    ''' or opened is logged, and ConnectionLost runs, which clears the callback and may end the job.
    ''' With no operation context, a callback that is not Nothing is enough to count as connected.
    ''' </summary>
    Friend ReadOnly Property IsConnected As Boolean
        Get
            If m_EventCallback Is Nothing Then
                Return False
            ElseIf m_Context Is Nothing Then
                Return True
            ElseIf m_Context.Channel.State = ServiceModel.CommunicationState.Opened OrElse m_Context.Channel.State = ServiceModel.CommunicationState.Opening OrElse m_Context.Channel.State = ServiceModel.CommunicationState.Created Then
                Return True
            Else
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CommunicationState={0}", m_Context.Channel.State.ToString), True, True)
                Me.ConnectionLost()
                Return False
            End If
        End Get
    End Property

    Friend Property SendFullLockList As Boolean
    Friend Property RequestFullLockListFromJob As Boolean
    ''' <summary>
    ''' A clone of the last QueryJournal reply, so later changes to the sent object do not reach
    ''' this copy.
    ''' </summary>
    Friend LastQueryJournal As ResponseQueryJournal

    ''' <summary>
    ''' Reason-code masks tested in ProcessUSN. A bit in the basic mask admits a record. The
    ''' open-file and security masks admit one only when the root's request flags ask for that kind
    ''' of change.
    ''' </summary>
    Private m_MonReasonsBasic As MELRADEXEnums.USN_ReasonCodes = CType(&H8000B300, MELRADEXEnums.USN_ReasonCodes)
    Private m_MonReasonsSecurity As MELRADEXEnums.USN_ReasonCodes = MELRADEXEnums.USN_ReasonCodes.SECURITY
    Private m_MonReasonsOpenFiles As MELRADEXEnums.USN_ReasonCodes = CType(&H200066, MELRADEXEnums.USN_ReasonCodes)


    ''' <summary>
    ''' One journal reader per job key and drive letter, shared by every root on that volume. Keys
    ''' compare case-insensitively, so drive-letter case cannot create duplicate readers.
    ''' </summary>
    Private m_JournalIOs As New Dictionary(Of String, JournalIO)(128, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Monitored roots, keyed by the request's RootKey. Adds and removes happen under m_LockRoots
    ''' because LockingCheckRules and GetRootPath enumerate the dictionary under that lock.
    ''' </summary>
    Private m_RootPaths As New Dictionary(Of String, RootPath)(32, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Uses the dictionary indexer, so an unknown key throws KeyNotFoundException instead of
    ''' returning Nothing.
    ''' </summary>
    Default Friend ReadOnly Property RootPathItem(ByVal RootKey As String) As RootPath
        Get
            Return m_RootPaths(RootKey)
        End Get
    End Property
    Private m_LockRoots As Object = New Object
    ''' <summary>
    ''' Events waiting to be sent. ProcessUSN, GenerateScan, CreateExceptionEvent and the checkpoint
    ''' logic fill it, and PassEventsToClients drains it in buffer-sized pages.
    ''' </summary>
    Private m_Events As New Queue(Of MonitorEvent)(100)
    ''' <summary>
    ''' Maps a file reference number to its first unsent event that is not an old-name rename. A
    ''' later record for the same file can then merge into that event instead of being queued again.
    ''' The map is rebuilt after every send.
    ''' </summary>
    Private m_EventsByFRN As New Dictionary(Of FRN, MonitorEvent)
    ''' <summary>
    ''' FRNs that had an old-name rename inside the temporary sync area, and FRNs that had one under
    ''' a root. The worker clears both sets once it is idle and no such rename has been seen for a
    ''' minute.
    ''' </summary>
    Private m_RenameOldsFromSync As New HashSet(Of FRN)
    Private m_RenameOlds As New HashSet(Of FRN)
    Private m_TimeLastRenameOldsFromSync As DateTime = DateTime.UtcNow

    ''' <summary>
    ''' Set in the constructor to half of the maximum message size after 1024 bytes are held back.
    ''' PassEventsToClients stops adding events before a response reaches it.
    ''' </summary>
    Friend ReadOnly Property MaxBufferSize As Int32

    Friend ReadOnly Property TraceRequestFlags As MELRADEXEnums.LogDetailLevels
        Get
            Return m_TraceRequestFlags
        End Get
    End Property

    Friend Property TraceWasExplicit As Boolean

    Private _m_PauseJob As Boolean
    ''' <summary>
    ''' While paused, journal reads are not restarted after a send. It is set when the client's
    ''' answer is False, on a PauseJournal request, and by CreateExceptionEvent. ReadJournal clears
    ''' it. Every assignment is logged.
    ''' </summary>
    Private Property m_PauseJob As Boolean
        Get
            Return _m_PauseJob
        End Get
        Set(ByVal value As Boolean)
            _m_PauseJob = value
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_PauseJob={0}", value))
        End Set
    End Property

    Private _m_Terminate As Boolean
    ''' <summary>
    ''' Only a real change is logged. Turning it on also sets RequestPending, so a worker blocked in
    ''' WaitAny wakes and sees the flag instead of waiting out its timeout.
    ''' </summary>
    Private Property m_Terminate As Boolean
        Get
            Return _m_Terminate
        End Get
        Set(ByVal value As Boolean)
            If Not value = _m_Terminate Then
                _m_Terminate = value
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_Terminate={0}", value))
                If value Then
                    Me.RequestPending.Set()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns a new list, so callers can enumerate it while roots are added or removed.
    ''' </summary>
    Friend ReadOnly Property RootPaths As List(Of RootPath)
        Get
            Return New List(Of RootPath)(Me.m_RootPaths.Values)
        End Get
    End Property

    Friend ReadOnly Property Terminate As Boolean
        Get
            Return m_Terminate
        End Get
    End Property

    Friend Property JobId As Guid
        Get
            Return m_JobId
        End Get
        Set(value As Guid)
            m_JobId = value
        End Set
    End Property

    Friend ReadOnly Property JobKey As Guid
        Get
            Return m_JobKey
        End Get
    End Property

    Friend Property ComServiceId As Guid
        Get
            Return m_ComServiceId
        End Get
        Set(value As Guid)
            m_ComServiceId = value
        End Set
    End Property

#End Region 'Module and Class level variables

#Region "New, Dispose, ~Job"

    ''' <summary>
    ''' Stops a second Dispose from running. ConnectionLost also checks it so that it does nothing
    ''' after disposal.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim iReturn As Integer
                ' The current log task id is saved and replaced by this job's id so teardown
                ' messages go to the job's log. The Finally block restores it.
                Dim OldLogTaskId As String = MELRADEXMsgManager4.cMELRADEX.LogTaskId
                Try
                    MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_JobDisplayId
                    iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose")

                    ' Termination is flagged first. The setter wakes the worker, which gets ten
                    ' seconds to leave its loop before state it uses is torn down. If it does not
                    ' finish, the wrap trace is dumped and disposal continues anyway.
                    m_Terminate = True
                    If Not (m_Thread.Join(TimeSpan.FromSeconds(10))) Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Worker thread failed to terminate. ", True)
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DumpWrapTrace()
                    End If

                    ' Driver tracing is stopped, and locking is ended further down, only for jobs
                    ' that turned locking on in StartMonitor.
                    If UsesLocking Then LockManager.LockManagerInstance.StopDriverTraceForJob(Me.JobKey)
                    ' Clearing the callback first makes IsConnected False, so nothing more goes to
                    ' the client during teardown.
                    m_EventCallback = Nothing
                    m_Context = Nothing
                    m_RequestQueueItem = Nothing
                    SyncLock m_LockRoots
                        ' StopMonitorOfRoot removes the root it is given from m_RootPaths. Taking
                        ' the first element on each pass therefore drains the dictionary without
                        ' enumerating it while it changes.
                        Do Until m_RootPaths.Count = 0
                            Dim LocalRoot As RootPath = m_RootPaths.Values.ElementAtOrDefault(0)
                            StopMonitorOfRoot(LocalRoot)
                        Loop
                    End SyncLock

                    If UsesLocking Then LockManager.LockManagerInstance.LockingEndJob(Me)
                    m_WaitHandles = Nothing
                    m_WaitJournalIO = Nothing

                    ' The events are disposed only after the join above, so the worker is no
                    ' longer waiting on them when they go away.
                    If Not RequestPending Is Nothing Then
                        RequestPending.Dispose()
                        RequestPending = Nothing
                    End If

                    If Not SendLockStatus Is Nothing Then
                        SendLockStatus.Dispose()
                        SendLockStatus = Nothing
                    End If

                    m_JournalIOs.Clear()
                    m_RequestQueue.Clear()

                Catch ex As Exception
                    MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
                Finally
                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
                    If Len(MELRADEXMsgManager4.cMELRADEX.LogTaskId) > 0 Then
                        MELRADEXMsgManager4.cMELRADEX.LogTaskIdClose()
                    End If
                    ' If the saved id was already this job's, the service-wide id is restored
                    ' instead, so the closed job id is not left in place.
                    If OldLogTaskId = m_JobDisplayId Then
                        MELRADEXMsgManager4.cMELRADEX.LogTaskId = MELRADEXFileJrnl.ServiceLogTaskId
                    Else
                        MELRADEXMsgManager4.cMELRADEX.LogTaskId = OldLogTaskId
                    End If
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Friend Sub Dispose() Implements IDisposable.Dispose
        ' Suppressing finalization is harmless because the class declares no finalizer; all
        ' cleanup runs through Dispose(True).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Sets up logging on the calling thread, records the ids, sizes the event buffer, installs the
    ''' two fixed wait handles, and only then starts the worker thread. A failure is attached to the
    ''' error log and rethrown to the caller.
    ''' </summary>
    Friend Sub New(ByVal JobId As Guid, ByVal JobKey As Guid, ByVal ComServiceId As Guid, ByVal JobDisplayId As String)
        Dim iReturn As Integer
        Try
            m_JobDisplayId = JobDisplayId
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_JobDisplayId
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
            ' Log file prefix: a display id such as "J12" gives "12 Jrnl", an id starting with
            ' "MFT" is used unchanged, and any other id gets " Jrnl" appended.
            ' TraceSetNewTracePath applies the same rule.
            If m_JobDisplayId.StartsWith("J") Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = m_JobDisplayId.Substring(1) & " Jrnl"
            ElseIf m_JobDisplayId.StartsWith("MFT") Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = m_JobDisplayId
            Else
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = m_JobDisplayId & " Jrnl"
            End If
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
            ModuleName &= "[" & JobDisplayId & "]"
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New")
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JobKey={0}, ComServiceId={1}, JobDisplayId={2}, JobId={3}", JobKey, ComServiceId.ToString, JobDisplayId, JobId))

            m_JobKey = JobKey
            m_JobId = JobId
            m_ComServiceId = ComServiceId

            ' Worked example: if MaxMessageSize were 65536, (65536 - 1024) >> 1 gives a budget of
            ' 32256 bytes per response.
            Me.MaxBufferSize = (MELRADEXFileJrnl.clsMELRADEXFileJrnl.MaxMessageSize - 1024) >> 1

            ' The two fixed handles keep indexes 0 and 1 for the life of the job.
            ' StopMonitorOfRoot only compacts from index 2 up.
            ReDim m_WaitHandles(0 To 1)
            m_WaitHandles(0) = RequestPending
            m_WaitHandles(1) = SendLockStatus
            ReDim m_WaitJournalIO(0 To 1)
            m_WaitJournalIO(0) = Nothing
            m_WaitJournalIO(1) = Nothing

            m_Thread = New Thread(AddressOf WorkerThread)
            m_Thread.Start()

        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

#End Region 'New, Dispose, ~Job

#Region "Passing Events and Requests"

    ''' <summary>
    ''' Builds one response that holds the counters plus as many queued events as fit the buffer,
    ''' sends it through the client's callback, and returns the client's answer. The worker reads
    ''' that answer as "keep reading the journal". Before paging, each root may get a checkpoint or
    ''' end-of-journal marker, so the client learns how far each journal has been read even when no
    ''' record matched.
    ''' </summary>
    Private Function PassEventsToClients() As Boolean
        Dim iReturn As Integer

        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PassEventsToClients")

            ' Exit Try still runs the Finally block, so the next progress time moves fifteen
            ' seconds ahead even with no client connected. The function then returns False.
            If Not Me.IsConnected Then Exit Try
            Dim Response As New ResponseMonitorEvents
            Dim CurPathSize As Int32

            For Each Root As RootPath In Me.m_RootPaths.Values
                With Root
                    'Generate Checkpoint Event for Each Root Path
                    If .JobVolJournalIO.JrnlStopUSN > 0 AndAlso .JobVolJournalIO.NextUSN >= .JobVolJournalIO.JrnlStopUSN Then
                        If Not .JobVolJournalIO.JournalEndWasPassed Then
                            Dim NewEvent As MonitorEvent = New MonitorEvent With { _
                                .AccessedBy = "", _
                                .EventTimestamp = Root.JobVolJournalIO.LastEventTimestamp, _
                                .FileAttributes = WinAPIs.FileAttributes.Normal, _
                                .FileName = "$StopJrnl$", _
                                .Flags = MonitorEvent.EventFlags.EndOfJournal, _
                                .FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}, _
                                .NextUSN = Root.JobVolJournalIO.NextUSN, _
                                .RelationId = Root.Request.RelationId, _
                                .RootIndex = Root.Request.RootIndex, _
                                .RuleIndex = 0, _
                                .Subfolder = "\", _
                                .USN = Root.JobVolJournalIO.NextUSN, _
                                .USN_ReasonCode = MELRADEXEnums.USN_ReasonCodes.None, _
                                .VolumeId = Root.Request.VolumeId}
                            .JobVolJournalIO.LastUSNReported = NewEvent.NextUSN
                            Me.m_Events.Enqueue(NewEvent)
                            .JobVolJournalIO.JournalEndWasPassed = True
                            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("--> " & NewEvent.ToString)
                        End If
                    ' Otherwise a checkpoint is queued when the reader has moved past the last
                    ' reported USN. It is also queued when nothing is pending and the position is
                    ' known and unchanged, which gives an idle client a fresh checkpoint. Example:
                    ' NextUSN 5000 against LastUSNReported 4800 queues a checkpoint at 5000 and
                    ' records 5000 as reported.
                    ElseIf .JobVolJournalIO.NextUSN > .JobVolJournalIO.LastUSNReported OrElse (.JobVolJournalIO.NextUSN = .JobVolJournalIO.LastUSNReported AndAlso Me.m_Events.Count = 0 AndAlso Root.JobVolJournalIO.NextUSN <> 0) Then
                        'Generate Checkpoint Event for Each Root Path
                        .JobVolJournalIO.LastUSNReported = .JobVolJournalIO.NextUSN
                        Dim NewEvent As MonitorEvent = New MonitorEvent With { _
                            .AccessedBy = "", _
                            .EventTimestamp = Root.JobVolJournalIO.LastEventTimestamp, _
                            .FileName = "$ckpt$", _
                            .Flags = MonitorEvent.EventFlags.Checkpoint, _
                            .FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}, _
                            .NextUSN = Root.JobVolJournalIO.NextUSN, _
                            .RelationId = Root.Request.RelationId, _
                            .RootIndex = Root.Request.RootIndex, _
                            .RuleIndex = 0, _
                            .Subfolder = "\", _
                            .USN = Root.JobVolJournalIO.NextUSN, _
                            .USN_ReasonCode = CType(&H8000, MELRADEXEnums.USN_ReasonCodes), _
                            .VolumeId = Root.Request.VolumeId}
                        Me.m_Events.Enqueue(NewEvent)
                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("--> " & NewEvent.ToString)
                    End If
                End With
            Next

            With Response
                .JobId = Me.m_JobId
                .ComServiceId = Me.m_ComServiceId
                .NumRecsRead = Me.NumRecsRead
                .NumRecsReturned = Me.m_NumRecsReturned
                ' Clamps the count so that returned never looks larger than read. For example, 10
                ' read and 12 returned is sent as 10 returned.
                If .NumRecsRead - .NumRecsReturned < 0 Then
                    .NumRecsReturned = .NumRecsRead
                End If
                .NumFRNSearchRecords = Me.NumFRNSearchRecords
            End With
            ' The response's own size counts against the budget before any events are added.
            CurPathSize = Response.ClassSize

            If Me.m_Events.Count > 0 Then
                Dim Events As New Queue(Of MonitorEvent)(50)
                ' Peek comes first, so an event that would overflow stays queued for the next
                ' call, and events leave in queue order. Example: a 32256-byte budget, a 200-byte
                ' header and 300-byte events take 106 events (200 + 106*300 = 32000), because the
                ' 107th would reach 32300.
                Do Until Me.m_Events.Count = 0
                    Dim NewEvent As MonitorEvent = Me.m_Events.Peek
                    Dim NewSize As Int32 = NewEvent.ClassSize
                    If CurPathSize + NewSize >= Me.MaxBufferSize Then
                        Exit Do
                    End If
                    NewEvent = Me.m_Events.Dequeue
                    Events.Enqueue(NewEvent)
                    CurPathSize += NewSize
                Loop

                Response.Events = Events.ToArray
                ' Counts only the events placed in this response. Events still in m_Events keep
                ' RequestPending set, so the worker loops and sends another page.
                m_NumRecsReturned += Response.Events.Count
            End If

            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                Dim LastEvent As String = ""
                Dim iLastEvent As Int32
                If Response.Events IsNot Nothing Then
                    iLastEvent = Response.Events.Count
                    LastEvent = String.Format(", First USN=0x{0:x}, Last USN=0x{1:x}", Response.Events(0).USN, Response.Events(UBound(Response.Events)).USN)
                End If
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CallbackMonitorEvents JobId={0}, JobDisplayId={1}, BytesToSend={2:n0}, Events.Count={3:n0}", m_JobId.ToString, m_JobDisplayId, CurPathSize, iLastEvent) & LastEvent)
            End If

            ' The FRN index is rebuilt from what is still unsent, because events already handed
            ' over can no longer take merged reason codes. Old-name renames are left out, and the
            ' first event for each FRN wins.
            m_EventsByFRN.Clear()
            For Each Evt As MonitorEvent In Me.m_Events
                With Evt
                    If (.USN_ReasonCode And MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME) = 0 AndAlso Not Me.m_EventsByFRN.ContainsKey(.FRN) Then
                        Me.m_EventsByFRN.Add(.FRN, Evt)
                    End If
                End With
            Next

            ' Without an operation context, the callback is called directly. With one, the call
            ' runs inside an OperationContextScope so the JobId and machine-name headers travel
            ' with it, and the shared semaphore holds a slot for the whole call.
            If m_Context Is Nothing Then
                PassEventsToClients = Me.m_EventCallback.CallbackMonitorEvents(Response)
            Else
                Try
                    m_CallbackSemaphore.WaitOne()
                    Using New OperationContextScope(Me.m_Context)
                        MELRADEXMsgHeader(Of Guid).Current("JobId") = JobId
                        MELRADEXMsgHeader(Of String).Current("SourceMachine") = MachineName.LocalMachine.ComputerName
                        MELRADEXMsgHeader(Of String).Current("DestMachine") = Me.MachineNameFromURI(Me.m_Context.Channel.LocalAddress.Uri.AbsoluteUri)
                        PassEventsToClients = Me.m_EventCallback.CallbackMonitorEvents(Response)
                    End Using
                Catch ex As Exception
                    Throw
                Finally
                    If m_CallbackSemaphore.Release >= 50 Then
                        MELRADEXMsgManager4.cMELRADEX.MELRADEX_SleepRandom(250, 1000, False)
                    End If
                End Try
            End If
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Need Read Journal={0}, m_Events.Count={1:n0}", PassEventsToClients, Me.m_Events.Count))
        Catch ex As TimeoutException
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(, , True, , , , , , ex)
            Me.ConnectionLost()
        Catch ex As CommunicationException
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(, , True, , , , , , ex)
            Me.ConnectionLost()
        Catch ex As ObjectDisposedException
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(, , True, , , , , , ex)
            Me.ConnectionLost()
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            m_NextProgressResponseNeeded = DateTime.UtcNow.AddSeconds(15)
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Function

    ''' <summary>
    ''' Runs on the service thread that received the request. That is why OperationContext.Current
    ''' and its callback channel are captured here: the worker thread has no context of its own.
    ''' Requests without a context are answered through the bus callback. RequestPending is set
    ''' inside the same lock the worker uses to test the queue.
    ''' </summary>
    Friend Sub QueueRequest(ByVal Request As RequestMonitor)
        MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_JobDisplayId
        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueRequest RequestType={0}, JobId={1}, JobKey={2}, RequestId={3}", Request.RequestType.ToString, Request.JobId.ToString, m_JobKey, Request.RequestId))
        SyncLock Me.m_RequestQueueLock
            Dim QueueItem As New RequestQueueItem
            QueueItem.OpContext = OperationContext.Current
            If QueueItem.OpContext Is Nothing Then
                QueueItem.Callback = RalveTec.MELRADEXJrnlBus.CallbackJrnl
            Else
                QueueItem.Callback = QueueItem.OpContext.GetCallbackChannel(Of IMELRADEXFileJrnlCallback)()
            End If
            QueueItem.Request = Request
            m_RequestQueue.Enqueue(QueueItem)
            Me.RequestPending.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Main loop. Each pass waits for a request, the lock-status signal, a finished journal read or
    ''' a timeout, then handles that reason. It sends events when any are pending or a progress
    ''' response is due, restarts idle readers, drops aborted roots, and processes at most one
    ''' queued request. The Finally block stops every root, disposes the readers and hands the job
    ''' to QueueJobDispose.
    ''' </summary>
    Private Sub WorkerThread()
        Dim iReturn As Integer
        Try
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_JobDisplayId
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".WorkerThread")

            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JobId={0}, ComServiceId={1}, JobDisplayId={2}", m_JobId.ToString, m_ComServiceId.ToString, m_JobDisplayId))

            System.Threading.Thread.CurrentThread.Priority = ThreadPriority.AboveNormal
            m_NextProgressResponseNeeded = DateTime.UtcNow.AddSeconds(3)

            Do Until Me.m_Terminate
                Dim WaitIndex As Integer
                Dim WaitTime As Integer
                Dim WaitTime2 As TimeSpan

                ' The wait lasts until the next progress response is due, with a floor of 2 s. A
                ' busy reader that has not finished its minimum block cuts it to 2 s, and a lost
                ' client sets 30 s. Example: progress due in 9.5 s gives 9500 ms, and progress
                ' overdue gives a negative span that is raised to 2000.
                WaitTime2 = Me.m_NextProgressResponseNeeded - Date.UtcNow
                WaitTime = CType(WaitTime2.TotalMilliseconds, Int32)
                If WaitTime < 2000 Then WaitTime = 2000
                If Me.IsConnected Then
                    For Each JobVolumeJrnl As JournalIO In Me.m_JournalIOs.Values
                        If JobVolumeJrnl.IOBusy AndAlso Not (JobVolumeJrnl.MinBlockRead) Then
                            WaitTime = 2000
                            Exit For
                        End If
                    Next
                Else
                    WaitTime = 30000
                End If

                ' LockingTestClose can shorten WaitTime, which it takes ByRef, so the loop wakes
                ' in time for the next scheduled lock test.
                LockingTestClose(WaitTime)
                ' WaitAny returns the index of the signalled handle, or WaitHandle.WaitTimeout
                ' (258) when the time runs out. The Select below branches on exactly these values.
                WaitIndex = WaitHandle.WaitAny(Me.m_WaitHandles, WaitTime)

                ' Checked right after the wait because Dispose, AbortJob or ConnectionLost may
                ' have set it while the thread was blocked.
                If Me.m_Terminate Then Exit Do
                If Not Me.m_TraceRequest Is Nothing Then ProcessTraceRequest()
                ' A LockException set through the property becomes exception events for every root
                ' of every reader, which also pauses the job. It is then cleared so it is reported
                ' only once.
                If Not LockException Is Nothing Then
                    For Each JobVolumeJrnl As JournalIO In Me.m_JournalIOs.Values
                        CreateExceptionEvent(LockException, JobVolumeJrnl.Roots)
                    Next
                    LockException = Nothing
                End If

                Try
                    ' Cleared before handling so the outer Catch can tell whether a request was
                    ' being processed when a failure reached it.
                    m_RequestQueueItem = Nothing
                    Select Case WaitIndex
                        Case 0  'Do nothing, continue to process the request
                        Case 1
                            ' The signal is reset before the send, so a new signal that arrives
                            ' during the send is not lost.
                            Me.SendLockStatus.Reset()
                            If Me.IsConnected Then
                                If LockManager.LockManagerInstance.SendLockList(Me) Is Nothing Then
                                    'The CallbackLockList method failed, Me.ConnectionLost has already been executed and this job is terminating.
                                End If
                            End If
                        ' Timeout: any reader that is still busy without its minimum block read
                        ' gets ReadJournalBegin again with True, the same flag passed as
                        ' MinBlockRead further down.
                        Case 258
                            If Me.IsConnected Then
                                For Each JobVolumeJrnl As JournalIO In Me.m_JournalIOs.Values
                                    If JobVolumeJrnl.IOBusy AndAlso Not (JobVolumeJrnl.MinBlockRead) Then
                                        Dim iiLockException As MELRADEXException = JobVolumeJrnl.Volume.ReadJournalBegin(JobVolumeJrnl, True)
                                        If iiLockException IsNot Nothing Then CreateExceptionEvent(iiLockException, JobVolumeJrnl.Roots)
                                    End If
                                Next
                            End If
                        Case Else
                            ' An index of 2 or more is a finished journal read, and
                            ' m_WaitJournalIO at the same index gives its reader. ReadJournalEnd
                            ' collects the result, and the next read starts at once unless the job
                            ' is paused or ending.
                            Dim JobVolJrnl As JournalIO = Me.m_WaitJournalIO(WaitIndex)
                            JobVolJrnl.Volume.ReadJournalEnd(JobVolJrnl)

                            If Not Me.m_PauseJob AndAlso Not (Me.m_Terminate) Then
                                Dim iiLockException As MELRADEXException = JobVolJrnl.Volume.ReadJournalBegin(JobVolJrnl, False)
                                If iiLockException IsNot Nothing Then CreateExceptionEvent(iiLockException, JobVolJrnl.Roots)
                            End If
                    End Select

                    ' A send happens when events are waiting or the progress time has passed, so a
                    ' connected client hears from the job about every fifteen seconds even when
                    ' nothing changes.
                    If (m_Events.Count > 0 OrElse DateTime.Compare(DateTime.UtcNow, m_NextProgressResponseNeeded) >= 0) Then
                        If Not Me.m_Terminate Then
                            If Me.IsConnected Then

                                ' WaitOne(0) tests the lock signal without blocking, so a pending
                                ' lock list goes out before the events.
                                If Me.SendLockStatus.WaitOne(0) Then
                                    Me.SendLockStatus.Reset()
                                    If Me.IsConnected Then LockManager.LockManagerInstance.SendLockList(Me)
                                End If

                                ' The client's answer controls pausing: False stops new reads
                                ' until a ReadJournal request. Leftover events set RequestPending,
                                ' so the next wait returns at once and another page goes out.
                                Me.m_PauseJob = Not (Me.PassEventsToClients)
                                If Me.m_Events.Count > 0 Then
                                    Me.RequestPending.Set()
                                End If

                                If Not Me.m_PauseJob AndAlso Not (Me.m_Terminate) Then
                                    ' Idle readers with a known position are restarted. A reader
                                    ' whose NextUSN is 0 waits for a ReadJournal request to give
                                    ' it a start.
                                    For Each JobVolumeJrnl As JournalIO In Me.m_JournalIOs.Values
                                        If Not JobVolumeJrnl.IOBusy Then
                                            If Not JobVolumeJrnl.NextUSN = 0 Then
                                                Dim iiLockException As MELRADEXException = JobVolumeJrnl.Volume.ReadJournalBegin(JobVolumeJrnl, JobVolumeJrnl.MinBlockRead)
                                                If iiLockException IsNot Nothing Then CreateExceptionEvent(iiLockException, JobVolumeJrnl.Roots)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A failure in this part of the pass is logged and treated as a lost
                    ' connection, and the loop carries on.
                    MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
                    Me.ConnectionLost()
                End Try

                ' A copied list is enumerated because StopMonitorOfRoot removes entries from
                ' m_RootPaths.
                Dim RemoveRoots As IEnumerable(Of RootPath) = (From r As RootPath In Me.m_RootPaths.Values Select r).ToList
                For Each Root As RootPath In RemoveRoots
                    If Root.JobVolJournalIO.AbortPath Then Me.StopMonitorOfRoot(Root)
                Next Root

                ' The terminate check, the empty-queue test and the RequestPending reset happen
                ' under the lock that QueueRequest also takes. A request is therefore either
                ' already queued, or its Set comes after this Reset and is not lost.
                SyncLock Me.m_RequestQueueLock
                    If Me.m_Terminate Then Exit Do
                    If Me.m_RequestQueue.Count = 0 Then
                        If Me.m_Events.Count = 0 Then
                            Me.RequestPending.Reset()
                            ' Rename tracking is dropped only when the job is idle and the last
                            ' old-name rename was recorded more than a minute ago.
                            If DateTime.Compare(Me.m_TimeLastRenameOldsFromSync, DateTime.UtcNow.AddMinutes(-1)) < 0 Then
                                Me.m_RenameOldsFromSync.Clear()
                                Me.m_RenameOlds.Clear()
                            End If
                        End If
                    Else
                        Me.m_RequestQueueItem = Me.m_RequestQueue.Dequeue
                    End If
                End SyncLock
                ' ProcessRequest runs outside the queue lock, so service threads can keep queueing
                ' while a request is handled.
                If Not Me.m_RequestQueueItem Is Nothing Then Me.ProcessRequest()

                If Me.m_Terminate Then Exit Do
            Loop
        Catch ex As Exception
            ' An unexpected failure ends the loop. An error response goes to the requester, or
            ' with request type 0 when no request was current.
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
            Dim Response As New ResponseToRequest
            If Me.m_RequestQueueItem Is Nothing Then
                Response.RequestType = CType(0, RequestMonitor.RequestTypes)  'ResponseToInvalidRequest
            Else
                Response.RequestType = Me.m_RequestQueueItem.Request.RequestType
                Response.RequestId = Me.m_RequestQueueItem.Request.RequestId
                Response.ComServiceId = Me.m_RequestQueueItem.Request.ComServiceId
            End If
            Response.ExData = New MELRADEXExceptionData(ex)
            Me.SendResponseToRequest(Response)
        Finally
            ' Runs on every way out. Roots are stopped with their errors ignored, driver tracing
            ' is stopped, the readers are disposed, and the job is queued for disposal by its
            ' owner.
            Try
                Do Until m_RootPaths.Count = 0
                    Dim LocalRoot As RootPath = m_RootPaths.Values.ElementAtOrDefault(0)
                    Me.StopMonitorOfRoot(LocalRoot)
                Loop
            Catch ex As Exception

            End Try

            If UsesLocking Then LockManager.LockManagerInstance.StopDriverTraceForJob(Me.JobKey)
            For Each JobVolumeJrnl As JournalIO In Me.m_JournalIOs.Values
                JobVolumeJrnl.Dispose()
            Next
            MELRADEXFileJrnl.clsMELRADEXFileJrnl.QueueJobDispose(Me)
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
            If Len(MELRADEXMsgManager4.cMELRADEX.LogTaskId) > 0 Then
                MELRADEXMsgManager4.cMELRADEX.LogTaskIdClose()
            End If
            MELRADEXMsgManager4.cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Pauses the job and queues one "$Exception$" event per root given, carrying the exception
    ''' data and its error number in RuleIndex. A not-ready error keeps the default flags. A deleted
    ''' journal entry is flagged as journal overflow plus driver error, and any other error gets the
    ''' fixed flag mask plus driver error.
    ''' </summary>
    Private Sub CreateExceptionEvent(ByVal MELRADEXEx As MELRADEXException, ByVal Roots As List(Of RootPath))
        Me.m_PauseJob = True
        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("CreateExceptionEvent: " & MELRADEXEx.ToString)
        For Each LocalRoot As RootPath In Roots
            Dim ExceptionEvent As New MonitorEvent
            With ExceptionEvent
                .AccessedBy = ""
                .EventTimestamp = New Date(1900, 1, 1).ToFileTime
                .FileAttributes = WinAPIs.FileAttributes.Normal
                .FileName = "$Exception$"
                .MELRADEXEx = New MELRADEXExceptionData(MELRADEXEx)
                ' Math.Abs is used because error numbers can be stored negated, as in the
                ' exception StartMonitor raises.
                Select Case Math.Abs(MELRADEXEx.ErrNumber)
                    Case WinAPIs.APIErrors.ERROR_NOT_READY
                        'Do Nothing
                    Case WinAPIs.APIErrors.ERROR_JOURNAL_ENTRY_DELETED
                        .Flags = MonitorEvent.EventFlags.JrnlOverflow
                        .Flags = .Flags Or MonitorEvent.EventFlags.JrnlError_Driver
                    Case Else
                        .Flags = CType(&HF00000, MonitorEvent.EventFlags)
                        .Flags = .Flags Or MonitorEvent.EventFlags.JrnlError_Driver
                End Select

                .FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                .NextUSN = LocalRoot.JobVolJournalIO.NextUSN
                .RelationId = LocalRoot.Request.RelationId
                .RootIndex = LocalRoot.Request.RootIndex
                .RuleIndex = MELRADEXEx.ErrNumber
                .Subfolder = "\"
                .USN = LocalRoot.JobVolJournalIO.NextUSN
                .USN_ReasonCode = MELRADEXEnums.USN_ReasonCodes.None
                .VolumeId = LocalRoot.Request.VolumeId
            End With
            Me.m_Events.Enqueue(ExceptionEvent)
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("--> " & ExceptionEvent.ToString)
        Next
    End Sub

    ''' <summary>
    ''' Handles m_RequestQueueItem. It adopts the request's ids and client version, switches the
    ''' callback to the requester, dispatches on the request type, and usually answers through
    ''' SendResponseToRequest. Errors become exception data in the reply, while a FaultException
    ''' from the channel is treated as a lost connection.
    ''' </summary>
    Private Sub ProcessRequest()
        Dim iReturn As Integer
        Dim Response As New ResponseToRequest
        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessRequest")
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(m_RequestQueueItem.Request.ToString)

            With m_RequestQueueItem.Request
                Me.JobId = .JobId
                Me.ClientVersion = .ClientVersion
                Me.ComServiceId = .ComServiceId

                Response.ComServiceId = .ComServiceId
                Response.RequestId = .RequestId
                Response.JobId = .JobId
                Response.RelationId = .RelationId
                Response.RequestType = .RequestType
                Response.RootIndex = .RootIndex
                Response.VolumeId = .VolumeId
            End With

            ' A callback of Nothing means this is the first request since start or since
            ' ConnectionLost. Full lock lists are therefore requested in both directions, and the
            ' lock signal is set for the next pass.
            If Me.m_EventCallback Is Nothing Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("New connection established. ")
                Me.SendFullLockList = True
                Me.RequestFullLockListFromJob = True
                Me.SendLockStatus.Set()
            End If
            Me.m_EventCallback = m_RequestQueueItem.Callback
            Me.m_Context = m_RequestQueueItem.OpContext

            Select Case m_RequestQueueItem.Request.RequestType
                Case RequestMonitor.RequestTypes.StartMonitor
                    StartMonitor()
                    SendResponseToRequest(Response)
                Case RequestMonitor.RequestTypes.StopMonitor
                    StopMonitor()
                    SendResponseToRequest(Response)
                Case RequestMonitor.RequestTypes.ReadJournal
                    Response.ExData = ReadJournal()
                    SendResponseToRequest(Response)
                ' QueryJournal sends its own typed reply, and PauseJournal sends no reply.
                Case RequestMonitor.RequestTypes.QueryJournal
                    QueryJournal()
                Case RequestMonitor.RequestTypes.PauseJournal
                    m_PauseJob = True
                Case RequestMonitor.RequestTypes.ResizeJournal
                    ResizeJournal()
                    Me.SendResponseToRequest(Response)
                Case RequestMonitor.RequestTypes.JobEnd
                    JobEnd()
                    Me.SendResponseToRequest(Response)
                Case RequestMonitor.RequestTypes.JobAbort
                    ' The reply is sent before termination is flagged, while the requester's
                    ' callback is still in place.
                    Me.SendResponseToRequest(Response)
                    Me.m_Terminate = True
                Case Else
                    Throw New ApplicationException("Unrecognized Request=" & CInt(m_RequestQueueItem.Request.RequestType))
            End Select

        Catch ex As MELRADEXException
            Response.ExData = New MELRADEXExceptionData(ex)
            SendResponseToRequest(Response)
        Catch ex As ServiceModel.FaultException
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
            Me.ConnectionLost()
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
            Response.ExData = New MELRADEXExceptionData(ex)
            SendResponseToRequest(Response)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    ''' <summary>
    ''' Replies to the request in m_RequestQueueItem and does nothing when no request is current.
    ''' Exception data of high severity dumps the wrap trace when logging is active but no log file
    ''' is open. Clients at or above the two-way version get the reply-expecting call.
    ''' </summary>
    Friend Sub SendResponseToRequest(ByVal Response As ResponseToRequest)
        If Not m_RequestQueueItem Is Nothing Then
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("CallbackResponse: " & Response.ToString)
            If Not (Response.ExData Is Nothing) AndAlso Response.ExData.EventSeverity >= MELRADEXCommon.EventSeverity.SendLogToServer Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive _
                        AndAlso Not MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsOpen Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DumpWrapTrace()
                End If
            End If
            Try
                If m_RequestQueueItem.OpContext Is Nothing Then
                    m_RequestQueueItem.Callback.CallbackResponse(Response)
                Else
                    Using New OperationContextScope(m_RequestQueueItem.OpContext)
                        MELRADEXMsgHeader(Of Guid).Current("JobId") = JobId
                        MELRADEXMsgHeader(Of String).Current("SourceMachine") = MachineName.LocalMachine.ComputerNameUpper
                        MELRADEXMsgHeader(Of String).Current("DestMachine") = Me.MachineNameFromURI(m_RequestQueueItem.OpContext.Channel.LocalAddress.Uri.AbsoluteUri)
                        If Me.ClientSupportsTwoWayCallbacks Then
                            m_RequestQueueItem.Callback.CallbackResponseWithReply(Response)
                        Else
                            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Sending one-way CallbackLockList")
                            m_RequestQueueItem.Callback.CallbackResponse(Response)
                        End If
                    End Using
                End If
            Catch ex As ServiceModel.FaultException
                MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
                Me.ConnectionLost()
            Catch ex As Exception
                MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
                Me.AbortJob()
            End Try
        End If
    End Sub

#End Region 'Passing Events and Requests

#Region "Start/Stop Monitor"

    ''' <summary>
    ''' Adds the requested root. It may first drop roots of other job ids, then checks that the path
    ''' opens, and reuses or creates the RootPath. It binds the root to its volume and to the shared
    ''' reader for that volume, registering the wait handle of any new reader, and turns on locking
    ''' for new kernel-mode roots. Any failure aborts the job and is rethrown.
    ''' </summary>
    Friend Sub StartMonitor()
        Dim iReturn As Integer
        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StartMonitor")

            With Me.m_RequestQueueItem.Request
                If (CInt(.Flags) And CInt(RequestMonitor.RequestFlags.MoveOtherRoots)) <> 0 Then
                    ' The walk runs backwards because StopMonitorOfRoot removes entries, which
                    ' would move later indexes under a forward walk.
                    For RootIndex As Int32 = Me.m_RootPaths.Count - 1 To 0 Step -1
                        If Not (.JobId = Me.m_RootPaths.Values(RootIndex).JobId) Then Me.StopMonitorOfRoot(Me.m_RootPaths.Values(RootIndex))
                    Next
                End If

                Dim FullPath As New MELRADEXPathInfo(MELRADEXMsgManager4.cMELRADEX.MELRADEX_NoBackslashAtEnd(.RootPath), False, False, 0, False, 0, "")

                'Verify we can access the File/Folder being monitored.
                Dim NewMonitor As SafeFileHandle = Nothing
                ' Backup semantics allows folders as well as files to be opened. The handle is
                ' closed at once because only the open itself is being tested. On failure the
                ' Win32 error is made negative, so 5 is raised as -5.
                NewMonitor = WinAPIs.CreateFile(FullPath.InternalPath,
                    MELRADEXEnums.AccessFlags.GENERIC_READ,
                    MELRADEXEnums.ShareFlags.FILE_SHARE_READWRITE,
                    System.IntPtr.Zero,
                    MELRADEXEnums.CreationFlags.OPEN_EXISTING,
                    WinAPIs.FileAttributes.BackupSemantics,
                    Nothing)
                If NewMonitor Is Nothing OrElse NewMonitor.IsInvalid Then
                    Dim ErrorNumber As Int32 = Marshal.GetLastWin32Error
                    Throw New MELRADEXException(MELRADEXMsgManager4.cMELRADEX, , If((ErrorNumber < 0), ErrorNumber, 0 - ErrorNumber), MELRADEXMsgManager4.MELRADEX_Msg(4899) & MELRADEXMsgManager4.MELRADEX_Msg(4887) & .RootPath, MELRADEXCommon.EventSeverity.SendLogToServer)
                End If
                NewMonitor.Close()
                NewMonitor.Dispose()
                NewMonitor = Nothing

                'Get/add the root class
                Dim NewPath As Boolean = False
                Dim NewRoot As RootPath = Nothing
                If Not Me.m_RootPaths.TryGetValue(.RootKey, NewRoot) Then
                    NewRoot = New RootPath(m_RequestQueueItem.Request, Me)
                    NewPath = True
                End If
                NewRoot.JobId = .JobId

                ' The volume is looked up by the first character of the root path, so the path
                ' must start with a drive letter.
                Dim DriveLetter As String = m_RequestQueueItem.Request.RootPath.Substring(0, 1).ToUpperInvariant
                NewRoot.RootVolume = MELRADEXFileJrnl.clsMELRADEXFileJrnl(DriveLetter)
                If (.Flags And RequestMonitor.RequestFlags.MonitorFRNs) <> 0 Then
                    NewRoot.RootVolume.FRNScanMinutes = 20
                End If

                Dim JrnlInfo As ResponseQueryJournal = Nothing
                ' The journal is queried only when needed. With no start journal id, the current
                ' id is filled in. With MoveJournal, the current end becomes the stop USN set
                ' below.
                If m_RequestQueueItem.Request.StartJournalId = 0 OrElse (.Flags And RequestMonitor.RequestFlags.MoveJournal) <> 0 Then
                    JrnlInfo = NewRoot.RootVolume.QueryJournal(Nothing)
                    If m_RequestQueueItem.Request.StartJournalId = 0 Then
                        m_RequestQueueItem.Request.StartJournalId = JrnlInfo.JournalId
                    End If
                End If

                ' Keys follow the job key|drive letter scheme of m_JournalIOs. A new reader and
                ' its handle go in at the same new index of both wait arrays. Example: with one
                ' reader the arrays have length 3, and a second volume grows them to 4, with its
                ' handle at index 3.
                Dim jrnlkey As String = m_RequestQueueItem.Request.JobKey.ToString & "|" & NewRoot.RootVolume.DriveLetter
                If Not Me.m_JournalIOs.TryGetValue(jrnlkey, NewRoot.JobVolJournalIO) Then
                    NewRoot.JobVolJournalIO = New JournalIO(Me, NewRoot.RootVolume, m_RequestQueueItem.Request.StartJournalId, False)
                    Me.m_JournalIOs.Add(jrnlkey, NewRoot.JobVolJournalIO)
                    ReDim Preserve Me.m_WaitHandles(0 To (UBound(m_WaitHandles) + 1))
                    Me.m_WaitHandles(UBound(m_WaitHandles)) = NewRoot.JobVolJournalIO.OverlapWaitHandle
                    ReDim Preserve Me.m_WaitJournalIO(0 To (UBound(m_WaitJournalIO) + 1))
                    Me.m_WaitJournalIO(UBound(m_WaitJournalIO)) = NewRoot.JobVolJournalIO
                End If
                If Not NewRoot.JobVolJournalIO.Roots.Contains(NewRoot) Then NewRoot.JobVolJournalIO.Roots.Add(NewRoot)
                ' The stop USN is the journal end at this moment, so the reader queues one
                ' end-of-journal marker when it gets that far.
                If (.Flags And RequestMonitor.RequestFlags.MoveJournal) <> 0 Then
                    NewRoot.JobVolJournalIO.JrnlStopUSN = JrnlInfo.USNCurrentEnd
                    NewRoot.JobVolJournalIO.JournalEndWasPassed = False
                End If
                SyncLock Me.m_LockRoots
                    If Not Me.m_RootPaths.ContainsKey(.RootKey) Then Me.m_RootPaths.Add(.RootKey, NewRoot)
                End SyncLock

                ' Locking is set up only for a root that was not present before, so a repeated
                ' StartMonitor for the same key does not set it up twice.
                If NewPath AndAlso (NewRoot.Request.Flags And RequestMonitor.RequestFlags.KernelMode) <> 0 Then
                    LockManager.LockManagerInstance.InitializeLockingVolume(Me, NewRoot.RootVolume)
                    LockManager.LockManagerInstance.LockingStartRoot(NewRoot, Me.m_UNCLockingInitialized)
                    Me.UsesLocking = True

                    NewRoot.RootVolume.UsesLocking = True
                    Me.ReturnLocks = Not ((NewRoot.Request.Flags And RequestMonitor.RequestFlags.DoNotReturnLocks) <> 0)
                End If
            End With
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
            Me.AbortJob()
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the root named by the current request. A root that is not being monitored is raised as
    ''' an error of SendLogToServer severity.
    ''' </summary>
    Friend Sub StopMonitor()
        Dim iReturn As Integer
        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StopMonitor")

            With Me.m_RequestQueueItem.Request

                'Get/add the root class
                Dim OldRoot As RootPath = Nothing
                If Not Me.m_RootPaths.TryGetValue(.RootKey, OldRoot) Then
                    Throw New MELRADEXException(MELRADEXMsgManager4.cMELRADEX, , , "Root Path is not being monitored. " &
                        String.Format("Relation Id={0}, Path={1}, VolumeId={2}", .RelationId, .RootPath, MELRADEXEnums.DisplayKeyWithHubId(.VolumeId)),
                        MELRADEXCommon.EventSeverity.SendLogToServer)
                End If

                Me.StopMonitorOfRoot(OldRoot)
            End With
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches a root. It unregisters the root's locks and removes the root from its reader. When
    ''' the reader has no roots left, the reader and its wait slot are removed and the reader is
    ''' disposed. The root then leaves m_RootPaths and is disposed.
    ''' </summary>
    Private Sub StopMonitorOfRoot(ByVal Root As RootPath)
        Dim iReturn As Integer
        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StopMonitorOfRoot")
            If Not Root.JobVolJournalIO Is Nothing Then
                If UsesLocking Then LockManager.LockManagerInstance.LockingStopRoot(Root)
                Root.JobVolJournalIO.Roots.Remove(Root)
                If Root.JobVolJournalIO.Roots.Count = 0 Then
                    Dim jrnlkey As String = m_JobKey.ToString & "|" & Root.RootVolume.DriveLetter
                    Me.m_JournalIOs.Remove(jrnlkey)

                    Dim WaitIndex As Int32
                    ' The search starts at 2 because 0 and 1 hold the fixed signals. Removing
                    ' index i shifts every later handle and reader down by one in both arrays,
                    ' which keeps them aligned. Example: [RequestPending, SendLockStatus, A, B, C]
                    ' without A becomes [RequestPending, SendLockStatus, B, C].
                    For WaitIndex = 2 To UBound(Me.m_WaitHandles)
                        If Me.m_WaitHandles(WaitIndex) Is Root.JobVolJournalIO.OverlapWaitHandle Then
                            For Idx As Int32 = WaitIndex To UBound(m_WaitHandles) - 1
                                m_WaitHandles(Idx) = m_WaitHandles(Idx + 1)
                                m_WaitJournalIO(Idx) = m_WaitJournalIO(Idx + 1)
                            Next
                            ReDim Preserve m_WaitHandles(0 To UBound(m_WaitHandles) - 1)
                            ReDim Preserve m_WaitJournalIO(0 To UBound(m_WaitJournalIO) - 1)
                            Exit For
                        End If
                    Next
                    Root.JobVolJournalIO.Dispose()
                    Root.JobVolJournalIO = Nothing
                End If
            End If

            SyncLock Me.m_LockRoots
                If Me.m_RootPaths.ContainsKey(Root.Request.RootKey) Then Me.m_RootPaths.Remove(Root.Request.RootKey)
            End SyncLock

            Root.Dispose()
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

#End Region 'Start/Stop Monitor

#Region "Read Journal, Query Journal, Pause Journal, Resize"

    Friend ReadOnly Property JobDisplayId As String
        Get
            Return m_JobDisplayId
        End Get
    End Property

    Friend Property ExpectedLockListBlockNumber As Int64
        Get
            Return _ExpectedLockListBlockNumber
        End Get
        Set(value As Int64)
            _ExpectedLockListBlockNumber = value
        End Set
    End Property

    Friend Property LockListQueue As SortedList(Of Int64, LockList)
        Get
            Return _LockListQueue
        End Get
        Set(value As SortedList(Of Int64, LockList))
            _LockListQueue = value
        End Set
    End Property

    ''' <summary>
    ''' Asks the volume for its journal information, stamps the request's ids on the reply, keeps a
    ''' clone in LastQueryJournal, and sends the reply. A reply with exception data of high severity
    ''' is also written to the log.
    ''' </summary>
    Private Sub QueryJournal()
        Dim iReturn As Integer
        Dim Response As ResponseQueryJournal = Nothing
        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".QueryJournal")

            With Me.m_RequestQueueItem.Request
                Dim DriveLetter As String = .RootPath.Substring(0, 1).ToUpperInvariant
                Response = MELRADEXFileJrnl.clsMELRADEXFileJrnl(DriveLetter).QueryJournal(.Flags)
                Response.JobId = .JobId
                Response.ComServiceId = .ComServiceId
                Response.RelationId = .RelationId
                Response.RootIndex = .RootIndex
                Response.RequestId = .RequestId
                Response.VolumeId = .VolumeId
            End With

            Me.LastQueryJournal = Response.Clone

            SendQueryJournal(Response)
        Catch ex As Exception
            ' If the failure came before the volume answered, a response carrying only the
            ' request's ids is built so the error can be attached to it, and sent as the reply.
            Dim VolumeAnswered As Boolean = Response IsNot Nothing
            If Response Is Nothing Then
                Response = New ResponseQueryJournal
                With Me.m_RequestQueueItem.Request
                    Response.JobId = .JobId
                    Response.ComServiceId = .ComServiceId
                    Response.RelationId = .RelationId
                    Response.RootIndex = .RootIndex
                    Response.RequestId = .RequestId
                    Response.VolumeId = .VolumeId
                End With
            End If
            Response.ExData = New MELRADEXExceptionData(ex)
            If Not VolumeAnswered Then SendQueryJournal(Response)
        Finally
            If Not Response.ExData Is Nothing AndAlso Response.ExData.EventSeverity >= MELRADEXCommon.EventSeverity.SendLogToServer Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(Response.ToString)
                    If Not MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsOpen Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DumpWrapTrace()
                    End If
                End If
            End If
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    ''' <summary>
    ''' Works like SendResponseToRequest: a direct call when there is no context, otherwise message
    ''' headers inside a scope and the reply-expecting call for new enough clients.
    ''' </summary>
    Private Sub SendQueryJournal(ByVal Response As ResponseQueryJournal)
        If m_RequestQueueItem.OpContext Is Nothing Then
            Me.m_RequestQueueItem.Callback.CallbackQueryJournal(Response)
        Else
            Using New OperationContextScope(m_RequestQueueItem.OpContext)
                MELRADEXMsgHeader(Of Guid).Current("JobId") = JobId
                MELRADEXMsgHeader(Of String).Current("SourceMachine") = MachineName.LocalMachine.ComputerNameUpper
                MELRADEXMsgHeader(Of String).Current("DestMachine") = Me.MachineNameFromURI(m_RequestQueueItem.OpContext.Channel.LocalAddress.Uri.AbsoluteUri)
                If Me.ClientSupportsTwoWayCallbacks Then
                    m_RequestQueueItem.Callback.CallbackQueryJournalWithReply(Response)
                Else
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Sending one-way CallbackQueryJournal")
                    m_RequestQueueItem.Callback.CallbackQueryJournal(Response)
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Repositions and restarts a root's reader at the client's request. It returns exception data
    ''' for the reply instead of throwing. A nonzero StartUSN moves the reader. A nonzero StopUSN
    ''' that differs from the current one sets a new stop point and re-arms the end-of-journal
    ''' marker. The pause is lifted before the read starts.
    ''' </summary>
    Private Function ReadJournal() As MELRADEXExceptionData
        Dim iReturn As Integer
        Dim ExData As MELRADEXExceptionData = Nothing
        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReadJournal")

            Dim LocalRoot As RootPath = Nothing
            If Not Me.m_RootPaths.TryGetValue(Me.m_RequestQueueItem.Request.RootKey, LocalRoot) Then
                Throw New MELRADEXException(MELRADEXMsgManager4.cMELRADEX, , , MELRADEXMsgManager4.MELRADEX_Msg(4900) & MELRADEXMsgManager4.MELRADEX_Msg(3335) & Me.m_RequestQueueItem.Request.RootPath, MELRADEXCommon.EventSeverity.SendLogToServer)
            End If
            If LocalRoot.RootVolume Is Nothing Then
                Throw New MELRADEXException(MELRADEXMsgManager4.cMELRADEX, , , "Failed to find volume class. Root Path=" & Me.m_RequestQueueItem.Request.RootPath, MELRADEXCommon.EventSeverity.SendLogToServer)
            End If

            With m_RequestQueueItem.Request
                If m_RequestQueueItem.Request.StartUSN <> 0 Then
                    LocalRoot.JobVolJournalIO.NextUSN = .StartUSN
                End If
                If m_RequestQueueItem.Request.StopUSN <> 0 AndAlso LocalRoot.JobVolJournalIO.JrnlStopUSN <> .StopUSN Then
                    LocalRoot.JobVolJournalIO.JrnlStopUSN = .StopUSN
                    LocalRoot.JobVolJournalIO.JournalEndWasPassed = False
                End If
            End With

            Me.m_PauseJob = False

            Dim LockException As MELRADEXException = LocalRoot.RootVolume.ReadJournalBegin(LocalRoot.JobVolJournalIO, False)
            If Not LockException Is Nothing Then ExData = New MELRADEXExceptionData(LockException)
        Catch ex As MELRADEXException
            ExData = New MELRADEXExceptionData(ex)
        Catch ex As Exception
            Dim MELRADEXEx As New MELRADEXException(MELRADEXMsgManager4.cMELRADEX, True, ex, , , MELRADEXCommon.EventSeverity.SendLogToServer)
            ExData = New MELRADEXExceptionData(ex)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
        Return ExData
    End Function

    ''' <summary>
    ''' Called with one journal record of a volume and tested against each root on that volume. For
    ''' each root it queues at most one event, or merges the record into an unsent event for the
    ''' same file. Filtering covers the start USN, temporary sync names, locks, requested reason
    ''' codes and the root's rules. With journal tracing on, the reason for a skip is logged once
    ''' per record.
    ''' </summary>
    Friend Sub ProcessUSN(ByVal MonEvent As MonitorEvent, ByVal Volume As Volume)
        Dim SkipEvent As Boolean
        Dim EventSaved As Boolean
        Dim SkipReason As String = ""
        ' Such a record is not filtered. GenerateScan turns it into a whole-root folder check for
        ' every root.
        If MonEvent.Subfolder = "*" Then
            'An "Action too large" error happened on this volume
            Me.GenerateScan(MonEvent, Volume)
            Exit Sub
        End If
        Dim uSubfolder As String = MonEvent.Subfolder.ToUpperInvariant
        ' Records with neither the hidden nor the system bit get the Normal bit added, so later
        ' tests see a plain file or folder as Normal.
        If (MonEvent.FileAttributes And (WinAPIs.FileAttributes.Hidden Or WinAPIs.FileAttributes.System)) = 0 Then MonEvent.FileAttributes = MonEvent.FileAttributes Or WinAPIs.FileAttributes.Normal

        For Each LocalRoot As RootPath In Me.m_RootPaths.Values
            With LocalRoot
                If .RootVolume Is Volume Then
                    ' A record at or past the stop USN produces this root's end marker once and is
                    ' not reported any other way.
                    If .JobVolJournalIO.JrnlStopUSN > 0 AndAlso MonEvent.USN >= .JobVolJournalIO.JrnlStopUSN Then
                        If Not .JobVolJournalIO.JournalEndWasPassed Then
                            Dim NewEvent As MonitorEvent = MonEvent.Clone(.Request.RelationId, .Request.RootIndex, "\")
                            NewEvent.VolumeId = .Request.VolumeId
                            NewEvent.Flags = MonitorEvent.EventFlags.EndOfJournal
                            NewEvent.FileName = "$StopJrnl$"
                            NewEvent.FileAttributes = WinAPIs.FileAttributes.Normal
                            NewEvent.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                            NewEvent.USN_ReasonCode = MELRADEXEnums.USN_ReasonCodes.None
                            .JobVolJournalIO.LastUSNReported = MonEvent.NextUSN
                            Me.m_Events.Enqueue(NewEvent)
                            EventSaved = True
                            .JobVolJournalIO.JournalEndWasPassed = True
                            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("--> " & NewEvent.ToString)
                        End If
                    ElseIf MonEvent.USN < .Request.StartUSN Then
                        SkipReason = "Prior to StartUSN. "
                    ElseIf uSubfolder.StartsWith(.RootPathUpper) Then
                        ' Files in the temporary sync folder, or with the temporary name prefix,
                        ' are not reported. An old-name rename among them is remembered by FRN so
                        ' that the matching new-name record can later be reported as a change.
                        If uSubfolder.Contains("\~~SURESYNC.TMP\") OrElse MonEvent.FileName.ToUpperInvariant.StartsWith("~~SURESYNC") Then
                            If (CInt(MonEvent.USN_ReasonCode) And CInt(MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME)) <> 0 Then 'old name
                                m_RenameOldsFromSync.Add(New FRN With {.FRN1 = MonEvent.FRN.FRN1, .FRN2 = MonEvent.FRN.FRN2})
                                m_TimeLastRenameOldsFromSync = DateTime.UtcNow
                                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MonEvent.{0:x}, Root={1}", MonEvent.FRN, .FullRootPath))
                            End If
                            SkipReason = "SureSync temp file. "
                        Else
                            MonEvent.RelationId = .Request.RelationId
                            MonEvent.RootIndex = .Request.RootIndex
                            MonEvent.VolumeId = .Request.VolumeId
                            ' With locking on, AccessedBy comes from the lock manager, looked up
                            ' by drive, upper-case folder and name, for example "C" & ":" &
                            ' "\DATA\" & "A.TXT".
                            If UsesLocking Then MonEvent.AccessedBy = LockManager.LockManagerInstance.GetFileAlteredBy(Volume.DriveLetter & ":" & uSubfolder & MonEvent.FileName.ToUpperInvariant)
                            If (CInt(MonEvent.USN_ReasonCode) And CInt(MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME)) <> 0 Then 'old name
                                m_RenameOlds.Add(New FRN With {.FRN1 = MonEvent.FRN.FRN1, .FRN2 = MonEvent.FRN.FRN2})
                                m_TimeLastRenameOldsFromSync = DateTime.UtcNow
                            End If
                            ' Example: a file renamed out of the temporary area produces an
                            ' old-name record, remembered above, and then a new-name record here.
                            ' The new-name bit is swapped for basic-info-change and close, so the
                            ' client sees an altered file at its final name.
                            If m_RenameOldsFromSync.Contains(MonEvent.FRN) AndAlso (MonEvent.USN_ReasonCode And MELRADEXEnums.USN_ReasonCodes.RENAME_NEW_NAME) <> 0 Then 'name created without an old name
                                MonEvent.USN_ReasonCode = (MonEvent.USN_ReasonCode And Not MELRADEXEnums.USN_ReasonCodes.RENAME_NEW_NAME) Or MELRADEXEnums.USN_ReasonCodes.BASIC_INFO_CHANGE Or MELRADEXEnums.USN_ReasonCodes.CLOSE
                            End If

                            ' With locking on, a close or rename record whose FRN has no recorded
                            ' old-name rename goes to LockingProcessCloseJrnlEntry. The record is
                            ' dropped only when that returns True and the record is not a rename,
                            ' so renames always go on to normal processing.
                            If UsesLocking AndAlso Not ((MonEvent.USN_ReasonCode And (MELRADEXEnums.USN_ReasonCodes.CLOSE Or MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME Or MELRADEXEnums.USN_ReasonCodes.RENAME_NEW_NAME)) = 0) AndAlso Not (Me.m_RenameOlds.Contains(MonEvent.FRN)) AndAlso LockManager.LockManagerInstance.LockingProcessCloseJrnlEntry(MonEvent, LocalRoot) AndAlso (MonEvent.USN_ReasonCode And (MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME Or MELRADEXEnums.USN_ReasonCodes.RENAME_NEW_NAME)) = 0 Then
                                'If there is a lock and the file is closing, then other processing needs to be skipped
                                '   Made exception for renames.
                                SkipReason = "Close event for locked file. "
                            Else
                                ' A record with no basic-mask bit passes only if opens are
                                ' monitored and it has an open-mask bit, or security is monitored
                                ' and it has a security bit. A record that is exactly security
                                ' plus close is dropped when security monitoring is off, even
                                ' though the basic mask matched.
                                If (MonEvent.USN_ReasonCode And Me.m_MonReasonsBasic) = 0 Then
                                    If (CInt(.Request.Flags) And CInt(RequestMonitor.RequestFlags.MonitorOpens)) = 0 OrElse (MonEvent.USN_ReasonCode And Me.m_MonReasonsOpenFiles) = 0 Then
                                        If (CInt(.Request.Flags) And CInt(RequestMonitor.RequestFlags.MonitorSecurity)) = 0 OrElse (MonEvent.USN_ReasonCode And Me.m_MonReasonsSecurity) = 0 Then
                                            SkipReason = "Event type not requested. "
                                            GoTo SkipCheck
                                        End If
                                    End If
                                ElseIf (.Request.Flags And RequestMonitor.RequestFlags.MonitorSecurity) = 0 AndAlso MonEvent.USN_ReasonCode = (MELRADEXEnums.USN_ReasonCodes.SECURITY Or MELRADEXEnums.USN_ReasonCodes.CLOSE) Then
                                    'See if a file was changed without affecting its ACLs. It is normally included as a security change.
                                    'If but this option is turned off, then look to see if it is a security change only.
                                    SkipReason = "Event type not requested. "
                                    GoTo SkipCheck
                                End If

                                ' Folder relative to the root, used for rule matching. A drive
                                ' root such as "C:\" (3 characters) uses the subfolder as is. For
                                ' root "C:\DATA\" (8 characters) the first 5 characters are
                                ' dropped, so "\DATA\SUB\" becomes "\SUB\".
                                Dim MonitorFolder As String
                                If .Request.RootPath.Length = 3 Then
                                    MonitorFolder = uSubfolder
                                Else
                                    MonitorFolder = uSubfolder.Substring(.Request.RootPath.Length - 3)
                                End If
                                Dim MonitorFile As String = MonEvent.FileName
                                ' Names without a dot get one appended so that "*.*"-style masks
                                ' match them: "README" is tested as "README.".
                                If Not (MonitorFile.Contains(".")) Then MonitorFile &= "."
                                Dim IdxSkipSubfolders As Int32 = -1
                                ' The last matching rule wins, meaning the highest matching index
                                ' is kept. With more than two rules they are tested in parallel
                                ' and the maximum is updated under a lock, which gives the same
                                ' answer as the sequential loop.
                                If .Request.Rules.Count > 2 Then
                                    Dim LockThis As Object = New Object
                                    Parallel.For(0, .Request.Rules.Count, _
                                        Sub(IdxRule As Int32)
                                            ' A rule applies when its subfolder masks include the
                                            ' folder, or, for a directory, the directory's own
                                            ' path with a trailing backslash.
                                            If MaskIncludesSubfolder(MonitorFolder, .Request.Rules(IdxRule)) OrElse ((MonEvent.FileAttributes And WinAPIs.FileAttributes.Directory) <> 0 AndAlso MaskIncludesSubfolder(MonitorFolder & MonEvent.FileName.ToUpperInvariant & "\", .Request.Rules(IdxRule))) Then
                                                With .Request.Rules(IdxRule)
                                                    If (MonEvent.FileAttributes And WinAPIs.FileAttributes.Directory) = 0 Then
                                                        Dim FileMaskFound As Boolean = False
                                                        ' Within a rule, the last file mask that matches
                                                        ' decides, as include or exclude. With no match the
                                                        ' rule does not apply to this file.
                                                        For Each FileMask As MonitorRule.TFileMask In .FileMasks
                                                            If MonitorFile.ToUpperInvariant Like FileMask.Mask Then
                                                                FileMaskFound = Not FileMask.Exclude
                                                            End If
                                                        Next
                                                        If Not FileMaskFound Then Return
                                                    Else
                                                        ' For a directory, a Skip rule counts only when its
                                                        ' masks are a single "*" or "*.*". A Skip rule
                                                        ' limited to particular names does not exclude the
                                                        ' folder itself.
                                                        If .Skip AndAlso (.FileMasks.Count <> 1 OrElse (.FileMasks(0).Mask <> "*" AndAlso .FileMasks(0).Mask <> "*.*")) Then
                                                            Return
                                                        End If
                                                    End If
                                                    SyncLock LockThis
                                                        If IdxRule > IdxSkipSubfolders Then IdxSkipSubfolders = IdxRule
                                                    End SyncLock
                                                End With
                                            End If
                                        End Sub)
                                Else
                                    For IdxRule As Int32 = 0 To .Request.Rules.Count - 1
                                        If MaskIncludesSubfolder(MonitorFolder, .Request.Rules(IdxRule)) OrElse ((MonEvent.FileAttributes And WinAPIs.FileAttributes.Directory) <> 0 AndAlso MaskIncludesSubfolder(MonitorFolder & MonEvent.FileName.ToUpperInvariant & "\", .Request.Rules(IdxRule))) Then
                                            With .Request.Rules(IdxRule)
                                                If (MonEvent.FileAttributes And WinAPIs.FileAttributes.Directory) = 0 Then
                                                    Dim FileMaskFound As Boolean = False
                                                    For Each FileMask As MonitorRule.TFileMask In .FileMasks
                                                        If MonitorFile.ToUpperInvariant Like FileMask.Mask Then
                                                            FileMaskFound = Not FileMask.Exclude
                                                        End If
                                                    Next
                                                    If Not FileMaskFound Then Continue For
                                                Else
                                                    If .Skip AndAlso (.FileMasks.Count <> 1 OrElse (.FileMasks(0).Mask <> "*" AndAlso .FileMasks(0).Mask <> "*.*")) Then
                                                        Continue For
                                                    End If
                                                End If
                                                IdxSkipSubfolders = IdxRule
                                            End With
                                        End If
                                    Next IdxRule
                                End If
                                ' No matching rule, or a winning rule marked Skip, drops the
                                ' event.
                                If Not IdxSkipSubfolders >= 0 OrElse .Request.Rules(IdxSkipSubfolders).Skip Then
                                    SkipReason = "No rule applies. "
                                    GoTo SkipCheck
                                End If

                                'When a file's ACL gets changed the Next USN won't change AND
                                'a set security event will be in the journal!!!?? 
                                If ((MonEvent.USN_ReasonCode And MELRADEXEnums.USN_ReasonCodes.USN_REASON_FILE_DELETE) <> 0) AndAlso UsesLocking Then
                                    If LockManager.LockManagerInstance.ReleaseLock(LocalRoot, MonEvent) Then
                                    End If
                                ElseIf UsesLocking AndAlso (MonEvent.USN_ReasonCode And (MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME Or MELRADEXEnums.USN_ReasonCodes.RENAME_NEW_NAME)) = 0 Then
                                    If Not (MonEvent.FileAttributes And WinAPIs.FileAttributes.Directory) <> 0 OrElse Not UsesLocking Then
                                        If LockManager.LockManagerInstance.IsLocked(LocalRoot, MonEvent, ((CInt(.Request.Rules(IdxSkipSubfolders).Flags) And CInt(MonitorRule.MonitorRule_Flags.IgnoreFileLocks)) = 0)) Then
                                            SkipReason = "Event for locked file. "
                                            GoTo SkipCheck
                                        End If
                                    End If
                                End If

                                ' Path relative to the root as the client receives it. The merge
                                ' check below also compares against it.
                                Dim SubfolderForEvent As String = MonEvent.Subfolder.Substring(.Request.RootPath.Length - 3)

                                Dim DupSaveEvent As MonitorEvent = Nothing
                                ' When an unsent event for the same FRN has the same name and
                                ' relative folder, its attributes are replaced and the reason bits
                                ' are ORed in, and nothing new is queued. For example, an unsent
                                ' event with a write bit gains the close bit. Old-name records
                                ' never merge. A different name or folder falls through and queues
                                ' a separate event.
                                If Me.m_EventsByFRN.TryGetValue(MonEvent.FRN, DupSaveEvent) AndAlso Not ((CInt(MonEvent.USN_ReasonCode) And CInt(MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME)) <> 0) Then
                                    'There is an event for this same FRN that hasn't been passed to the client yet.
                                    With DupSaveEvent
                                        If .FileName = MonEvent.FileName AndAlso .Subfolder = SubfolderForEvent Then
                                            .FileAttributes = MonEvent.FileAttributes
                                            .USN_ReasonCode = .USN_ReasonCode Or MonEvent.USN_ReasonCode
                                            If (CInt(Me.m_TraceRequestFlags) And CInt(MELRADEXEnums.LogDetailLevels.TraceJournal)) <> 0 _
                                                    AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Merged status for {0:x}, FileAttributes={1}, USN_ReasonCode={2}", MonEvent.FRN, MonEvent.FileAttributes.ToString, MonEvent.USN_ReasonCode.ToString) & Environment.NewLine &
                                                    "Path=" & .Subfolder & .FileName)
                                            End If
                                            ' With locking on, the folder lock is updated for a
                                            ' folder event whose reason code has both the create
                                            ' bit and its top bit set. CInt(...) < 0 is how the
                                            ' top bit is tested.
                                            If UsesLocking AndAlso (CInt(.FileAttributes) And CInt(WinAPIs.FileAttributes.Directory)) <> 0 AndAlso CInt(.USN_ReasonCode) < 0 AndAlso (CInt(.USN_ReasonCode) And CInt(MELRADEXEnums.USN_ReasonCodes.USN_REASON_FILE_CREATE)) <> 0 Then
                                                LockManager.LockManagerInstance.UpdateFolderLock(LocalRoot, DupSaveEvent)
                                            End If
                                            EventSaved = True
                                            GoTo SkipCheck
                                        End If
                                    End With
                                Else
                                    With MonEvent
                                        If UsesLocking AndAlso (CInt(.FileAttributes) And CInt(WinAPIs.FileAttributes.Directory)) <> 0 AndAlso CInt(.USN_ReasonCode) < 0 AndAlso (CInt(.USN_ReasonCode) And CInt(MELRADEXEnums.USN_ReasonCodes.USN_REASON_FILE_CREATE)) <> 0 Then
                                            LockManager.LockManagerInstance.UpdateFolderLock(LocalRoot, MonEvent)
                                        End If
                                    End With
                                End If

                                ' For the product categories listed, non-delete events are
                                ' enriched from the file itself: UTC creation and write times,
                                ' current attributes, and size for files. If the attributes cannot
                                ' be read, those fields keep the values the record brought.
                                If MELRADEXMsgManager4.cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureSync OrElse
                                        MELRADEXMsgManager4.cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureSyncOnline OrElse
                                        MELRADEXMsgManager4.cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureBackup Then
                                    'Get the file created date
                                    If (CInt(MonEvent.USN_ReasonCode) And CInt(MELRADEXEnums.USN_ReasonCodes.USN_REASON_FILE_DELETE)) = 0 Then
                                        Dim wAttributes As New WinAPIs.WIN32_FILE_ATTRIBUTE_DATA
                                        Dim suFullPath As New MELRADEXPathInfo(.FullRootPath & SubfolderForEvent & MonEvent.FileName, False, False, 0, False, 0, "")
                                        If Not WinAPIs.GetFileAttributesEx(suFullPath.InternalPath, WinAPIs.GET_FILEEX_INFO_LEVELS.Standard, wAttributes) Then
                                            Marshal.GetLastWin32Error()
                                        Else
                                            MonEvent.FileCreationDate = DateTime.FromFileTime(wAttributes.ftCreationTime).ToUniversalTime
                                            MonEvent.ModificationDate = DateTime.FromFileTime(wAttributes.ftLastWriteTime).ToUniversalTime
                                            MonEvent.FileAttributes = wAttributes.dwFileAttributes
                                            If (MonEvent.FileAttributes And WinAPIs.FileAttributes.Directory) = 0 Then
                                                MonEvent.FileSize = MELRADEXCommon.MELRADEX_IntegersToLong(wAttributes.nFileSizeHigh, wAttributes.nFileSizeLow)
                                            End If
                                        End If
                                        ' With security monitoring, the owner, DACL and SACL
                                        ' descriptor bytes are attached. One retry is allowed
                                        ' after ERROR_PRIVILEGE_NOT_HELD, and any other failure is
                                        ' logged while the event goes out without security bytes.
                                        ' The buffer is released with LocalFree on every pass.
                                        If (CInt(.Request.Flags) And CInt(RequestMonitor.RequestFlags.MonitorSecurity)) <> 0 Then
                                            Dim pSecurityDesc As IntPtr = IntPtr.Zero

                                            Dim ReturnCode As Int32
                                            Dim RetryGetNamedSecurity As Boolean
                                            Dim RetryCount As Int32 = 0
                                            Do
                                                RetryGetNamedSecurity = False
                                                ReturnCode = WinAPIs.GetNamedSecurityInfo(suFullPath.InternalPath, WinAPIs.SE_OBJECT_TYPE.SE_FILE_OBJECT,
                                                    WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION,
                                                    IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, pSecurityDesc)
                                                If ReturnCode = WinAPIs.APIErrors.ERROR_SUCCESS AndAlso pSecurityDesc <> IntPtr.Zero Then
                                                    Dim SecDescLen As Int32 = WinAPIs.GetSecurityDescriptorLength(pSecurityDesc)
                                                    Dim SecurityDescBytes(0 To SecDescLen) As Byte
                                                    Marshal.Copy(pSecurityDesc, SecurityDescBytes, 0, SecDescLen)
                                                    MonEvent.Security = SecurityDescBytes
                                                ElseIf ReturnCode = WinAPIs.APIErrors.ERROR_PRIVILEGE_NOT_HELD AndAlso RetryCount = 0 Then
                                                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("GetNamedSecurity returned error=1314, will retry after setting privileges.", True)
                                                    RetryGetNamedSecurity = True
                                                    RetryCount += 1
                                                Else
                                                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetNamedSecurity returned error={0}.", ReturnCode), True)
                                                End If
                                                If pSecurityDesc <> IntPtr.Zero Then
                                                    WinAPIs.LocalFree(pSecurityDesc)
                                                    pSecurityDesc = IntPtr.Zero
                                                End If
                                            Loop While RetryGetNamedSecurity
                                        End If
                                    End If
                                End If

                                ' The clone carries the winning rule's index plus one.
                                ' LastUSNReported moves to the record's next USN, so the next
                                ' checkpoint starts after this record.
                                Dim EventFilter As MonitorEvent = MonEvent.Clone(.Request.RelationId, .Request.RootIndex, SubfolderForEvent, IdxSkipSubfolders + 1)
                                EventFilter.VolumeId = .Request.VolumeId
                                .JobVolJournalIO.LastUSNReported = MonEvent.NextUSN
                                Me.m_Events.Enqueue(EventFilter)
                                EventSaved = True
                                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("--> " & EventFilter.ToString)

                                ' A newly queued event becomes the merge target for later records
                                ' of the same FRN, unless it is an old-name rename.
                                If DupSaveEvent Is Nothing AndAlso Not ((EventFilter.USN_ReasonCode And MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME) <> 0) Then
                                    Me.m_EventsByFRN.Add(EventFilter.FRN, EventFilter)
                                End If
                            End If
                        End If
                    End If
                End If
            End With

SkipCheck:
            ' Only the first skip of a record is logged, and SkipEvent stops repeats for the
            ' remaining roots.
            If (CInt(Me.m_TraceRequestFlags) And CInt(MELRADEXEnums.LogDetailLevels.TraceJournal)) <> 0 AndAlso Not EventSaved AndAlso Not (SkipEvent) AndAlso Len(SkipReason) > 0 Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Event skipped: {0}", SkipReason) & Environment.NewLine & MonEvent.ToString)
                SkipEvent = True
            End If
        Next LocalRoot

        ' A record that no root saved or skipped is logged as lying outside every monitored root.
        If (CInt(Me.m_TraceRequestFlags) And CInt(MELRADEXEnums.LogDetailLevels.TraceJournal)) <> 0 AndAlso Not EventSaved AndAlso Not (SkipEvent) AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
            SkipReason = "Not for a monitored root path. "
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Event skipped: {0}", SkipReason) & Environment.NewLine & MonEvent.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Queues, for every root, a folder-check event covering the whole root ("*" in "\"). It moves
    ''' each reader's reported USN past the record and counts one read record per root.
    ''' </summary>
    Private Sub GenerateScan(ByVal MonEvent As MonitorEvent, ByVal Volume As Volume)
        Dim iReturn As Integer
        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GenerateScan")

            For Each LocalRoot As RootPath In Me.m_RootPaths.Values
                With LocalRoot
                    Dim Event1 As MonitorEvent = MonEvent.Clone(.Request.RelationId, .Request.RootIndex, "\")
                    Event1.VolumeId = .Request.VolumeId
                    Event1.Flags = MonitorEvent.EventFlags.CheckFolder Or MonitorEvent.EventFlags.SpecifyFolder
                    Event1.FileName = "*"
                    Event1.FileAttributes = WinAPIs.FileAttributes.Normal
                    Event1.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                    Event1.USN_ReasonCode = MELRADEXEnums.USN_ReasonCodes.None
                    .JobVolJournalIO.LastUSNReported = MonEvent.NextUSN
                    Me.m_Events.Enqueue(Event1)
                    Me.NumRecsRead += 1
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("--> " & Event1.ToString)
                End With
            Next
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    ''' <summary>
    ''' Works out which rule covers a lock event. It writes the rule's index to RuleIndex, with -1
    ''' for none, and rewrites Folder relative to the root. Temporary sync files, system areas and
    ''' .SYS files at the volume root stay at -1. Runs under m_LockRoots, so roots cannot be added
    ''' or removed during the lookup.
    ''' </summary>
    Friend Sub LockingCheckRules(ByVal LockEvent As LockStatus)
        Dim LocalRoot As RootPath = Nothing
        ' Folder starts with the drive, so Substring(2) drops "C:" and "C:\DATA\X\" becomes
        ' "\DATA\X\".
        Dim Subfolder As String = LockEvent.Folder.Substring(2).ToUpperInvariant
        SyncLock Me.m_LockRoots
            LockEvent.RuleIndex = -1
            If LockEvent.FileName.ToUpperInvariant.StartsWith("~~SURESYNC") Then Exit Sub
            If Subfolder.StartsWith("\$EXTEND\") OrElse Subfolder.StartsWith("\SYSTEM VOLUME INFORMATION\") OrElse Subfolder.StartsWith("\$RECYCLE.BIN\") Then Exit Sub
            If Subfolder = "\" AndAlso LockEvent.FileName.ToUpperInvariant.EndsWith(".SYS") Then Exit Sub
            For Each Root As RootPath In Me.m_RootPaths.Values
                ' AndAlso binds tighter than OrElse, so this reads (VolumeId = 0 and same relation
                ' and same root index) or (VolumeId <> 0 and same volume id).
                If LockEvent.VolumeId = 0 AndAlso Root.Request.RelationId = LockEvent.RelationId AndAlso Root.Request.RootIndex = LockEvent.RootIndex _
                                OrElse LockEvent.VolumeId <> 0 AndAlso LockEvent.VolumeId = Root.Request.VolumeId Then
                    LocalRoot = Root
                    Exit For
                End If
            Next
            If LocalRoot Is Nothing Then Exit Sub
            With LockEvent

                If Subfolder.StartsWith(LocalRoot.RootPathUpper) Then
                    If Subfolder.Contains("~~SURESYNC.TMP") Then Exit Sub
                    Dim MonitorFolder As String
                    If LocalRoot.Request.RootPath.Length = 3 Then
                        MonitorFolder = Subfolder
                        ' Folder becomes relative to the root. With root "C:\DATA\" (8
                        ' characters), "C:\DATA\X\" drops 7 characters to become "\X\". A drive
                        ' root drops only "C:".
                        LockEvent.Folder = LockEvent.Folder.Substring(2)
                    Else
                        MonitorFolder = Subfolder.Substring(LocalRoot.Request.RootPath.Length - 3)
                        LockEvent.Folder = LockEvent.Folder.Substring(LocalRoot.Request.RootPath.Length - 1)
                    End If
                    ' InBackupFolder is set as soon as the path lies under the root, even if no
                    ' rule matches afterwards.
                    LockEvent.Flags = LockEvent.Flags Or ZendaTec.LockStatus.LockStatus_Flags.InBackupFolder
                    Dim MonitorFile As String = LockEvent.FileName.ToUpperInvariant
                    If Not (MonitorFile.Contains(".")) Then MonitorFile &= "."
                    ' Same last-match-wins choice as ProcessUSN, without the directory handling.
                    ' With more than two rules it runs in parallel and raises RuleIndex under a
                    ' lock only when the new index is larger.
                    If LocalRoot.Request.Rules.Count > 2 Then
                        Dim LockThis As Object = New Object
                        Parallel.For(0, LocalRoot.Request.Rules.Count, _
                            Sub(IdxRule As Int32)
                                If MaskIncludesSubfolder(MonitorFolder, LocalRoot.Request.Rules(IdxRule)) Then
                                    With LocalRoot.Request.Rules(IdxRule)
                                        Dim FileMaskFound As Boolean = False
                                        For Each FileMask As MonitorRule.TFileMask In .FileMasks
                                            If MonitorFile Like FileMask.Mask Then
                                                FileMaskFound = Not FileMask.Exclude
                                            End If
                                        Next
                                        If FileMaskFound Then
                                            SyncLock LockThis
                                                If IdxRule > LockEvent.RuleIndex Then LockEvent.RuleIndex = IdxRule
                                            End SyncLock
                                        End If
                                    End With
                                End If
                            End Sub)
                    Else
                        For IdxRule As Int32 = 0 To LocalRoot.Request.Rules.Count - 1
                            If MaskIncludesSubfolder(MonitorFolder, LocalRoot.Request.Rules(IdxRule)) Then
                                With LocalRoot.Request.Rules(IdxRule)
                                    Dim FileMaskFound As Boolean = False
                                    For Each FileMask As MonitorRule.TFileMask In .FileMasks
                                        If MonitorFile Like FileMask.Mask Then
                                            FileMaskFound = Not FileMask.Exclude
                                        End If
                                    Next
                                    If FileMaskFound Then
                                        LockEvent.RuleIndex = IdxRule
                                    End If
                                End With
                            End If
                        Next IdxRule
                    End If
                End If
            End With
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the full path of the root found by the same test LockingCheckRules uses, or "" when
    ''' no root matches.
    ''' </summary>
    Friend Function GetRootPath(ByVal LockEvent As LockStatus) As String
        Dim RootPath As String = ""
        SyncLock Me.m_LockRoots
            With LockEvent
                For Each Root As RootPath In Me.m_RootPaths.Values
                    If LockEvent.VolumeId = 0 AndAlso Root.Request.RelationId = LockEvent.RelationId AndAlso Root.Request.RootIndex = LockEvent.RootIndex _
                                OrElse LockEvent.VolumeId <> 0 AndAlso LockEvent.VolumeId = Root.Request.VolumeId Then
                        RootPath = Root.FullRootPath
                        Exit For
                    End If
                Next
            End With
        End SyncLock
        Return RootPath
    End Function

    ''' <summary>
    ''' The last subfolder mask that matches decides, as include or exclude. With ProcessSubfolders
    ''' a "*" is appended so deeper folders match too: mask "\SUB\" matches "\SUB\DEEP\" only in
    ''' that case. With no match the result is False.
    ''' </summary>
    Friend Function MaskIncludesSubfolder(ByVal SubfolderToTest As String,
        ByVal Rule As MonitorRule) As Boolean
        Dim MaskFound As Boolean = False
        For IdxSubfolders As Int32 = 0 To Rule.Subfolders.Count - 1
            With Rule.Subfolders(IdxSubfolders)
                If Rule.ProcessSubfolders Then
                    If SubfolderToTest Like (.SubfolderMask & "*") Then
                        MaskFound = Not .Exclude
                    End If
                Else
                    If SubfolderToTest Like .SubfolderMask Then
                        MaskFound = Not .Exclude
                    End If
                End If
            End With
        Next

        Return MaskFound
    End Function


#End Region 'Read Journal, Query Journal, Resize Journal

#Region "Trace Requests"

    ''' <summary>
    ''' Stores the request and wakes the worker. A trace request that has not been processed yet is
    ''' replaced.
    ''' </summary>
    Friend Sub QueueTraceRequest(ByVal Request As RequestTrace)
        MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_JobDisplayId
        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("QueueTraceRequest: " & Request.ToString)
        SyncLock Me.m_RequestQueueLock
            Me.m_TraceRequest = Request
            Me.RequestPending.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies a trace request on the worker thread. If the request names a different job id,
    ''' service id or display id, the log is stopped and the job takes the new JobId and
    ''' ComServiceId. The display id is left as it is. The request is cleared in Finally whatever
    ''' happens, so a failing request is dropped, not retried.
    ''' </summary>
    Private Sub ProcessTraceRequest()
        Dim iReturn As Integer
        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessTraceRequest")

            With Me.m_TraceRequest
                If Not (Me.JobId = .JobId AndAlso Me.ComServiceId = .ComServiceId AndAlso Me.JobDisplayId = .JobDisplayId) Then
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Changed JobId from {0} to {1}, ComServiceId from {2} to {3}, JobDisplayId from {4} to {5}", Me.JobId, .JobId, Me.ComServiceId, .ComServiceId, Me.JobDisplayId, .JobDisplayId))
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStop()
                    Me.JobId = .JobId
                    Me.ComServiceId = .ComServiceId
                End If
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(.ToString)

                ' The start variants set the detail level and TraceRequestFlags, which ProcessUSN
                ' checks for journal tracing. Stop ends driver tracing and the log. Split restarts
                ' the log, possibly in a new folder. The wrap variants dump the wrap trace.
                Select Case .RequestType
                    Case RequestTrace.RequestTypes.TraceStart
                        'Trace Start
                        TraceSetNewTracePath(.TraceFolder)
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DetailLevel = CInt(.LogDetailLevel)
                        If (CInt(.LogDetailLevel) And CInt(MELRADEXEnums.LogDetailLevels.LogMemory)) <> 0 Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                        Me.m_TraceRequestFlags = .LogDetailLevel
                        Me.TraceWasExplicit = True
                        If Len(.RequestorUserId) > 0 Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Start received from '{0}' on {1}. ",
                                .RequestorUserId, .RequestorMachine))
                        End If

                        If (CInt(.LogDetailLevel) And CInt(MELRADEXEnums.LogDetailLevels.TraceDrivers)) <> 0 Then LockManager.LockManagerInstance.StartDriverTraceForJob(Me)

                    Case RequestTrace.RequestTypes.TraceStartWrap
                        'Trace Start
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DetailLevel = CInt(.LogDetailLevel)
                        If (CInt(.LogDetailLevel) And CInt(MELRADEXEnums.LogDetailLevels.LogMemory)) <> 0 Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                        Me.m_TraceRequestFlags = .LogDetailLevel
                        Me.TraceWasExplicit = True
                        If Len(.RequestorUserId) > 0 Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Start Wrap received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))

                    Case RequestTrace.RequestTypes.TraceStop
                        If Len(.RequestorUserId) > 0 Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Stop received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))
                        End If
                        If UsesLocking Then LockManager.LockManagerInstance.StopDriverTraceForJob(Me.JobKey)
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStop()
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.MemoryStatsStop()
                        If Len(MELRADEXMsgManager4.cMELRADEX.LogTaskId) > 0 Then
                            MELRADEXMsgManager4.cMELRADEX.LogTaskIdClose()
                        End If
                    Case RequestTrace.RequestTypes.TraceSplit
                        If Len(.RequestorUserId) > 0 Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))
                        End If
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStop()
                        TraceSetNewTracePath(.TraceFolder)
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DetailLevel = CInt(.LogDetailLevel)
                        If (CInt(.LogDetailLevel) And CInt(MELRADEXEnums.LogDetailLevels.LogMemory)) <> 0 Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        Me.TraceWasExplicit = True
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                        If Len(.RequestorUserId) > 0 Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))
                        End If
                    Case RequestTrace.RequestTypes.WrapTraceNotify, _
                            RequestTrace.RequestTypes.WrapTrace
                        TraceSetNewTracePath(.TraceFolder)
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DumpWrapTrace(.RequestType = RequestTrace.RequestTypes.WrapTrace)
                    Case Else
                        Throw New ApplicationException("Unrecognized Request Type=" & CInt(.RequestType))
                End Select
            End With
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
        Finally
            Me.m_TraceRequest = Nothing
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    ''' <summary>
    ''' A different, nonempty folder stops the log first, because the folder is changed only while
    ''' no log file is open. An empty folder keeps the current one. The prefix rule matches the
    ''' constructor's.
    ''' </summary>
    Private Sub TraceSetNewTracePath(ByVal TraceFolder As String)
        If Len(TraceFolder) > 0 AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder <> TraceFolder Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStop()
        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
        If m_JobDisplayId.StartsWith("J") Then
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = m_JobDisplayId.Substring(1) & " Jrnl"
        ElseIf m_JobDisplayId.StartsWith("MFT") Then
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = m_JobDisplayId
        Else
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = m_JobDisplayId & " Jrnl"
        End If
        If (Not MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsOpen) AndAlso Len(TraceFolder) > 0 Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder = TraceFolder
    End Sub

#End Region 'Trace Requests

#Region "Resize Journal and JobEnd"

    ''' <summary>
    ''' Resizes the journal on the request's drive using the request's MaxJournalSize and StartUSN.
    ''' Errors are attached and rethrown to ProcessRequest, which puts them in the reply.
    ''' </summary>
    Private Sub ResizeJournal()
        Dim iReturn As Integer
        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ResizeJournal")
            With m_RequestQueueItem.Request
                Dim DriveLetter As String = .RootPath.Substring(0, 1).ToUpperInvariant
                MELRADEXFileJrnl.clsMELRADEXFileJrnl(DriveLetter).ResizeJournal(.MaxJournalSize, .StartUSN)
            End With
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    ''' <summary>
    ''' Stops every root of the request's relation, but a job that uses locking keeps its roots. The
    ''' enumeration starts over after each removal because StopMonitorOfRoot changes m_RootPaths.
    ''' </summary>
    Private Sub JobEnd()
        Dim iReturn As Integer
        Try
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".JobEnd RelationId=" & m_RequestQueueItem.Request.RelationId)
            If UsesLocking Then Exit Try
            Dim NotTerminated As Boolean
            Do
                NotTerminated = False
                For Each LocalRoot As RootPath In Me.m_RootPaths.Values
                    If LocalRoot.Request.RelationId = m_RequestQueueItem.Request.RelationId Then
                        Me.StopMonitorOfRoot(LocalRoot)
                        NotTerminated = True
                        Exit For
                    End If
                Next LocalRoot
            Loop While NotTerminated
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

#End Region 'Resize Journal and JobEnd

#Region "Get Statistics"

    Friend Property NumFRNSearchRecords As Int64
    Friend Property NumRecsRead As Int64
    Friend Property NumFRNLookups As Int64

    ''' <summary>
    ''' Snapshot of the job's counters. Lock figures come from the lock manager and are zero when
    ''' locking is off.
    ''' </summary>
    Friend Function GetStatistics() As JrnlJobStatistics
        Dim Stats As New JrnlJobStatistics
        With Stats
            .JobId = Me.m_JobId
            .JobDisplayId = Me.m_JobDisplayId
            .JobStart = Me.m_JobStartTime
            .NumRecsReturned = Me.m_NumRecsReturned

            .LockDriverVersion = LockManager.LockDriverVersion
            If Me.UsesLocking Then
                .LockRecordsProcessed = LockManager.LockManagerInstance(Me.JobKey)
                .LocksCreated = LockManager.LockManagerInstance.LocksCreated(Me.JobKey)
                .LockBlockedOpens = LockManager.LockManagerInstance.LockBlockedOpens(Me.JobKey)
            Else
                .LockRecordsProcessed = 0
                .LocksCreated = 0
                .LockBlockedOpens = 0
            End If
        End With
        Return Stats
    End Function

#End Region

#Region "File Lock Testing, State Notifications, Connection Lost"

    ''' <summary>
    ''' Starts background close tests for locked files and shortens the caller's wait, passed ByRef.
    ''' A date of 1900-01-01 means no test is scheduled. When a test is due, tests are started while
    ''' fewer than 200 are active, for up to five seconds. The wait then becomes the time until the
    ''' next test, at least 300 ms when 200 are active and at least 1 ms. Example: a test due in 450
    ''' ms cuts a 2000 ms wait to 450.
    ''' </summary>
    Private Sub LockingTestClose(ByRef TimeoutPeriod As Int32)
        Dim NextLockTestTime As DateTime
        Dim ActiveTime As Int32
        Dim NumLocksToTest As Int32
        Dim MSecToWait As Int32
        Dim LocalNextTime As DateTime

        If Not Me.IsConnected Then Return
        NextLockTestTime = LockManager.LockManagerInstance.NextLockTestTime(Me.JobKey, ActiveTime, NumLocksToTest)
        If NextLockTestTime <> New DateTime(1900, 1, 1) Then
            Dim LocalNow As DateTime = DateTime.UtcNow
            If DateTime.Compare(NextLockTestTime, LocalNow) > 0 Then
                Dim MSecUntilTest As Int32 = CInt((NextLockTestTime - LocalNow).TotalMilliseconds)
                ' A TimeoutPeriod of -1 means an infinite wait, so any scheduled test replaces it.
                If MSecUntilTest < TimeoutPeriod OrElse TimeoutPeriod = -1 Then TimeoutPeriod = MSecUntilTest
            Else

                Dim iReturn As Integer = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LockingTestClose")
                Dim WaitTilThisTime As DateTime = DateTime.UtcNow.AddSeconds(5)
                Do While ActiveTime < 200 AndAlso DateTime.Compare(DateTime.UtcNow, WaitTilThisTime) < 0
                    Dim LocalLock As LockStatus = LockManager.LockManagerInstance.GetLockToTestClose(Me.JobKey, ActiveTime)
                    If LocalLock Is Nothing Then Exit Do
                    System.Threading.Tasks.Task.Factory.StartNew(Sub() Me.TestIfFileIsClosed(LocalLock))
                Loop

                NextLockTestTime = LockManager.LockManagerInstance.NextLockTestTime(Me.JobKey, ActiveTime, NumLocksToTest)
                If NextLockTestTime <> New DateTime(1900, 1, 1) Then
                    LocalNextTime = NextLockTestTime.ToLocalTime
                    Dim TempNow As DateTime = DateTime.UtcNow
                    If DateTime.Compare(NextLockTestTime, TempNow) > 0 Then
                        MSecToWait = CInt((NextLockTestTime - TempNow).TotalMilliseconds)
                    End If
                    If ActiveTime >= 200 AndAlso MSecToWait < 300 Then
                        MSecToWait = 300
                    End If

                    If MSecToWait < TimeoutPeriod OrElse TimeoutPeriod = -1 Then
                        If MSecToWait < 1 Then
                            TimeoutPeriod = 1
                        Else
                            TimeoutPeriod = MSecToWait
                        End If
                    End If
                Else
                    LocalNextTime = New DateTime(1900, 1, 1)
                End If

                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_NextLockTestTime={0}, TimeoutPeriod={1}, NumActiveLockTests={2:n0}, NumLocksToTest={3:n0}", LocalNextTime, TimeoutPeriod, ActiveTime, NumLocksToTest))

                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on a task. It tries to open the locked file with no sharing; success means no other
    ''' handle is open, so a FileClosed lock event is queued. Missing paths and unreachable drives
    ''' or networks count as closed, and those events, or all of them when locks are not returned,
    ''' are also flagged FileDeleted with owner and computer cleared. Any other open error means the
    ''' file is still in use, and the test is rescheduled.
    ''' </summary>
    Private Sub TestIfFileIsClosed(ByVal LockItem As LockStatus)
        Dim iReturn As Integer
        Dim FileNoLongerExists As Boolean
        Dim hHandle As SafeFileHandle = Nothing
        Try
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_JobDisplayId
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TestIfFileIsClosed")
            ' The next test moves ten seconds out first, so this lock is not picked again while
            ' the test is running.
            LockItem.NextLockTestTime = DateTime.UtcNow.AddSeconds(10)

            ' Matches the RootKey format: job key|relation id|root index, or job key|volume id
            ' when a volume id is set.
            Dim RootKey As String = Me.JobKey.ToString & "|" & LockItem.RelationId.ToString & "|" & LockItem.RootIndex.ToString
            If LockItem.VolumeId <> 0 Then RootKey = Me.JobKey.ToString & "|" & LockItem.VolumeId.ToString
            Dim LocalRoot As RootPath = Nothing
            If Not (Me.m_RootPaths.TryGetValue(RootKey, LocalRoot)) Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_RootPaths does not contain the key={0}", RootKey))
                Exit Try
            End If

            Dim FullPath As New MELRADEXPathInfo(LocalRoot.FullRootPath & LockItem.Folder & LockItem.FileName, False, False, 0, False, 0, "")

            hHandle = WinAPIs.CreateFile(FullPath.InternalPath,
                    MELRADEXEnums.AccessFlags.GENERIC_READ,
                    MELRADEXEnums.ShareFlags.FILE_SHARE_NONE,
                    Nothing,
                    MELRADEXEnums.CreationFlags.OPEN_EXISTING,
                    WinAPIs.FileAttributes.BackupSemantics,
                    IntPtr.Zero)
            Dim hError As WinAPIs.APIErrors = 0

            If hHandle.IsInvalid Then
                hError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                Select Case hError
                    Case WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND, _
                            WinAPIs.APIErrors.ERROR_PATH_NOT_FOUND, _
                            WinAPIs.APIErrors.ERROR_INVALID_DRIVE, _
                            WinAPIs.APIErrors.ERROR_BAD_NETPATH, _
                            WinAPIs.APIErrors.ERROR_DEV_NOT_EXIST, _
                            WinAPIs.APIErrors.ERROR_NETNAME_DELETED, _
                            WinAPIs.APIErrors.ERROR_NO_NET_OR_BAD_PATH, _
                            WinAPIs.APIErrors.ERROR_NETWORK_UNREACHABLE

                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("File no longer exists. ErrorCode={0} {1}", hError, MELRADEXCommon.DecodeAPIError(hError)))
                        hError = 0
                        FileNoLongerExists = True

                End Select
            End If
            ' Closed at once: only whether the open succeeded matters.
            If Not hHandle.IsInvalid Then hHandle.Close()
            If hError = 0 Then
                Dim NewEvent As New LockStatus
                With NewEvent
                    .ComputerName = MachineName.LocalMachine.ComputerName
                    .FileName = LockItem.FileName
                    .Flags = ZendaTec.LockStatus.LockStatus_Flags.FileClosed
                    .Folder = LockItem.Folder
                    .JobKey = Me.JobKey
                    .LockingServiceSID = LockItem.LockingServiceSID
                    .LockId = LockItem.LockId
                    .LockOwner = LockItem.LockOwner
                    .LockStartTime = LockItem.LockStartTime
                    .RelationId = LockItem.RelationId
                    .RootIndex = LockItem.RootIndex
                    .RuleIndex = -1
                    .VolumeId = LockItem.VolumeId
                    If FileNoLongerExists OrElse Not Me.ReturnLocks Then  'Set flag to indicate file no longer exists
                        .Flags = .Flags Or ZendaTec.LockStatus.LockStatus_Flags.FileDeleted
                        .LockOwner = ""
                        .ComputerName = ""
                    End If
                End With
                LockManager.LockManagerInstance.QueueLockEventToSend(Me.JobKey, NewEvent)
                LockItem.Flags = LockItem.Flags Or LockStatus.LockStatus_Flags.NotifyAdded
            Else
                Dim ActiveTime As Int32 = LockManager.LockManagerInstance.UpdateNextLockTestTime(Me.JobKey, LockItem)
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("File still locked: ErrorCode={0} {1}, RelationId={2}, RootIndex={3}, VolumeId={4}, NumLocksToTest={5:n0}" & Environment.NewLine &
                    "File={6}", hError, MELRADEXCommon.DecodeAPIError(hError), LockItem.RelationId, LockItem.RootIndex, MELRADEXEnums.DisplayKeyWithHubId(LockItem.VolumeId), ActiveTime, LockItem.Folder & LockItem.FileName) & Environment.NewLine &
                    FullPath.InternalPath)
            End If
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
        Finally
            If Not hHandle Is Nothing Then
                hHandle.Dispose()
                hHandle = Nothing
            End If
            ' The active-test count drops in Finally, so a failed test still gives back its slot.
            LockManager.LockManagerInstance.DecrementActiveLockTests()
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
            MELRADEXMsgManager4.cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Dumps the wrap trace and flags termination. The worker then leaves its loop, and its Finally
    ''' does the cleanup.
    ''' </summary>
    Friend Sub AbortJob()
        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DumpWrapTrace()
        Me.m_Terminate = True
    End Sub

    ''' <summary>
    ''' Forgets the client. It resets both signals, clears the callback and context, and rebuilds
    ''' the request queue. A job without locking terminates, while a job with locking keeps running
    ''' and picks up a new callback with its next request. Does nothing after disposal or once
    ''' SendLockStatus has been released.
    ''' </summary>
    Private Sub ConnectionLost()
        If Not disposedValue Then
            If Not Me.SendLockStatus Is Nothing Then
                Dim iReturn As Integer
                Try
                    iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ConnectionLost")
                    Me.SendLockStatus.Reset()

                    Me.RequestPending.Reset()
                    Dim NewQueue As New Queue(Of RequestQueueItem)
                    Do While Me.m_RequestQueue.Count > 0
                        Dim QueueItem As RequestQueueItem = Me.m_RequestQueue.Dequeue
                        ' Requests carrying this job's id are dropped. Requests with a different
                        ' id are kept in their original order.
                        If QueueItem.Request.JobId <> Me.JobId Then NewQueue.Enqueue(QueueItem)
                    Loop
                    Me.m_RequestQueue = NewQueue

                    Me.m_Context = Nothing
                    Me.m_EventCallback = Nothing

                    If Not UsesLocking Then Me.m_Terminate = True

                Catch ex As Exception
                    MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
                Finally
                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the list reached the callback without error. Transport failures go
    ''' through ConnectionLost and return False. Any other error resets SendLockStatus and is
    ''' rethrown.
    ''' </summary>
    Friend Function SendLockListToJob(ByVal LockList As LockList) As Boolean
        Dim SentOK As Boolean = False
        Try
            If Not Me.IsConnected Then Exit Try
            If m_Context Is Nothing Then
                Me.m_EventCallback.CallbackLockList(LockList)
            Else
                Using New OperationContextScope(Me.m_Context)
                    MELRADEXMsgHeader(Of Guid).Current("JobId") = JobId
                    MELRADEXMsgHeader(Of String).Current("SourceMachine") = MachineName.LocalMachine.ComputerName
                    MELRADEXMsgHeader(Of String).Current("DestMachine") = Me.MachineNameFromURI(Me.m_Context.Channel.LocalAddress.Uri.AbsoluteUri)
                    If Me.ClientSupportsTwoWayCallbacks Then
                        Me.m_EventCallback.CallbackLockListWithReply(LockList)
                    Else
                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Sending one-way CallbackLockList")
                        Me.m_EventCallback.CallbackLockList(LockList)
                    End If
                End Using
            End If
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("SendLockListToJob: " & LockList.ToString)
            SentOK = True
        Catch ex As TimeoutException
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(, , True, , , , , , ex)
            Me.ConnectionLost()
        Catch ex As CommunicationException
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(, , True, , , , , , ex)
            Me.ConnectionLost()
        Catch ex As ObjectDisposedException
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(, , True, , , , , , ex)
            Me.ConnectionLost()
        Catch ex As Exception
            Me.SendLockStatus.Reset()
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
            Throw
        End Try
        Return SentOK
    End Function

#End Region 'File Lock Testing, State Notifications, Connection Lost

#Region "Private functions"

    ''' <summary>
    ''' Upper-cases the URI, drops a trailing backslash and everything up to "://", then cuts at the
    ''' first colon after that. A host followed by a port yields the host alone; with no port, the
    ''' text after the host is kept.
    ''' </summary>
    Private Function MachineNameFromURI(ByVal AbsoluteUri As String) As String
        Dim Idx As Int32
        Dim MachineName As String = MELRADEXMsgManager4.cMELRADEX.MELRADEX_NoBackslashAtEnd(AbsoluteUri).ToUpperInvariant
        Idx = MachineName.IndexOf("://")
        If Idx >= 0 Then MachineName = MachineName.Substring(Idx + 3)
        Idx = MachineName.IndexOf(":")
        If Idx > 0 Then MachineName = MachineName.Substring(0, Idx)
        Return MachineName
    End Function

#End Region 'Private functions

#Region "RequestQueueItem class"

    ''' <summary>
    ''' A request together with the callback channel and operation context captured on the thread
    ''' that received it, so the reply goes back to the client that sent it.
    ''' </summary>
    Private Class RequestQueueItem

        Friend Property Callback As IMELRADEXFileJrnlCallback
        Friend Property OpContext As OperationContext
        Friend Property Request As RequestMonitor

    End Class

#End Region 'RequestQueueItem class

End Class
