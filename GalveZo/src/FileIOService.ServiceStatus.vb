' Answers client status queries and reacts to ServiceSet connection and copy-block events for the
' file I/O service. GetServiceStatus fills an IOServiceStatus with time, version, OS, time-zone
' and feature-flag data. For most caller types it also refreshes the matching job's
' LastJobReference and builds a trace snapshot of the job, browse, request, file-task and
' copy-block collections, taking each collection's lock in turn. Copy-block events are either
' queued (received, or forwarded back for return) or routed to the local FileTask whose current
' request they belong to. Copy-block tasks kept for remote origins are removed from their
' dictionary under m_CopyBlockTasksLock and disposed only after that lock is released.
Imports System
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports Microsoft.Win32
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXMsgManager4.MELRADEXMsgManager4
Imports ZendaTec
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports MELRADEXEnumLib

Partial Public Class FileIOService
    Inherits AltaNix.MELRADEXServiceBase
    Implements IFileIOService, IUdpFileIOService, IDisposable


#Region "Private Data Section"

    ''' <summary>
    ''' Pending requests awaiting return, ordered by priority; only its Count is read here, for the
    ''' status trace.
    ''' </summary>
    Private m_RequestsToReturnPool As PriorityQueue(Of RequestToReturn)
    ''' <summary>
    ''' Reported unchanged as ServiceStartTime in every status reply.
    ''' </summary>
    Private m_ServiceStartTime As Date

    ''' <summary>
    ''' Copy-block tasks serving remote origins, keyed by the origin file task id; read and changed
    ''' only while holding m_CopyBlockTasksLock.
    ''' </summary>
    Private m_CopyBlockTasksForRemotes As Dictionary(Of Guid, CopyBlockTask)
    Private m_CopyBlockTasksLock As Object

    ''' <summary>
    ''' Shared lock held while m_JobStates is enumerated and LastJobReference is updated in
    ''' GetServiceStatus.
    ''' </summary>
    Friend Shared JobStatesLock As Object

    Private WithEvents m_ServiceSet As ComServiceSet

#End Region

#Region "Public Read-only Property Section"

    ''' <summary>
    ''' The Catch only reports the exception, so the caller always gets ServiceStatus back, holding
    ''' whatever fields were filled before any failure.
    ''' </summary>
    Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus Implements IFileIOService.GetServiceStatus, IUdpFileIOService.GetServiceStatus
        cMELRADEX.LogTaskId = m_ServiceLogTaskId
        Dim RoutineId As Integer
        Dim SourceId As Guid
        Dim ServiceStatus As New IOServiceStatus
        ' The integer is cast without validation; a value that matches no enum member simply falls
        ' into the Case Else branch below.
        Dim ePgmType As MELRADEXProgramIds = CType(ProgramType, MELRADEXProgramIds)
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetServiceStatus")
            Dim SourceMachine As String = ""
            Dim SessionId As String = ""

            ' The returned source item saves the current WCF operation context under SourceId, so
            ' later work can reach this caller.
            Dim SourceServiceItem = ExtractHeaderValues(SourceId, SessionId, SourceMachine)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}", SourceMachine, SourceId, SessionId))
            End If

            SourceServiceItem.SaveOperationContext(OperationContext.Current, SourceId)

            With ServiceStatus
                .CurrentUTCTime = Date.UtcNow
                .DBDateZero = New Date(1900, 1, 1)
                .RDCVersion = MELRADEXServerInfo.RDCVersion(.MinimumRDCVersion)
                .OSVersionString = Environment.OSVersion.Version.ToString
                .ServiceStartTime = m_ServiceStartTime
                .ServiceVersionString = MELRADEX_AssemblyFileVersion()
                ' Major and minor parts of the running assembly's file version; the version info
                ' is read separately for each of the two fields.
                .ServiceVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart
                .ServiceRelease = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart

                ' Flags start at zero and bits are ORed in; with the locking driver present and
                ' NumActiveFileCopies equal to MaxActiveFileCopies, both bits end up set.
                .SystemFeatureFlags = 0
                If IsLockingDriverPresent() Then .SystemFeatureFlags = .SystemFeatureFlags Or IOServiceStatus.SystemFeatures.NTFSLockInstalled
                If NumActiveFileCopies >= MaxActiveFileCopies Then .SystemFeatureFlags = .SystemFeatureFlags Or IOServiceStatus.SystemFeatures.ServiceThrottleDisabled
                ' BaseUtcOffset ignores daylight saving, so a zone at UTC-5 reports -300 minutes
                ' all year.
                .TimeZoneUtcOffset = CInt(TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes)
            End With

            ' Discovery and the file-copy console neither refresh job state nor produce the trace
            ' snapshot.
            Select Case ePgmType
                Case MELRADEXProgramIds.MELRADEXDiscoveryExe, MELRADEXProgramIds.MELRADEXFileCopyConsoleExe
                    'We don't need to save this info for these programs.
                Case Else
                    Dim JobState As JobStateItem = Nothing
                    Dim TraceStatuses As New StringBuilder(2048)
                    With TraceStatuses
                        SyncLock JobStatesLock
                            .AppendFormat("JobStates.Count={0:n0}, RequesterMachine={1}, {2}={3:n0}", m_JobStates.Count,
                                          RequestorMachine, NameOf(NumActiveFileCopies), NumActiveFileCopies)
                            For Each JS As JobStateItem In m_JobStates.Values
                                ' A job whose id matches has LastJobReference stamped with the
                                ' current UTC time and becomes JobState; if several entries match,
                                ' the last one wins. The loop still visits every entry so each job
                                ' gets its own trace lines.
                                If (JS.JobId = JobId) AndAlso
                                   (ePgmType <> MELRADEXProgramIds.MELRADEXDiscoveryExe) AndAlso
                                   (ePgmType <> MELRADEXProgramIds.MELRADEXFileCopyConsoleExe) Then
                                    JS.LastJobReference = Date.UtcNow
                                    JobState = JS
                                End If
                                .Append(Environment.NewLine)
                                .Append(Environment.NewLine)
                                .AppendFormat("JobDisplayId={0}, JobId={1}, MaxDataBlocksize={2:n0}, MaxNetLoad={3}%" & Environment.NewLine &
                                              "    PeakBandwidth={4:n0}K/Sec, LastJobReference.ToLocalTime={5}",
                                              JS.JobDisplayId, JS.JobId.ToString,
                                              JS.MaxDataBlocksize,
                                              JS.MaxNetLoad,
                                              JS.PeakBandwidth,
                                              JS.LastJobReference.ToLocalTime)
                            Next
                        End SyncLock
                        .Append(Environment.NewLine)
                        ' Each collection is counted under its own lock, so the counts are not one
                        ' atomic snapshot across collections.
                        SyncLock m_BrowseLock
                            .AppendFormat("m_BrowseItems.Count={0:n0}", m_BrowseItems.Count)
                        End SyncLock
                        .AppendFormat(", m_ReceivedRequestQueue.Count={0:n0}", m_ReceivedRequestQueue.Count)
                        .AppendFormat(", m_RequestsToReturnPool.Count={0:n0}", m_RequestsToReturnPool.Count)

                        SyncLock FileCopyProgressLock
                            ' The extra blank line is added only when tasks follow, separating the
                            ' task list from the counts above.
                            If m_FileTaskPool.Count > 0 Then .Append(Environment.NewLine)
                            .Append(Environment.NewLine)
                            .AppendFormat("m_FileTaskPool.Count={0:n0}", m_FileTaskPool.Count)
                            ' Per-task detail is written only in debug mode, or when the caller's
                            ' job was found and log DetailLevel has bit 512 set; DetailLevel 513
                            ' qualifies, 256 does not.
                            If cMELRADEX.DebugMode OrElse
                               ((JobState IsNot Nothing) AndAlso ((cMELRADEX.cMELRADEXLog.DetailLevel And 512) <> 0)) Then
                                For Each FileTask As FileTask In m_FileTaskPool.Values
                                    .Append(Environment.NewLine)
                                    .Append(FileTask.ToString)
                                Next
                            End If
                        End SyncLock

                        SyncLock m_CopyBlockTasksLock
                            If m_CopyBlockTasksForRemotes.Count > 0 Then .Append(Environment.NewLine)
                            .Append(Environment.NewLine)
                            .AppendFormat("m_CopyBlockTasksForRemotes.Count={0:n0}", m_CopyBlockTasksForRemotes.Count)
                            If cMELRADEX.DebugMode OrElse
                               ((JobState IsNot Nothing) AndAlso ((cMELRADEX.cMELRADEXLog.DetailLevel And 512) <> 0)) Then
                                For Each CopyBlockTask As CopyBlockTask In m_CopyBlockTasksForRemotes.Values
                                    .Append(Environment.NewLine)
                                    .Append(CopyBlockTask.ToString)
                                Next
                            End If
                        End SyncLock

                        If cMELRADEX.DebugMode OrElse
                           ((JobState IsNot Nothing) AndAlso ((cMELRADEX.cMELRADEXLog.DetailLevel And 512) <> 0)) Then
                            .Append(Environment.NewLine)
                            .Append(Environment.NewLine)
                            .Append(FileIOItem.TraceClassList)
                        End If
                    End With

                    ' Under the same condition the trace is logged; otherwise the built text is
                    ' discarded and only the Finally summary is written.
                    If cMELRADEX.DebugMode OrElse
                       ((JobState IsNot Nothing) AndAlso ((cMELRADEX.cMELRADEXLog.DetailLevel And 512) <> 0)) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(TraceStatuses.ToString)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Reported without rethrowing so a status request never fails at the caller.
            MELRADEX_AssertNotify(ex)
        Finally
            ' Runs on both paths, logging the requester's program type and job id together with
            ' the full status returned.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Requester ProgramType={0}, RequesterJobId={1}", ePgmType.ToString, JobId.ToString) & Environment.NewLine &
                                       ServiceStatus.ToString)
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return ServiceStatus
    End Function

    ''' <summary>
    ''' Checks once whether the SPIMFltr service key exists under HKLM and caches the answer. The
    ''' Static locals belong to this instance, so the cache lasts as long as the object. The flag is
    ''' set before the lookup, so if the lookup throws, later calls return False without retrying.
    ''' </summary>
    Private Function IsLockingDriverPresent() As Boolean
        Const ProcName As String = NameOf(IsLockingDriverPresent)
        Static IsLockingDriverPresentImplemented As Boolean
        Static IsLockingDriverPresentValue As Boolean
        Static IsLockingDriverPresentLock As New Object
        Dim RoutineId As Integer
        SyncLock IsLockingDriverPresentLock
            If IsLockingDriverPresentImplemented Then
                Return IsLockingDriverPresentValue
            End If
            IsLockingDriverPresentImplemented = True

            Try
                RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & ProcName)
                ' Opened read-only; only the existence of the key matters, and no values are read.
                Dim RegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\SPIMFltr", False)
                If RegKey IsNot Nothing Then
                    IsLockingDriverPresentValue = True
                    RegKey.Dispose()
                    RegKey = Nothing
                End If
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
            Finally
                ' Setting the return value in Finally gives the same result on normal and
                ' exception paths.
                IsLockingDriverPresent = IsLockingDriverPresentValue
                cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            End Try
        End SyncLock

    End Function

