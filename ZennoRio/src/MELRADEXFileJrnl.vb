Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices
Imports MELRADEXEnumLib
Imports ZendaTec

Imports DorleTra
Imports System.ServiceModel
Imports ValriRiaLib
Imports System.Runtime.CompilerServices
Imports System.IO
Imports MELRADEXEnumLib.WinAPIs

''' <summary>
''' With a single instance and multiple concurrency, every caller shares this one object and its
''' calls can run at the same time, so the job table is guarded by m_LockJobs and the volume table
''' by m_LockVolumes.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, _
    UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class MELRADEXFileJrnl
    Inherits AltaNix.MELRADEXServiceBase
    Implements ZendaTec.IMELRADEXFileJrnl
    Implements IDisposable

#Region " Data Section "
    ''' <summary>
    ''' Set by the constructor from the service's configured name. It is used as the log task id for
    ''' service-level work such as ExchangeLockLists, GetServiceStatus, Dispose and ExecuteRequest
    ''' calls that have no JobDisplayId.
    ''' </summary>
    Friend Shared ServiceLogTaskId As String

    ''' <summary>
    ''' Holds one Volume per drive letter and is filled lazily by the Volume property. Keys compare
    ''' without regard to case, so "c" and "C" share an entry. Read or write it only while holding
    ''' m_LockVolumes.
    ''' </summary>
    Private m_Volumes As New Dictionary(Of String, Volume)(32, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' A mutex is owned by the thread that acquires it, so each WaitOne here is paired with a
    ''' ReleaseMutex on the same thread, inside a Finally where possible.
    ''' </summary>
    Private m_LockVolumes As New System.Threading.Mutex(False)
    Private m_clsValriRia As ValriRia
    Private m_ServiceStartTime As DateTime = DateTime.UtcNow

    ''' <summary>
    ''' Jobs are keyed by JobKey, not JobId. A ForceRepeat mount with a new JobId replaces the job
    ''' under the same key. Read or change it only inside SyncLock m_LockJobs.
    ''' </summary>
    Private m_Jobs As New Dictionary(Of Guid, Job)
    ''' <summary>
    ''' One lock guards both m_Jobs and m_JobsToDispose, so a job can be moved from the table to the
    ''' dispose queue in one step.
    ''' </summary>
    Private m_LockJobs As Object = New Object
    ''' <summary>
    ''' QueueJobDispose and the ForceRepeat path only enqueue. DiscardOldJobClasses does the actual
    ''' Dispose later, on the thread of the next incoming request and outside the lock.
    ''' </summary>
    Private m_JobsToDispose As New Queue(Of Job) 'so Jobs are disposed on correct thread

    ''' <summary>
    ''' The LockMgrInit bit decides whether a newly created job opens a temporary job-named trace.
    ''' ExecuteRequest sets or clears this bit on service-level TraceStart, TraceStartWrap and
    ''' TraceStop.
    ''' </summary>
    Private m_ServiceTraceFlags As MELRADEXEnums.LogDetailLevels
    ''' <summary>
    ''' Chooses the third LogStart argument used when a job trace is opened: 1000 for a wrapped
    ''' trace, 0 for a plain one.
    ''' </summary>
    Private m_ServiceUsingWrapTrace As Boolean

#End Region

#Region "Public Interface Calls"
    ''' <summary>
    ''' Entry point for monitor requests. It validates the caller and the request, finds or creates
    ''' the Job for Request.JobKey and hands the request to that job. Errors are not rethrown; they
    ''' are returned as MELRADEXExceptionData, and a return of Nothing means success or a request
    ''' that was ignored.
    ''' </summary>
    Public Function QueueRequest(ByVal Request As RequestMonitor) As MELRADEXExceptionData Implements IMELRADEXFileJrnl.QueueRequest
        Dim MELRADEXException As MELRADEXExceptionData
        Dim iScopeLevel As Integer

        Try
            ' Display ids are normalized so the log prefix logic below can rely on the leading
            ' text. For example, "1234" becomes "J1234", while "J1234" and "MFT7" stay as they
            ' are.
            If Not Request.JobDisplayId.StartsWith("MFT") AndAlso
                    Not Request.JobDisplayId.StartsWith("J") Then
                Request.JobDisplayId = "J" + Request.JobDisplayId
            End If
            ' The task id is set before RoutinePush so that the scope entry, and everything logged
            ' during this call, goes to this job's log.
            cMELRADEX.LogTaskId = Request.JobDisplayId
            iScopeLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".QueueRequest", -2)

            ' JobKey is compared with Nothing, which for a Guid is Guid.Empty, so a request that
            ' carries no key is rejected before any job lookup.
            If Request.JobKey = Nothing Then
                Throw New ApplicationException("Missing JobKey")
            End If

            Dim NewJob As Job = Nothing

            'Requests coming from SurePOS are not authenticated. Therefore, if we are 
            '   authenticating the request then make sure the request is coming from that
            '   IP address.
            'Additionally the Service Request MUST come from a machine that matches the
            '   incoming IP address.
            '   (The subsequent check is made in SMLib)
            If OperationContext.Current IsNot Nothing AndAlso Not cMELRADEX.IsSureSync7 Then

                'this throws an exception if the channel has not been opened
                ' in the case of SurePOS this channel is used for reporting errors...
                If OperationContext.Current.Channel.State <> CommunicationState.Opened _
                    AndAlso OperationContext.Current.Channel.State <> CommunicationState.Opening Then

                    ' These checks run only when the call arrives with an operation context and
                    ' IsSureSync7 is false. Without a context, the channel, header and address
                    ' checks are all skipped.
                    Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Unable to process connect request. " +
                                           "Callback channel is closed. ",
                                           MELRADEXCommon.EventSeverity.ErrorExceptionHandled, MELRADEXCommon.EventCategory.Communication, "")
                End If

                'get ip address of the sender
                Dim Properties As System.ServiceModel.Channels.MessageProperties
                Properties = OperationContext.Current.IncomingMessageProperties()
                ' If the message has no remote endpoint property, the machine-name and address
                ' validation below is skipped and the request goes on.
                If Properties.Keys.Contains(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name) Then
                    Dim EndPoint As System.ServiceModel.Channels.RemoteEndpointMessageProperty
                    EndPoint = CType(Properties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), _
                        System.ServiceModel.Channels.RemoteEndpointMessageProperty)

                    Dim SenderIPAddress As String
                    SenderIPAddress = EndPoint.Address

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueRequest from {0}:{1}", SenderIPAddress, EndPoint.Port),
                                               True, True)

                    Dim RequestorMELRADEXMachineName As String
                    ' The SourceMachine header is optional in the message. A missing header
                    ' becomes "" and is rejected just below, and the value is upper-cased before
                    ' m_clsValriRia compares it with the sender address.
                    RequestorMELRADEXMachineName = _
                        If(MELRADEXMsgHeader(Of String).ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders,
                                             "SourceMachine"), "").ToUpperInvariant
                    If Len(RequestorMELRADEXMachineName) = 0 Then
                        Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Machine identification is missing. ",
                                           MELRADEXCommon.EventSeverity.WarningRoutineFailure,
                                           MELRADEXCommon.EventCategory.ValidationWarning, "")
                    End If

                    'raise exception if sender is invalid
                    If Not m_clsValriRia.ValidateSendersIPAddress(RequestorMELRADEXMachineName, SenderIPAddress) Then Throw New MELRADEXException(cMELRADEX, Nothing, 0,
                        String.Format("The request from {0} does not come from an address of {1}. ", SenderIPAddress, RequestorMELRADEXMachineName),
                        MELRADEXCommon.EventSeverity.WarningRoutineFailure, MELRADEXCommon.EventCategory.ValidationWarning, "")
                End If

            End If

            ' Unmount and AgentServiceVolumesQuery need no root path. Every other type needs a
            ' drive-letter form. For example, "C:\Data" passes, "C" fails the length check and
            ' "\\srv\share" fails the colon check.
            Select Case Request.RequestType
                Case RequestMonitor.RequestTypes.Unmount
                Case RequestMonitor.RequestTypes.AgentServiceVolumesQuery
                Case Else
                    If Len(Request.RootPath) < 2 Then
                        Throw New ApplicationException("Missing Root Path specification. ")
                    End If
                    If Request.RootPath.Substring(1, 1) <> ":" Then
                        Throw New ApplicationException("Root path does not specify a drive letter. ")
                    End If
            End Select

            'if this is a new or repeated JobId, delete any old class...
            If Request.RequestType = RequestMonitor.RequestTypes.Mount AndAlso
                    (Request.Flags And RequestMonitor.RequestFlags.ForceRepeat) Then
                ' Runs only for a Mount request with the ForceRepeat bit set. If the stored job
                ' under this key has a different JobId, it is moved to the dispose queue and
                ' removed from the table, so the lookup below creates a fresh Job. If the JobId is
                ' the same, the existing job is kept.
                SyncLock m_LockJobs
                    Dim OldJob As Job = Nothing
                    If m_Jobs.TryGetValue(Request.JobKey, OldJob) Then
                        If OldJob.JobId <> Request.JobId Then
                            m_JobsToDispose.Enqueue(OldJob)
                            'Remove the Job from the dictionary because the new job is not the same.
                            m_Jobs.Remove(OldJob.JobKey)
                        End If
                        OldJob = Nothing
                    End If
                End SyncLock
            End If

            'dispose any old Job classes
            DiscardOldJobClasses()

            ' Lookup, creation and the Terminate check happen under one lock, so two concurrent
            ' requests with the same JobKey cannot both create a Job.
            SyncLock m_LockJobs
                If m_Jobs.TryGetValue(Request.JobKey, NewJob) = False Then

                    'If this request is a Terminate/Cancel then don't create a new Job.
                    If Request.RequestType = RequestMonitor.RequestTypes.Unmount Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring request because job does not exist. JobId={0}, RequestType={1}", _
                                                                 Request.JobId, Request.RequestType.ToString),
                                                   True, True)
                        End If
                        ' An Unmount for a job that does not exist returns Nothing, just like a
                        ' success. No Job is created only to be torn down.
                        Exit Try
                    End If

                    'create new Job object
                    NewJob = New Job(Request.JobId, Request.JobKey, Request.ComServiceId, Request.JobDisplayId)
                    ' A new job is registered before its trace starts, so later requests for the
                    ' same key find it even if trace setup throws.
                    m_Jobs.Add(Request.JobKey, NewJob)

                    ' When the service has LockMgrInit tracing on, each new job gets its own
                    ' trace. The file name prefix comes from the display id: "J1234" gives "1234
                    ' Jrnl" and "MFT7" gives "MFT7". The job is marked as explicitly traced so
                    ' later requests leave the log open.
                    If m_ServiceTraceFlags And MELRADEXEnums.LogDetailLevels.LockMgrInit Then
                        'the Job is using a Temp Trace during the Lockmgr Init
                        cMELRADEX.cMELRADEXLog.DetailLevel = m_ServiceTraceFlags
                        cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
                        If cMELRADEX.LogTaskId.StartsWith("J") Then
                            cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.LogTaskId.Substring(1) + " Jrnl"
                        Else
                            If cMELRADEX.LogTaskId.StartsWith("MFT") Then
                                cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.LogTaskId
                            Else
                                cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.LogTaskId + " Jrnl"
                            End If
                        End If

                        NewJob.TraceWasExplicit = True

                        If m_ServiceUsingWrapTrace Then
                            cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                        Else
                            cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                        End If
                    End If

                ElseIf (m_ServiceTraceFlags And MELRADEXEnums.LogDetailLevels.LockMgrInit) = 0 AndAlso
                        NewJob.TraceWasExplicit = False Then
                    ' On an existing job whose trace was not started here, while the service is
                    ' not in LockMgrInit mode, the shared log is stopped.
                    cMELRADEX.cMELRADEXLog.LogStop()
                End If

                ' A terminating job takes no further requests. The call returns Nothing without
                ' queuing.
                If NewJob.Terminate Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                        String.Format("Ignoring request because the job is terminating. JobId={0}, RequestType={1}",
                                               NewJob.JobId, Request.RequestType.ToString),
                        True, True)
                    Exit Try
                End If

            End SyncLock

            ' The request is queued outside m_LockJobs, so the job's own handling does not hold up
            ' other callers of the job table.
            NewJob.QueueRequest(Request)

        Catch e As Exception
            ' The exception is reported and then turned into the return value, so remote callers
            ' receive error data instead of a fault.
            MELRADEX_AssertNotify(e, "", "", MsgBoxStyle.Critical)
            MELRADEXException = New MELRADEXExceptionData(e)
        Finally
            ' Pops the scope pushed above. This runs on every path, including the Exit Try
            ' branches.
            cMELRADEX.MELRADEX_RoutinePop(iScopeLevel)
        End Try

        Return MELRADEXException
    End Function
    ''' <summary>
    ''' Empties m_JobsToDispose one job at a time. Each dequeue and table removal happens under
    ''' m_LockJobs, but Dispose runs after the lock is released, so a slow job shutdown does not
    ''' block other requests.
    ''' </summary>
    Private Sub DiscardOldJobClasses()
        Dim OldJob As Job
        While True
            OldJob = Nothing

            'critical section
            SyncLock m_LockJobs
                ' Exit While leaves the SyncLock block, which releases the lock.
                If m_JobsToDispose.Count = 0 Then Exit While
                OldJob = m_JobsToDispose.Dequeue
                ' The job may already have been removed from the table, for example on the
                ' ForceRepeat path. ContainsKey avoids depending on Remove for a missing key.
                If m_Jobs.ContainsKey(OldJob.JobKey) Then _
                    m_Jobs.Remove(OldJob.JobKey)
            End SyncLock

            OldJob.Dispose()
            OldJob = Nothing
        End While
    End Sub


    ''' <summary>
    ''' Handles trace control. A request with a JobKey is passed to that job's trace queue, creating
    ''' the job if needed. A request without a JobKey starts, stops, splits or dumps the service's
    ''' shared log. Errors come back as MELRADEXExceptionData with a "possible last message" prefix.
    ''' </summary>
    Public Function ExecuteRequest(ByVal Request As RequestTrace) As MELRADEXExceptionData Implements IMELRADEXFileJrnl.ExecuteRequest
        Dim MELRADEXException As MELRADEXExceptionData
        Dim iScopeLevel As Integer

        Try
            Dim TaskIdPrefix As String
            ' Sets the log task id and the file name prefix the trace will use. An empty display
            ' id uses the service task id and keeps the current prefix. "J55" gives prefix "55
            ' Jrnl", "MFT9" gives "MFT9", and "55" is normalized to "J55", giving "55 Jrnl".
            If (Len(Request.JobDisplayId) = 0) Then
                cMELRADEX.LogTaskId = ServiceLogTaskId
                TaskIdPrefix = cMELRADEX.cMELRADEXLog.LogFileNamePrefix
            Else
                If Request.JobDisplayId.StartsWith("J") Then
                    cMELRADEX.LogTaskId = Request.JobDisplayId
                    TaskIdPrefix = cMELRADEX.LogTaskId.Substring(1) + " Jrnl"
                Else
                    If Request.JobDisplayId.StartsWith("MFT") Then
                        cMELRADEX.LogTaskId = Request.JobDisplayId
                        TaskIdPrefix = cMELRADEX.LogTaskId
                    Else
                        Request.JobDisplayId = "J" + Request.JobDisplayId
                        cMELRADEX.LogTaskId = Request.JobDisplayId
                        TaskIdPrefix = cMELRADEX.LogTaskId.Substring(1) + " Jrnl"
                    End If
                End If
            End If

            iScopeLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ExecuteRequest", -2)

            'display each trace request in the client log
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                ' The request is written to the log before it is acted on, so the log shows each
                ' trace command, including the one that stops it.
                cMELRADEX.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
            End If

            'dispose any old Job classes
            DiscardOldJobClasses()

            With Request
                ' A non-empty JobKey routes the request to one job, and the service-level handling
                ' below is skipped. Exit Try inside the SyncLock releases the lock on the way out.
                If .JobKey <> Nothing Then
                    SyncLock m_LockJobs
                        Dim OldJob As Job = Nothing
                        If m_Jobs.TryGetValue(.JobKey, OldJob) = False Then
                            ' A trace request can arrive before any QueueRequest for the job, so
                            ' the job is created here with the same LockMgrInit trace setup that
                            ' QueueRequest uses.
                            OldJob = New Job(.JobId, .JobKey, .ComServiceId, .JobDisplayId)
                            m_Jobs.Add(Request.JobKey, OldJob)
                            If (m_ServiceTraceFlags And MELRADEXEnums.LogDetailLevels.LockMgrInit) Then
                                'the Job is using a Temp Trace during the Lockmgr Init
                                cMELRADEX.cMELRADEXLog.DetailLevel = m_ServiceTraceFlags
                                cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
                                cMELRADEX.cMELRADEXLog.LogFileNamePrefix = TaskIdPrefix
                                OldJob.TraceWasExplicit = True
                                If m_ServiceUsingWrapTrace Then
                                    cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                                Else
                                    cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                                End If
                            End If
                        End If

                        OldJob.QueueTraceRequest(Request)
                        Exit Try
                    End SyncLock

                ' Service-level start requests record whether later job traces should wrap, and
                ' whether new jobs should open their own trace (the LockMgrInit bit).
                ElseIf .RequestType = RequestTrace.RequestTypes.TraceStart OrElse
                    .RequestType = RequestTrace.RequestTypes.TraceStartWrap Then

                    If .RequestType = RequestTrace.RequestTypes.TraceStartWrap Then
                        m_ServiceUsingWrapTrace = True
                    Else
                        m_ServiceUsingWrapTrace = False
                    End If

                    If .LogDetailLevel And MELRADEXEnums.LogDetailLevels.LockMgrInit Then
                        m_ServiceTraceFlags = m_ServiceTraceFlags Or MELRADEXEnums.LogDetailLevels.LockMgrInit
                    Else
                        m_ServiceTraceFlags = m_ServiceTraceFlags And Not MELRADEXEnums.LogDetailLevels.LockMgrInit
                    End If

                ElseIf .RequestType = RequestTrace.RequestTypes.TraceStop Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        ' LockMgrInit is cleared on TraceStop only while the log is active. A stop
                        ' received when no log is running leaves the bit as it was.
                        m_ServiceTraceFlags = m_ServiceTraceFlags And Not MELRADEXEnums.LogDetailLevels.LockMgrInit
                    End If
                End If

                Select Case .RequestType
                    ' A plain start uses the job/service prefix and no date in the file name,
                    ' switches folders if a new one is given, then opens the log without wrap (0).
                    ' Driver tracing starts for all jobs (Nothing) only if the LockMgrDeep bit is
                    ' set.
                    Case RequestTrace.RequestTypes.TraceStart
                        cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
                        cMELRADEX.cMELRADEXLog.LogFileNamePrefix = TaskIdPrefix
                        TraceSetNewTracePath(.TraceFolder)

                        cMELRADEX.cMELRADEXLog.DetailLevel = CInt(.LogDetailLevel)
                        If (.LogDetailLevel And MELRADEXEnums.LogDetailLevels.MemoryStats) Then
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)

                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("Trace Start received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine),
                                True, True)
                        End If

                        If (.LogDetailLevel And MELRADEXEnums.LogDetailLevels.LockMgrDeep) Then
                            LockManager.LockManagerInstance.StartDriverTraceForJob(Nothing)
                        End If

                    ' A wrapped start keeps the current folder and prefix and opens the log with a
                    ' wrap size of 1000.
                    Case RequestTrace.RequestTypes.TraceStartWrap
                        cMELRADEX.cMELRADEXLog.DetailLevel = CInt(.LogDetailLevel)
                        If (.LogDetailLevel And MELRADEXEnums.LogDetailLevels.MemoryStats) Then
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)

                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("Trace Start Wrap received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine),
                                True, True)
                        End If

                    ' Driver trace is stopped before the log, so its final messages can still be
                    ' written. The task id is closed only if one is set.
                    Case RequestTrace.RequestTypes.TraceStop
                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("Trace Stop received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine),
                                True, True)
                        End If
                        If (.LogDetailLevel And MELRADEXEnums.LogDetailLevels.LockMgrDeep) Then
                            LockManager.LockManagerInstance.StopDriverTraceForJob(Nothing)
                        End If
                        cMELRADEX.cMELRADEXLog.LogStop()
                        cMELRADEX.cMELRADEXLog.MemoryStatsStop()

                        If Len(cMELRADEX.LogTaskId) > 0 Then _
                            cMELRADEX.LogTaskIdClose()

                    ' A split closes the current file and reopens with the new folder and detail
                    ' level, so tracing continues in a new file. The requester is logged once in
                    ' each file.
                    Case RequestTrace.RequestTypes.TraceSplit
                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine),
                                True, True)
                        End If

                        cMELRADEX.cMELRADEXLog.LogStop()
                        TraceSetNewTracePath(.TraceFolder)

                        cMELRADEX.cMELRADEXLog.DetailLevel = CInt(.LogDetailLevel)
                        If (.LogDetailLevel And MELRADEXEnums.LogDetailLevels.MemoryStats) Then
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)

                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine),
                                True, True)
                        End If

                    ' The wrap buffer is written to the given folder. For TraceWrapDumpStop the
                    ' argument is True, and False for TraceWrapDump.
                    Case RequestTrace.RequestTypes.TraceWrapDump, RequestTrace.RequestTypes.TraceWrapDumpStop
                        TraceSetNewTracePath(.TraceFolder)
                        cMELRADEX.cMELRADEXLog.DumpWrapTrace(.RequestType = RequestTrace.RequestTypes.TraceWrapDumpStop)

                    Case Else
                        Throw New ApplicationException("Unrecognized Request Type=" & CInt(.RequestType))
                End Select
            End With

        Catch e As Exception
            MELRADEX_AssertNotify(e, "", "", MsgBoxStyle.Critical)
            MELRADEXException = New MELRADEXExceptionData(e)
            ' The prefix is added in front of the original text, so the caller sees the prefix
            ' message followed by the original message.
            MELRADEXException.Message = MELRADEX_Msg(MELRADEXCommon.Messages._4911_Possible_last_message_) & MELRADEXException.Message
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iScopeLevel)
        End Try

        Return MELRADEXException
    End Function
    ''' <summary>
    ''' Changes the log folder only when a non-empty folder differs from the current one. The open
    ''' file is closed first, because the folder is applied only while no log file is open. For
    ''' example, with LogFolder "C:\T1" and TraceFolder "C:\T2", the log is stopped and LogFolder
    ''' becomes "C:\T2". An empty TraceFolder changes nothing.
    ''' </summary>
    Private Sub TraceSetNewTracePath(ByVal TraceFolder As String)
        cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
        'if this is a new path then close the current file 
        If Len(TraceFolder) > 0 AndAlso
                cMELRADEX.cMELRADEXLog.LogFolder <> TraceFolder Then
            cMELRADEX.cMELRADEXLog.LogStop()
        End If

        'if this is a new file then set log base path
        If Not cMELRADEX.cMELRADEXLog.LogIsOpen AndAlso
                Len(TraceFolder) > 0 Then
            cMELRADEX.cMELRADEXLog.LogFolder = TraceFolder
        End If

    End Sub
    ''' <summary>
    ''' Asks for a job to be disposed later by DiscardOldJobClasses. A job already gone from the
    ''' table, or already queued, is not queued again. Failures are reported but not thrown back to
    ''' the caller.
    ''' </summary>
    Friend Sub QueueJobDispose(ByVal Job As Job)
        Dim iScopeLevel As Integer

        Try
            iScopeLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName + ".QueueJobDispose", -2)

            SyncLock m_LockJobs
                If m_Jobs.ContainsKey(Job.JobKey) AndAlso
                        m_JobsToDispose.Contains(Job) = False Then
                    m_JobsToDispose.Enqueue(Job)
                End If
            End SyncLock

        Catch e As Exception
            MELRADEX_AssertNotify(e, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iScopeLevel)
        End Try
    End Sub
    ''' <summary>
    ''' Same work as ExchangeLockLists, for contracts that need a reply. The return value is always
    ''' Nothing.
    ''' </summary>
    Public Function ExchangeLockListsWithReply(ByVal LockList As LockList) As String Implements IMELRADEXFileJrnl.ExchangeLockListsWithReply
        ExchangeLockLists(LockList)
        Return Nothing
    End Function
    ''' <summary>
    ''' Accepts numbered lock-list blocks from a job and passes them to the lock manager strictly in
    ''' block order. Out-of-order blocks wait in the job's sorted queue. The whole exchange runs
    ''' under m_LockJobs, including the lock manager calls.
    ''' </summary>
    Public Sub ExchangeLockLists(ByVal JobLockList As LockList) Implements IMELRADEXFileJrnl.ExchangeLockLists
        Dim iScopeLevel As Integer

        Try
            cMELRADEX.LogTaskId = ServiceLogTaskId

            iScopeLevel = _
                cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ExchangeLockLists", -2)

            ' A missing list or an empty JobKey is logged and ignored. Nothing is thrown, because
            ' this call has no error result.
            If JobLockList Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg("Missing JobLockList, request ignored.", True, True)
                Exit Try
            End If
            If JobLockList.JobKey = Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg("Missing JobId, request ignored.", True, True)
                Exit Try
            End If

            Dim Job As Job = Nothing

            SyncLock m_LockJobs
                If m_Jobs.TryGetValue(JobLockList.JobKey, Job) = False Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                            String.Format("Ignoring request because job was not found. JobKey={0}", JobLockList.JobKey),
                            True, True)
                    Exit Try
                End If

                ' From here on, log output goes to the job's log, not the service log.
                cMELRADEX.LogTaskId = Job.JobDisplayId

                If Job.Terminate Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                            String.Format("Ignoring request because job is terminating. JobKey={0}", Job.JobKey),
                            True, True)
                    Exit Try
                End If

                If JobLockList.ClientVersion <> Nothing Then Job.ClientVersion = JobLockList.ClientVersion

                ' Block 0 restarts numbering only when nothing is waiting in the queue. A block 0
                ' that arrives while blocks are queued is treated like any other out-of-order
                ' block.
                If JobLockList.BlockNumber = 0 Then
                    'check for new queue before initializing count
                    If Job.LockListQueue Is Nothing OrElse
                            Job.LockListQueue.Count = 0 Then
                        'this block has to be the first in sequence
                        Job.ExpectedLockListBlockNumber = 0
                    End If
                End If

                ' The expected block is processed at once. For example, with
                ' ExpectedLockListBlockNumber 3, block 3 is handed on and the expected number
                ' becomes 4.
                If JobLockList.BlockNumber = Job.ExpectedLockListBlockNumber Then

                    LockManager.LockManagerInstance.ProcessLockListFromJob(JobLockList, Job.JobKey)
                    Job.ExpectedLockListBlockNumber += 1

                Else 'the blocks must be processed in strict order...
                    ' The queue is created only the first time a block arrives out of order.
                    If Job.LockListQueue Is Nothing Then
                        Job.LockListQueue = New SortedList(Of Long, LockList)
                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                        String.Format("LockList out of sequence. Expecting BlockNumber={0:n0}", Job.ExpectedLockListBlockNumber) +
                            Environment.NewLine + JobLockList.ToString,
                        True, True)

                    ' A block number already waiting in the queue is dropped. A number not in the
                    ' queue is stored, even if it is below the expected number; such a block is
                    ' handed on only by the overflow flush below.
                    If Job.LockListQueue.ContainsKey(JobLockList.BlockNumber) Then
                        'This block is a duplicate. Discard it.
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                            "The block received is a duplicate and will be discarded.",
                            True, True)
                    Else
                        'queue this block for later
                        Job.LockListQueue.Add(JobLockList.BlockNumber, JobLockList)
                    End If
                End If

                If Job.LockListQueue IsNot Nothing Then
                    'process any queued LockList items
                    Do While Job.LockListQueue.Count > 0 AndAlso
                        Job.LockListQueue.Keys(0) = Job.ExpectedLockListBlockNumber
                        'this is the next block so process it...
                        LockManager.LockManagerInstance.ProcessLockListFromJob(Job.LockListQueue.Values(0), Job.JobKey)
                        ' The loop drains blocks while the smallest queued key equals the expected
                        ' number. For example, with expected 4 and queued {4,5,7}, blocks 4 and 5
                        ' are processed, the expected number becomes 6, and 7 stays queued.
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            'take a trace snapshot to show the 'recovered' block
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("LockList queued from saved 'out of sequence' BlockNumber={0:n0}",
                                              Job.ExpectedLockListBlockNumber) + Environment.NewLine +
                                    Job.LockListQueue.Values(0).ToString,
                                True, True)
                            ' Writes the wrap buffer so the recovered block appears in the trace
                            ' file.
                            cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
                        End If
                        Job.LockListQueue.Remove(Job.ExpectedLockListBlockNumber)
                        Job.ExpectedLockListBlockNumber += 1
                    Loop

                    'Force the LockList's to be processed if we have more than some number waiting...
                    If Job.LockListQueue.Count > 10 Then
                        ' With 11 or more blocks waiting, the gap is no longer awaited. All queued
                        ' blocks are processed in ascending block order.
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                            "Too many LockList blocks out of sequence. Processing all queued LockList items. ",
                            True, True)
                        For I As Integer = 0 To Job.LockListQueue.Count - 1
                            LockManager.LockManagerInstance.ProcessLockListFromJob(Job.LockListQueue.Values(I), Job.JobKey)
                        Next
                        ' The expected number moves past the highest flushed block but never goes
                        ' back. For example, with expected 6 and queued keys 8 to 18, the expected
                        ' number becomes 19.
                        Job.ExpectedLockListBlockNumber = Math.Max(Job.ExpectedLockListBlockNumber,
                            Job.LockListQueue.Keys(Job.LockListQueue.Count - 1) + 1)
                        Job.LockListQueue.Clear()
                    End If
                End If

            End SyncLock

        Catch e As Exception
            ' Errors are reported locally and not rethrown, because this call sends no reply to
            ' the job.
            MELRADEX_AssertErrAttach(e, "", "")
            cMELRADEX.MELRADEX_DebugNotify(e, "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iScopeLevel)
        End Try
    End Sub

#End Region

#Region " Properties, Enums and Types for the Class "
    ''' <summary>
    ''' The default indexer returns the Volume for a drive letter, creating it on first use.
    ''' Creation checks the volume with GetVolumeInformation on the root ("C" becomes "C:\") and
    ''' accepts only NTFS or ReFS. A failed check throws and caches nothing, so a later call tries
    ''' again.
    ''' </summary>
    Default Friend ReadOnly Property Volume(ByVal DriveLetter As String) As Volume
        Get
            Dim VolumeObj As Volume = Nothing

            Try
                ' The whole check-then-add runs under the mutex, so concurrent callers for the
                ' same letter get the same Volume.
                m_LockVolumes.WaitOne()
                If Not m_Volumes.TryGetValue(DriveLetter, VolumeObj) Then
                    Dim VolumeName As New System.Text.StringBuilder(260)
                    Dim FileSystemName As New System.Text.StringBuilder(260)
                    Dim SerialNumber As Integer
                    Dim MaxComponentLength As Integer
                    Dim FileSystemFlags As FileSystemFeature

                    If Not GetVolumeInformation(
                            DriveLetter & ":\", VolumeName,
                            260,
                            SerialNumber, MaxComponentLength,
                            FileSystemFlags, FileSystemName,
                            260) Then

                        Dim ErrorNum As Integer
                        ErrorNum = Marshal.GetLastWin32Error

                        ' The Win32 error is passed as a negative number. For example, error 5 is
                        ' reported as -5, and a value that is already negative is kept.
                        Throw New MELRADEXException(cMELRADEX, Nothing,
                                       If(ErrorNum < 0, ErrorNum, ErrorNum * -1),  'incorrect but what user really wants...
                                           String.Format("GetVolumeInformation error on Server={0}, Volume={1}",
                                                         MachineName.LocalMachine.DisplayName, DriveLetter & ":"),
                                       MELRADEXCommon.EventSeverity.ErrorExceptionHandled, MELRADEXCommon.EventCategory.OSErrors, "")
                    End If

                    ' The file system name is compared as an exact string, so only "NTFS" and
                    ' "ReFS" are accepted.
                    If FileSystemName.ToString <> "NTFS" AndAlso FileSystemName.ToString <> "ReFS" Then

                        Throw New MELRADEXException(cMELRADEX, Nothing,
                                               0,
                                       String.Format(
                                           MELRADEX_Msg(MELRADEXCommon.Messages._5831_Volume_is__0__Expected_volume_type_NTFS_or_ReFS_) &
                                                     MELRADEX_Msg(MELRADEXCommon.Messages._4910_Server__0__Volume__1_),
                                                     FileSystemName, MachineName.LocalMachine.DisplayName, DriveLetter & ":"),
                                       MELRADEXCommon.EventSeverity.ErrorExceptionHandled, MELRADEXCommon.EventCategory.OSErrors, "")
                    End If

                    VolumeObj = New Volume(DriveLetter)
                    m_Volumes.Add(DriveLetter, VolumeObj)
                End If
            Finally
                ' Released in Finally, so a failed volume check does not leave the mutex held.
                m_LockVolumes.ReleaseMutex()
            End Try

            Return VolumeObj
        End Get
    End Property
#End Region

#Region " Class Constructor "
    ''' <summary>
    ''' Returns the running instance. It is set by the constructor before the lock manager is first
    ''' used.
    ''' </summary>
    Public Shared ReadOnly Property clsMELRADEXFileJrnl() As MELRADEXFileJrnl
        Get
            Return m_clsMELRADEXFileJrnl
        End Get
    End Property
    Private Shared m_clsMELRADEXFileJrnl As MELRADEXFileJrnl


    ''' <summary>
    ''' Builds the service. It binds to the caller's MELRADEXCommon, loads or creates this machine's
    ''' service config, starts the service trace from the arguments and config flags, publishes the
    ''' request handlers on MELRADEXJrnlBus, registers this instance as the shared one, and then
    ''' starts the hosted service. Any failure is reported and rethrown.
    ''' </summary>
    Public Sub New(ByVal ServiceTrace As RequestTrace.RequestTypes,
                   ByVal ServiceTraceFlags As MELRADEXEnums.LogDetailLevels,
                   ByVal clsValriRia As ValriRia,
                   ByVal TraceMemory As Boolean,
                   ByVal CallersMELRADEXCommon As MELRADEXCommon)
        Dim iScopeLevel As Integer
        Try
            ModuleName = "MELRADEXFileJrnl"

            'Set cMELRADEX for classes
            cMELRADEX = CallersMELRADEXCommon
            m_clsMELRADEX = cMELRADEX 'serviceBase

            m_clsValriRia = clsValriRia

            'get service name for trace file...
            Dim ServiceLogName As String
            ServiceLogName = clsValriRia.ServiceName_JrnlService
            ' Set before anything is logged, because every service-level call uses this value as
            ' its log task id.
            ServiceLogTaskId = ServiceLogName

            Dim ServiceConfig As ServiceConfig = clsValriRia.FindOrCreateServiceConfig(
                MachineName.LocalMachine.ComputerName,
                "",
                MFTEnums.AgentConfig_Flags.JrnlServiceConfig,
                MFTEnums.BindingTypes.netTcpBinding,
                MFTEnums.EncryptionTypes.none, 0,
                MFTEnums.Server_ServiceConfigsFlags.ServerReceive)

            'handle trace for the service itself...
            cMELRADEX.LogTaskId = ServiceLogTaskId
            cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
            cMELRADEX.cMELRADEXLog.LogFileNamePrefix = ServiceLogTaskId
            ' A log folder that has already been set is kept. The config's TracePath is used only
            ' when none is set yet.
            If Len(cMELRADEX.cMELRADEXLog.LogFolder) = 0 Then cMELRADEX.cMELRADEXLog.LogFolder = ServiceConfig.TracePath

            ' Config flags add to the caller's flags: TraceLockMgr adds LockMgrInit, so each new
            ' job opens a trace, and TraceDriver adds LockMgrDeep.
            m_ServiceTraceFlags = ServiceTraceFlags
            If ServiceConfig.Flags And MFTEnums.Server_ServiceConfigsFlags.TraceLockMgr Then _
                m_ServiceTraceFlags = m_ServiceTraceFlags Or MELRADEXEnums.LogDetailLevels.LockMgrInit
            If ServiceConfig.Flags And MFTEnums.Server_ServiceConfigsFlags.TraceDriver Then _
                m_ServiceTraceFlags = m_ServiceTraceFlags Or MELRADEXEnums.LogDetailLevels.LockMgrDeep
            cMELRADEX.cMELRADEXLog.DetailLevel = m_ServiceTraceFlags

            If ServiceTrace = RequestTrace.RequestTypes.TraceStart OrElse
                    (ServiceConfig.Flags And MFTEnums.Server_ServiceConfigsFlags.TraceStart) Then
                ' An explicit TraceStart argument or config flag takes priority. Wrapped tracing
                ' (1000) is used only when no plain start applies, and only then is
                ' m_ServiceUsingWrapTrace set.
                cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)

            ElseIf ServiceTrace = RequestTrace.RequestTypes.TraceStartWrap OrElse
                    (ServiceConfig.Flags And MFTEnums.Server_ServiceConfigsFlags.TraceWrapped) Then
                cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                m_ServiceUsingWrapTrace = True
            End If

            If TraceMemory Then
                cMELRADEX.cMELRADEXLog.MemoryStatsStart()
            End If

            ' The scope is pushed after the log may have started, so it is logged. If an earlier
            ' step throws, iScopeLevel is still 0 when Finally pops it.
            iScopeLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", -2)

            'Must be done before the LokVolumeMgr class is instantiated
            RalveTec.MELRADEXJrnlBus.ptrExchangeLockLists = AddressOf ExchangeLockLists
            ' These four delegates must be set before the lock manager is created, per the comment
            ' above. Calls made through MELRADEXJrnlBus then reach this instance's methods.
            RalveTec.MELRADEXJrnlBus.ptrExecuteRequest = AddressOf ExecuteRequest
            RalveTec.MELRADEXJrnlBus.ptrGetServiceStatus = AddressOf GetServiceStatus
            RalveTec.MELRADEXJrnlBus.ptrQueueRequest = AddressOf QueueRequest

            ' Raising both counts to Integer.MaxValue keeps the error counters from reaching a
            ' limit during the service's lifetime.
            cMELRADEX.MELRADEX_ErrorCountMaxCritical = Integer.MaxValue
            cMELRADEX.MELRADEX_ErrorCountWarnings = Integer.MaxValue

            'the following MUST preceed LockManager.LockManagerInstance
            m_clsMELRADEXFileJrnl = Me

            'Turn on "SE_BACKUP_NAME" privilege to read Locked >4GB file using BackupRead API
            If Not LockManager.EnablePrivilege("SeBackupPrivilege") AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg("Failed to enable SeBackupPrivilege", True, True)

            'start service object via interface because its functions are needed by the Base class constructor
            StartService(GetType(ZendaTec.IMELRADEXFileJrnl), ServiceLogName, clsValriRia, Nothing, 0, Nothing)

            ' Driver tracing can be requested by the base class's ServiceConfig, in either of the
            ' two forms checked here.
            If MyBase.ServiceConfig.TraceDriver Then _
                LockManager.LockManagerInstance.StartDriverTraceForJob(Nothing)

            If MyBase.ServiceConfig.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceDriver Then _
                LockManager.LockManagerInstance.StartDriverTraceForJob(Nothing)

        Catch e As Exception
            ' The error is recorded and rethrown, so the host sees that construction failed.
            MELRADEX_AssertErrAttach(e, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iScopeLevel)
        End Try
    End Sub
#End Region


#Region "GetServiceStatus"
    ''' <summary>
    ''' Builds a status record for a client. It reports time and version data, rejects clients whose
    ''' four-part version is below the minimum, and adds volume and job statistics only when the
    ''' client flags include ClientHasKnownToken. The record is always returned; problems are shown
    ''' through its Flags.
    ''' </summary>
    Public Function GetServiceStatus(ByVal JobId As Guid,
                                     ByVal ProgramType As Integer,
                                     ByVal RequestorMachine As String,
                                     ByVal ClientVersionString As String,
                                     ByVal ClientFlags As Integer) As JrnlServiceStatus Implements IMELRADEXFileJrnl.GetServiceStatus

        Dim JrnlServiceStatus As New JrnlServiceStatus
        Dim iScopeLevel As Integer

        Try
            cMELRADEX.LogTaskId = ServiceLogTaskId
            iScopeLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetServiceStatus", -2)

            With JrnlServiceStatus
                .CurrentUTCTime = DateTime.UtcNow
                ' The database zero date is sent as 1 January 1900.
                .DBDateZero = New DateTime(1900, 1, 1)
                .ServiceStartTime = m_ServiceStartTime
                .ServiceVersionString = MELRADEX_AssemblyFileVersion()
                .ServiceVersion = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart
                .ServiceRelease = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
                ' BaseUtcOffset is the standard-time offset, so the value does not change with
                ' daylight saving.
                .TimeZoneUtcOffset = CInt(TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes)

                'Check the version of the Client
                If ClientVersionString.Split(New Char() {"."c}).Length <> 4 Then
                    .Flags = .Flags Or JrnlServiceStatus.JrnlStatus_Flags.ClientVersionError
                    Exit Try
                End If

                Dim ClientVersionBytes() As Byte = cMELRADEX.ParseVersionString(ClientVersionString)
                Dim ClientVersion As Integer = cMELRADEX.BytesToInt(ClientVersionBytes)
                Dim MinClientVersion As Integer = cMELRADEX.BytesToInt(New Byte() {8, 0, 1, 1})
                If cMELRADEX.IsSureSync7 Then
                    MinClientVersion = cMELRADEX.BytesToInt(New Byte() {7, 0, 15, 0})
                End If
                If ClientVersion < MinClientVersion Then
                    .Flags = .Flags Or JrnlServiceStatus.JrnlStatus_Flags.ClientVersionError
                    Exit Try
                End If

                'Initialize the Job Object
                Dim clsJob As Job
                SyncLock m_LockJobs
                    clsJob = Nothing
                    m_Jobs.TryGetValue(JobId, clsJob)
                End SyncLock

                'Set the Volume Information on the service status.
                If ClientFlags And JrnlServiceStatus.JrnlStatus_Flags.ClientHasKnownToken Then
                    ' Volume statistics are read under the mutex. The Volumes list stays unset
                    ' when no volume has been opened yet.
                    Try
                        m_LockVolumes.WaitOne()
                        If m_Volumes.Count > 0 Then
                            .Volumes = New List(Of JrnlVolumeStatistics)
                            For Each Volume As Volume In m_Volumes.Values
                                .Volumes.Add(Volume.GetStatistics)
                            Next
                        End If
                    Catch e As Exception
                        Throw
                    Finally
                        m_LockVolumes.ReleaseMutex()
                    End Try

                    'Set the Statistics for all known Jobs
                    SyncLock m_LockJobs
                        ' Job statistics are read under m_LockJobs. The Jobs list stays unset when
                        ' there are no jobs.
                        If m_Jobs.Count > 0 Then
                            .Jobs = New List(Of JrnlJobStatistics)
                            For Each Job As Job In m_Jobs.Values
                                .Jobs.Add(Job.GetStatistics)
                            Next
                        End If
                    End SyncLock
                End If

            End With

        Catch e As Exception
            ' An exception is reported but not returned. The caller still gets whatever fields
            ' were filled before the failure.
            MELRADEX_AssertNotify(e, "", "", MsgBoxStyle.Critical)
        Finally
            ' The request and the full status reply are logged on every path, including version
            ' rejections.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Concat(
                                      String.Format("Request: ProgramType={0}, RequestorMachine={1}, JobId={2}, " &
                                                    "ClientFlags={3}",
                                        CType(ProgramType, MELRADEXCommon.MELRADEXProgramIds).ToString,
                                        RequestorMachine, JobId.ToString,
                                        CType(ClientFlags, JrnlServiceStatus.JrnlStatus_Flags).ToString),
                                        Environment.NewLine, JrnlServiceStatus.ToString),
                                        True, True)

            cMELRADEX.MELRADEX_RoutinePop(iScopeLevel)
        End Try

        Return JrnlServiceStatus
    End Function

    ''' <summary>
    ''' Gives every current job the same exception object, under m_LockJobs. Jobs created later do
    ''' not receive it.
    ''' </summary>
    Friend Sub PassLockExceptionToJobs(ByVal MELRADEXEx As MELRADEXException)
        SyncLock m_LockJobs
            For Each Job As Job In m_Jobs.Values
                Job.LockException = MELRADEXEx
            Next
        End SyncLock
    End Sub

#End Region

#Region " IDisposable Support "
    ' IDisposable
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Shutdown order matters. Driver tracing and the lock manager are stopped first. Then each
        ' job is taken out of the table under the lock and disposed outside it, the dispose queue
        ' is drained, the volumes are disposed under the mutex, and finally the service host is
        ' aborted.
        Dim iScopeLevel As Integer

        If Not Me.disposedValue Then
            ' Cleanup runs only when called through Dispose() and the shared message layer is
            ' initialized. Otherwise only the disposed flag is set.
            If disposing AndAlso MELRADEXMsgManager4.IsMELRADEXCommonInitialized Then
                Try
                    'Replace for clsMELRADEX.cMELRADEXLog.LogFileNamePrefix=TaskId
                    cMELRADEX.LogTaskId = ServiceLogTaskId

                    iScopeLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose", -2)

                    'stop any pending Driver Trace
                    LockManager.LockManagerInstance.StopDriverTraceForJob(Nothing)

                    'verify that we are not releasing any locks before shut down
                    LockManager.LockManagerInstance.Dispose()

                    'Make sure all QueueJobDispose is complete before disposing the jobs
                    Do
                        ' One job is removed per pass under the lock, and Dispose runs outside it.
                        ' The loop ends when the table is empty.
                        Dim Job As Job = Nothing
                        SyncLock m_LockJobs
                            If m_Jobs.Count = 0 Then Exit Do
                            Job = m_Jobs.Values.ElementAtOrDefault(0)
                            m_Jobs.Remove(m_Jobs.Keys.ElementAtOrDefault(0))
                        End SyncLock
                        Job.Dispose()
                    Loop
                    ' Disposes jobs that were queued for disposal but already removed from the
                    ' table, for example by the ForceRepeat path.
                    DiscardOldJobClasses()

                    m_LockVolumes.WaitOne()
                    'now that all jobs are disposed, there should be no locked files
                    For Each Volume As Volume In m_Volumes.Values
                        ' Volumes are disposed only after every job has been disposed.
                        Volume.Dispose()
                    Next
                    m_Volumes.Clear()
                    m_LockVolumes.ReleaseMutex()

                    m_ServiceHost.Abort()

                Catch e As Exception
                    MELRADEX_AssertNotify(e, "", "", MsgBoxStyle.Critical)
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(iScopeLevel)
                    ' Closes the service log task after the scope is popped, whether or not
                    ' cleanup threw.
                    cMELRADEX.LogTaskIdClose()
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs the full cleanup and tells the garbage collector no finalizer call is needed.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