#End Region

    ''' <summary>
    ''' Enables one named privilege on the thread's impersonation token when there is one, otherwise
    ''' on the process token, and returns True only when AdjustTokenPrivileges leaves last error 0.
    ''' Every failure path before that returns False. The token handle is closed in Finally, and
    ''' exceptions are rethrown after being attached.
    ''' </summary>
    Private Function EnablePrivilege(PrivilegeName As String, ServerName As String) As Boolean
        Const ProcName As String = NameOf(EnablePrivilege)

        Dim RoutineId As Integer
        Dim hToken As IntPtr = IntPtr.Zero
        Dim TP As WinAPIs.TOKEN_PRIVILEGES
        Dim ReturnCode As Integer
        EnablePrivilege = False

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & ProcName)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Enabling privilege {0} on {1}", PrivilegeName, ServerName))
            End If

            'First check to see if the thread already impersonating someone because a thread can only have one token at a time. Check OpenAsSelf must be TRUE.

            If WinAPIs.OpenThreadToken(WinAPIs.GetCurrentThread(), WinAPIs.TOKEN_ADJUST_PRIVILEGES Or WinAPIs.TOKEN_QUERY, True, hToken) = False Then
                ' The error is read straight after the failing call, before any other API call can
                ' overwrite it.
                ReturnCode = Marshal.GetLastWin32Error()
                Const ERROR_NO_TOKEN As Integer = 1008
                ' Any error other than ERROR_NO_TOKEN returns False; ERROR_NO_TOKEN only means the
                ' thread is not impersonating, so the process token is tried instead.
                If ReturnCode <> ERROR_NO_TOKEN Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("OpentThreadToken error=0x{0:x} {1}", ReturnCode, DecodeAPIError(ReturnCode)))
                    End If
                    Exit Function
                End If

                'If the current thread isn't impisonating someone, then the ApiCall returns error 1008 and you must use OpenProcessToken.
                If WinAPIs.OpenProcessToken(Process.GetCurrentProcess().Handle, WinAPIs.TOKEN_ADJUST_PRIVILEGES Or WinAPIs.TOKEN_QUERY, hToken) = False Then
                    ReturnCode = Marshal.GetLastWin32Error()
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("OpenProcessToken error=0x{0:x} {1}", ReturnCode, DecodeAPIError(ReturnCode)))
                    End If
                    Exit Function
                End If
            End If

            'Now you can look up and then set the LUID value.

            If WinAPIs.LookupPrivilegeValue(ServerName, PrivilegeName, TP.TheLuid) = False Then
                ReturnCode = Marshal.GetLastWin32Error()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("LookupPrivilegeValue error={0:x} {1}", ReturnCode, DecodeAPIError(ReturnCode)))
                End If
            Else
                ' A count of 1 tells the API that TP carries exactly one LUID and attributes pair.
                TP.PrivilegeCount = 1
                TP.Attributes = WinAPIs.SE_PRIVILEGE_ENABLED

                'Enable the privilege that was just looked up by adjusting the privleges of
                'Your hToken. As per documentation, the success or failure return value of
                'AdjustTokenPrivileges is deceptive. To determine success or failure, you
                'must check Marshal.GetLastWin32Error after each call to this API. You should
                'not rely on the return value of AdjustTokenPrivileges for success or failure
                'even if that return value is non-zero. A non-zero return value does not
                'necessarily mean success either. You must always check Marshal.GetLastWin32Error.

                WinAPIs.SetLastError(0)

                ' The last error was cleared just before this call, so a non-zero code here comes
                ' from this call and not from an earlier one. It also catches the case where the
                ' call returns success without assigning the privilege.
                WinAPIs.AdjustTokenPrivileges(hToken, False, TP, 0, IntPtr.Zero, IntPtr.Zero)
                ReturnCode = Marshal.GetLastWin32Error()
                If (ReturnCode <> 0) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AdjustTokenPrivileges error=0x{0:x} {1}", ReturnCode, DecodeAPIError(ReturnCode)))
                    End If
                    Exit Function
                End If

                EnablePrivilege = True

            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            ' Rethrows the original exception after attaching it; Finally still closes the token
            ' handle.
            Throw
        Finally
            If hToken <> IntPtr.Zero Then
                WinAPIs.CloseHandle(hToken)
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Function

    ''' <summary>
    ''' Logs the new connection and hands its server name and throughput limits to the throttle.
    ''' LimitPercentOfNet is a fraction, logged times 100, so 0.25 appears as 25%. The caller's
    ''' LogTaskId is restored in Finally so the event thread's log context is left unchanged.
    ''' </summary>
    Private Sub m_ServiceSet_ConnectionEstablished(ServiceItem As ComServiceItem)
        Dim RoutineId As Integer
        Dim SaveLogTaskId = cMELRADEX.LogTaskId
        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".m_ServiceSet_ConnectionEstablished")

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connection established to '{0}'. LimitBytesPerMS={1:n0}, LimitPercentOfNet={2:n0}%",
                                                      ServiceItem.DisplayTraceName, ServiceItem.LimitBytesPerMS, ServiceItem.LimitPercentOfNet * 100))
            End If
            MELRADEXThrottleLib.MELRADEXThrottle.cMELRADEXThrottle.SaveConnectionInfo(ServiceItem.ComServerNameUpper, ServiceItem.LimitBytesPerMS, ServiceItem.LimitPercentOfNet, cMELRADEX)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.LogTaskId = SaveLogTaskId
        End Try
    End Sub

    ''' <summary>
    ''' Notifies every FileTask of the lost connection, each on its own task. This keeps the
    ''' per-task handling outside FileCopyProgressLock and lets the event handler return without
    ''' waiting.
    ''' </summary>
    Private Sub m_ServiceSet_ConnectionLost(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, exMELRADEX As DorleTra.MELRADEXException, ServiceName As String)
        Const ProcName As String = NameOf(m_ServiceSet_ConnectionLost)

        Dim RoutineId As Integer
        Dim SaveLogTaskId = cMELRADEX.LogTaskId
        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & ProcName)

            If exMELRADEX IsNot Nothing AndAlso
               cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(ServiceItem.ComServerName & " " & ServiceName & ": " & Environment.NewLine & exMELRADEX.ToString)
            End If

            SyncLock FileCopyProgressLock
                For Each FileTask As FileTask In m_FileTaskPool.Values
                    Task.Factory.StartNew(Sub() FileTask.CopyBlockServiceConnectionLost(ServiceItem, exMELRADEX))
                Next
            End SyncLock

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.LogTaskId = SaveLogTaskId
        End Try
    End Sub

    ''' <summary>
    ''' Log entries are tagged with the request's JobDisplayId for the duration of the event and
    ''' restored afterwards.
    ''' </summary>
    Private Sub ServiceSet_CopyBlockEvent(Request As FileTaskRequest)
        Const ProcName As String = NameOf(ServiceSet_CopyBlockEvent)

        Dim RoutineId As Integer
        Dim SaveLogTaskId = cMELRADEX.LogTaskId
        Try
            cMELRADEX.LogTaskId = Request.JobDisplayId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & ProcName)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("CopyBlockEvent received: " & Environment.NewLine & Request.ToString)
            End If

            If Request.FileAction = FileTaskRequest.ActionRequests.CopyBlockEvent Then
                ' A forwarded request gets its original action restored from ForwardedFileAction
                ' and is marked ForwardedComplete. It then goes to the return queue instead of
                ' being processed here again.
                If (Request.Flags And FileTaskRequest.RequestFlags.ServiceSetForwardedRequest) <> 0 Then
                    'When ServiceSets forwards a request, it doesn't have an originating CompToServiceIO to
                    'field the response. To handle this, the originating server saves the request and forwards
                    'the request with the ForwardedServerName. When the forwarded request arrives, this server
                    'needs to detour the request back through the requester by setting up a return trip through
                    'the requester's ServiceSets server.
                    'Processing the request as is would result in the receiving server trying to set up an unnecessary
                    'outbound connection to itself via a new ServiceSets client. In testing, this resulted in the responses
                    'getting forwarded to the original service which had been terminated.
                    'Let's do the forwarding.
                    Request.FileAction = Request.ForwardedFileAction
                    Request.Flags = Request.Flags Or FileTaskRequest.RequestFlags.ForwardedComplete
                    Dim RTRItem As New RequestToReturn With {.Request = Request}
                    QueueRequestForReturn(RTRItem)
                Else
                    ' Copy-block requests that were not forwarded enter the normal
                    ' received-request queue.
                    QueueReceivedRequest(Request)
                End If
            Else
                ' Other actions are meant for a FileTask on this server, found by
                ' DestinationFileTaskId while holding FileCopyProgressLock.
                Dim DestTask As FileTask = Nothing
                SyncLock FileCopyProgressLock
                    If Not m_FileTaskPool.TryGetValue(Request.DestinationFileTaskId, DestTask) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CopyBlockEvent ignored. Could not locate target FileTask {0}", Request.OriginFileTaskId))
                        End If
                        Exit Sub
                    End If
                    ' A task that is not working on any request drops the event.
                    If DestTask.CurrentFileTaskRequest Is Nothing Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CopyBlockEvent {0} ignored. CurrentFileTaskRequest is nothing", Request.OriginFileTaskId))
                        End If
                        Exit Sub
                    End If
                End SyncLock

                ' The event must belong to the destination's current request. That request is
                ' identified by its parent id, or by its own RequestId when the parent is
                ' Guid.Empty. For example, a top-level request with RequestId R accepts only
                ' events whose ParentRequestId is R; events for older requests are dropped.
                Dim DestRequestId As Guid = DestTask.CurrentFileTaskRequest.ParentRequestId
                If DestRequestId = Guid.Empty Then DestRequestId = DestTask.CurrentFileTaskRequest.RequestId

                If DestRequestId <> Request.ParentRequestId Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CopyBlockEvent ignored. Destination FileTask {0} not processing expected request.",
                                                             Request.DestinationFileTaskId))
                    End If
                    Exit Sub
                End If

                ' Pause and resume go to the writer control, errors to the error handler, and
                ' resend requests pass the sequence number, the uppercased server name and whether
                ' the block type has the IOService bit. Anything else is queued to the task.
                If Request.FileAction = FileTaskRequest.ActionRequests.PauseWriter OrElse
                   Request.FileAction = FileTaskRequest.ActionRequests.ResumeWriter Then
                    DestTask.PauseOrResumeDestWriter(Request, False)
                ElseIf Request.FileAction = FileTaskRequest.ActionRequests.ErrorReturnedFromRemoteFileAction Then
                    DestTask.CopyBlockErrorReturned(Request)
                ElseIf Request.FileAction = FileTaskRequest.ActionRequests.ResendFileBlock Then
                    DestTask.ResendFileBlock(Request.Buffer.SequenceNumber, Request.ComServerNameUpper.ToUpperInvariant,
                                                            (Request.Buffer.BlockType And FileIOItem.FileIOHeaderItem.BlockTypes.IOService) <> 0)
                Else
                    DestTask.EnqueInterTaskRequest(Request)
                End If
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            ' Buffered log lines are flushed on every exit path, including the early returns for
            ' ignored events.
            cMELRADEX.cMELRADEXLog.FlushBufferedLines()
            cMELRADEX.LogTaskId = SaveLogTaskId
        End Try
    End Sub
    ''' <summary>
    ''' Removes the copy-block task for one origin under the lock and disposes it after the lock is
    ''' released; an unknown id does nothing.
    ''' </summary>
    Friend Sub TerminateCopyBlockTask(OriginTaskId As Guid)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TerminateCopyBlockTask")

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Releasing CopyBlockTasks for OriginTaskId={0}", OriginTaskId.ToString))
            End If

            Dim CopyBlockTaskToDispose As CopyBlockTask = Nothing
            SyncLock m_CopyBlockTasksLock
                If m_CopyBlockTasksForRemotes.TryGetValue(OriginTaskId, CopyBlockTaskToDispose) Then
                    m_CopyBlockTasksForRemotes.Remove(OriginTaskId)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removed CopyBlockTask for OriginFileTaskId={0}, m_CopyBlockTasksForRemotes.Count={1:n0}",
                                                              OriginTaskId, m_CopyBlockTasksForRemotes.Count))
                    End If
                End If
            End SyncLock

            If CopyBlockTaskToDispose IsNot Nothing Then
                CopyBlockTaskToDispose.Dispose()
                CopyBlockTaskToDispose = Nothing
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub
    ''' <summary>
    ''' Removes and disposes every copy-block task whose JobState is this same object; matching is
    ''' by reference, not by JobId. Each pass removes one entry and leaves the For Each at once,
    ''' because the dictionary cannot be changed while its Values are being enumerated. Passes
    ''' repeat until one finds no match.
    ''' </summary>
    Friend Sub TerminateCopyBlockTasksForJob(JobState As JobStateItem)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TerminateCopyBlockTasksForJob")

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Releasing CopyBlockTasks for JobDisplayId={0}, JobId={1}",
                                                     JobState.JobDisplayId, JobState.JobId))
            End If

            Do
                Dim CopyBlockTaskToDispose As CopyBlockTask = Nothing
                SyncLock m_CopyBlockTasksLock
                    For Each CopyBlockTask As CopyBlockTask In m_CopyBlockTasksForRemotes.Values
                        If CopyBlockTask.JobState Is JobState Then
                            m_CopyBlockTasksForRemotes.Remove(CopyBlockTask.OriginFileTaskId)
                            CopyBlockTaskToDispose = CopyBlockTask
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removed CopyBlockTask for OriginFileTaskId={0}, " &
                                                                     "m_CopyBlockTasksForRemotes.Count={1:n0}",
                                                                      CopyBlockTask.OriginFileTaskId, m_CopyBlockTasksForRemotes.Count))
                            End If
                            Exit For
                        End If
                    Next
                End SyncLock

                If CopyBlockTaskToDispose IsNot Nothing Then
                    ' Copied into locals on each pass so every queued dispose captures its own
                    ' task and the current log id; the background thread then logs under that id.
                    Dim TaskToDispose As CopyBlockTask = CopyBlockTaskToDispose
                    Dim DisposeLogTaskId As String = cMELRADEX.LogTaskId
                    'This must be queued as a task because a deadlock can occur writing to the service.
                    Task.Factory.StartNew(Sub()
                                              cMELRADEX.LogTaskId = DisposeLogTaskId
                                              TaskToDispose.Dispose()
                                          End Sub,
                        Threading.Tasks.TaskCreationOptions.LongRunning)
                Else
                    Exit Do
                End If
            Loop


        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Tells the service set that this request id was aborted; failures are only reported and do
    ''' not reach the caller.
    ''' </summary>
    Public Sub RemoveRequestFromServiceWaitQueue(request As FileTaskRequest)

        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveRequestFromServiceWaitQueue")
            m_ServiceSet.FileIORequestAborted(request.RequestId)

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

End Class
