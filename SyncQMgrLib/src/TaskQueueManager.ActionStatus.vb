' Decides how many worker threads the queue manager may use, checks whether an incoming file task
' can be absorbed into one that is waiting, running or finished, and reports progress for busy and
' queued requests. MaxThreadPoolSize takes a limit from the processor count or the setter and
' throttles it using a CPU counter, which it samples at most every 10 seconds. MergeRequestActions
' matches requests by node id and case-insensitive file name. It first checks the waiting request
' returned by FindRequest, and only when there is none does it check the busy requests and then
' the completed queue. GetActiveFileCopyStatus and GetQueuedEventStatus read the busy, main and
' delayed queues between LockQueues and UnlockQueues and fill a list owned by the caller. Each
' routine pairs MELRADEX_RoutinePush with MELRADEX_RoutinePop in its Finally block.
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXMsgManager4
Imports MELRADEXEnumLib
Imports ZendaTec
Imports MELRADEXComServiceSetLib

Partial Public Class TaskQueueManager
    Implements IDisposable

#Region "Module Level Vars"

    'These are the request Queues

    Private _MaxThreadPoolSize As Integer
#End Region

    ''' <summary>
    ''' The backing field holds the requested limit, where 0 means automatic. Get returns
    ''' _CalcMaxThreadPoolSize, which only changes during a CPU check or when the field is 0. So a
    ''' positive value assigned through Set reaches callers at the next 10-second check at the
    ''' latest.
    ''' </summary>
    Public Property MaxThreadPoolSize As Integer
        Get
            ' The automatic limit is the processor count capped at 16. For example, 24 logical
            ' processors give 16 and 4 give 4. The setter allows explicit values up to 32.
            If _MaxThreadPoolSize <= 0 Then
                _MaxThreadPoolSize = Environment.ProcessorCount
                If _MaxThreadPoolSize > 16 Then _MaxThreadPoolSize = 16
                _CalcMaxThreadPoolSize = _MaxThreadPoolSize
            End If

            ' A Static local in an instance property keeps its value between calls on this
            ' instance. The 1900 start value makes the first Get sample the CPU at once.
            Static NextCPULimitCheck As DateTime = #1/1/1900#
            'this limiter code is to reduce MaxThreadPool if CPU usage is high (to mitigate MS dedup CPU hit)
            If DateTime.UtcNow >= NextCPULimitCheck Then
                ' The next check time moves forward before the Try, so a counter that keeps
                ' failing is retried only every 10 seconds instead of on every Get.
                NextCPULimitCheck = DateTime.UtcNow.AddSeconds(10)
                Try
                    Dim CPUUsage As Single
                    If m_CPUCounter Is Nothing Then
                        m_CPUCounter = New PerformanceCounter("Processor", "% Processor Time", "_Total")
                        ' A rate counter's first NextValue returns 0, so the first sample cannot
                        ' throttle. The calculated limit starts at the full value.
                        CPUUsage = m_CPUCounter.NextValue()
                        _CalcMaxThreadPoolSize = _MaxThreadPoolSize
                    Else
                        CPUUsage = m_CPUCounter.NextValue()
                        Dim CPULimtedMaxThreadPoolSize As Integer = _MaxThreadPoolSize
                        ' Each branch only lowers the limit. For example, with a limit of 8, CPU
                        ' at 75% gives 4 and CPU at 95% gives 1. With a limit of 3, CPU at 75%
                        ' leaves 3, because every lower branch needs a limit above its own cap.
                        If CPUUsage >= 90 Then
                            CPULimtedMaxThreadPoolSize = 1
                        ElseIf CPUUsage > 80 AndAlso CPULimtedMaxThreadPoolSize > 2 Then
                            CPULimtedMaxThreadPoolSize = 2
                        ElseIf CPUUsage > 70 AndAlso CPULimtedMaxThreadPoolSize > 4 Then
                            CPULimtedMaxThreadPoolSize = 4
                        ElseIf CPUUsage > 60 AndAlso CPULimtedMaxThreadPoolSize > 5 Then
                            CPULimtedMaxThreadPoolSize = 5
                        ElseIf CPUUsage > 50 AndAlso CPULimtedMaxThreadPoolSize > 6 Then
                            CPULimtedMaxThreadPoolSize = 6
                        End If
                        ' A message is logged only when the throttled value differs from the last
                        ' calculated one, so a steady load logs nothing.
                        If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso _CalcMaxThreadPoolSize <> CPULimtedMaxThreadPoolSize Then
                            cMELRADEX.cMELRADEXLog.InsertMsg($"MaxThreadPoolSize limited to {CPULimtedMaxThreadPoolSize:n0} due to CPU utilization of {CPUUsage:n0}%", True, True)
                        End If
                        _CalcMaxThreadPoolSize = CPULimtedMaxThreadPoolSize
                    End If
                Catch ex As Exception
                    ' If sampling fails, _CalcMaxThreadPoolSize keeps its previous value and that
                    ' value is returned.
                    cMELRADEX.MELRADEX_ErrAttach(0, , True, False, -1, False, , , ex)
                End Try
            End If

            Return _CalcMaxThreadPoolSize
        End Get

        Set(value As Integer)
            ' Values are clamped to 0..32. A negative value becomes 0, which the getter treats as
            ' automatic.
            _MaxThreadPoolSize = value
            If _MaxThreadPoolSize > 32 Then
                _MaxThreadPoolSize = 32
            ElseIf _MaxThreadPoolSize < 0 Then
                _MaxThreadPoolSize = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the incoming request needs no queue entry of its own. That happens when it
    ''' duplicates a busy or completed request, or when its queued destination paths were copied
    ''' into the matching waiting request. Every refusal leaves through Exit Function without
    ''' assigning a result, so the Boolean default False is returned.
    ''' </summary>
    Private Function MergeRequestActions(ftRequest As FileTaskRequest) As Boolean
        Dim iRtnRtn As Integer
        Try
            Const cFName As String = "TaskQueueManager.MergeRequestActions"

            ' The value returned by the push is handed to MELRADEX_RoutinePop in Finally, so every
            ' exit, including Exit Function and a rethrow, pops it.
            iRtnRtn = cMELRADEX.MELRADEX_RoutinePush(cFName, -2)

            ' The busy and completed checks run only when this lookup returns Nothing. A waiting
            ' match is handled entirely in the Else branch.
            Dim ftMWaiting As FileTaskRequest = FindRequest(ftRequest.NodeItemId, ftRequest.PrimaryFileName, False)
            If ftMWaiting Is Nothing Then
                'the waiting request is not in the queue or the completed request, so check the busy request Queue
                For Each ftBusy As FileTaskRequest In m_BusyRequests.Values
                    ' Only the first busy request with the same node and file name is examined,
                    ' because every path out of the matching block leaves the function.
                    With ftBusy
                        If .NodeItemId = ftRequest.NodeItemId AndAlso
                            .PrimaryFileName.Equals(ftRequest.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase) Then
                            '12-9-2018: sometimes, the busy request has already removed this file. Then the waiting request should be
                            'processed after the busy request is done

                            Dim busyFileAction As FileTaskRequest.ActionRequests = .FileAction
                            ' A busy request that has reached rqCopyMoveActionComplete is compared
                            ' by its ForwardedFileAction, the action it was carrying out.
                            If busyFileAction = FileTaskRequest.ActionRequests.rqCopyMoveActionComplete Then busyFileAction = .ForwardedFileAction

                            If ftRequest.FileAction <> busyFileAction OrElse ftRequest.SourcePathIdx <> .SourcePathIdx Then
                                'The request is on the busy queue, but the request to add is a rename/delete and we should let it be queued
                                'because that means the busy request might do some error cleanup rather than a simple move/copy
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"Matched busy request, but FileAction or Source is different. FileAction={ftRequest.FileAction}, SourcePathIdx={ftRequest.SourcePathIdx}. ",
                                        True, True)
                                End If
                                ' A different action or source index on the same file returns
                                ' False, so the incoming request is queued separately.
                                Exit Function
                            End If

                            'if all the queued path actions of the waiting request match the busy request then we can drop the waiting request
                            For Each iPath As ActionPath In ftRequest.ActionPaths
                                With iPath
                                    If .ActionResult = ActionPath.ActionResults.arQueued Then
                                        ' Paths are paired by IdxPath in both requests. Requiring
                                        ' equal ActionResult means the busy path must still be
                                        ' arQueued. For folders, size and write times are not
                                        ' compared, only attributes.
                                        Dim bPathMatch As Boolean = (.ActionResult = ftBusy.ActionPaths(.IdxPath).ActionResult AndAlso
                                            .SuperOpenParams.CurAttributes = ftBusy.ActionPaths(.IdxPath).SuperOpenParams.CurAttributes AndAlso
                                            (ftBusy.IsFolder OrElse
                                             (.SuperOpenParams.CurFileSize = ftBusy.ActionPaths(.IdxPath).SuperOpenParams.CurFileSize AndAlso .SuperOpenParams.NewFileSize = ftBusy.ActionPaths(.IdxPath).SuperOpenParams.NewFileSize AndAlso
                                            .SuperOpenParams.NewLastWriteTime = ftBusy.ActionPaths(.IdxPath).SuperOpenParams.NewLastWriteTime AndAlso .SuperOpenParams.CurLastWriteTime = ftBusy.ActionPaths(.IdxPath).SuperOpenParams.CurLastWriteTime)) AndAlso
                                            .SuperOpenParams.NewAttributes = ftBusy.ActionPaths(.IdxPath).SuperOpenParams.NewAttributes)

                                        If Not bPathMatch Then
                                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                                cMELRADEX.cMELRADEXLog.InsertMsg($"Busy request found, but path action is different. ActionResult={iPath.ActionResult}, IdxPath={iPath.IdxPath}. ",
                                                    True, True)
                                            End If
                                            Exit Function
                                        End If
                                    End If
                                End With
                            Next

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Request merged into Busy request. NodeItemId={ftRequest.NodeItemId}, FileName={ftRequest.PrimaryFileName}. ",
                                True, True)
                            ' Every queued path of the incoming request matched the busy one, so
                            ' it is dropped as a duplicate.
                            Return True
                        End If
                    End With
                Next
                'if I reach this point then I did not find the waiting request in the busy queue
                'Now make sure the waiting rename request doesn't exactly match the completed request
                For Each ftComplete As FileTaskRequest In m_CompletedRequestQueue
                    ' Same match rule as the busy loop. Only the first completed request for this
                    ' node and file is examined.
                    With ftComplete
                        If .NodeItemId = ftRequest.NodeItemId AndAlso
                            .PrimaryFileName.Equals(ftRequest.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase) Then

                            If ftRequest.FileAction <> .FileAction OrElse ftRequest.SourcePathIdx <> .SourcePathIdx Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"Completed request found, but FileAction or Source is different. FileAction={ftRequest.FileAction}, SourcePathIdx={ftRequest.SourcePathIdx}. ",
                                        True, True)
                                End If
                                Exit Function
                            End If

                            'make sure the completed request is the same as the waiting request
                            For Each iPath As ActionPath In ftRequest.ActionPaths
                                With iPath
                                    If .ActionResult = ActionPath.ActionResults.arQueued Then
                                        ' The completed path must be arSuccess, and only the new
                                        ' attributes, new size and new write time are compared.
                                        ' Folders compare attributes only.
                                        Dim bPathMatch As Boolean = (ftComplete.ActionPaths(.IdxPath).ActionResult = ActionPath.ActionResults.arSuccess AndAlso
                                            .SuperOpenParams.NewAttributes = ftComplete.ActionPaths(.IdxPath).SuperOpenParams.NewAttributes AndAlso
                                                (ftComplete.IsFolder OrElse (.SuperOpenParams.NewFileSize = ftComplete.ActionPaths(.IdxPath).SuperOpenParams.NewFileSize AndAlso
                                            .SuperOpenParams.NewLastWriteTime = ftComplete.ActionPaths(.IdxPath).SuperOpenParams.NewLastWriteTime)))

                                        If Not bPathMatch Then
                                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                                cMELRADEX.cMELRADEXLog.InsertMsg($"Completed request found, but path action is different. Completed ActionResult={ftComplete.ActionPaths(iPath.IdxPath).ActionResult}. ",
                                                    True, True)
                                            End If
                                            Exit Function
                                        End If
                                    End If
                                End With
                            Next

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Request merged into Completed request. NodeItemId={ftRequest.NodeItemId}, FileName={ftRequest.PrimaryFileName}. ",
                                True, True)
                            Return True
                        End If
                    End With
                Next
            Else
                'if there is a network path and a FTP path for one request but not the other, do not merge
                If ftRequest.HasFtpActionPath OrElse ftMWaiting.HasFtpActionPath Then
                    ' This acts as an exclusive OR. If exactly one of the two requests has an FTP
                    ' path, merging is refused. For example, incoming FTP plus waiting non-FTP
                    ' gives True.
                    Dim nonMatchFtp As Boolean = If(ftRequest.HasFtpActionPath, Not ftMWaiting.HasFtpActionPath, ftMWaiting.HasFtpActionPath)
                    If Not nonMatchFtp Then
                        'first see if one request has a network path but the other doesn't
                        For Each iPath As ActionPath In ftRequest.ActionPaths
                            ' When both requests have FTP paths, any queued non-FTP path in either
                            ' one still blocks the merge. Merging goes ahead only when the queued
                            ' paths on both sides are all FTP.
                            If iPath IsNot Nothing AndAlso Not iPath.IsFTP AndAlso iPath.ActionResult = ActionPath.ActionResults.arQueued Then
                                nonMatchFtp = True
                                Exit For
                            End If
                        Next
                        If Not nonMatchFtp Then
                            For Each iPath As ActionPath In ftMWaiting.ActionPaths
                                If iPath IsNot Nothing AndAlso Not iPath.IsFTP AndAlso iPath.ActionResult = ActionPath.ActionResults.arQueued Then
                                    nonMatchFtp = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    If nonMatchFtp Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg($"Unable to merge Requests due to mix of Ftp and non-Ftp paths. NodeItemId={ftRequest.NodeItemId}, FileName={ftRequest.PrimaryFileName}. ",
                            True, True)
                        End If
                        Exit Function
                    End If
                End If

                'If FileActions or SourcePathIdx differ, then do not merge requests (copy1toNonVolume followed by copy1toVolume will do right thing)
                If ftRequest.FileAction <> ftMWaiting.FileAction OrElse ftRequest.SourcePathIdx <> ftMWaiting.SourcePathIdx OrElse
                        ftRequest.ActionPaths.Count <> ftMWaiting.ActionPaths.Count Then

                    ' Equal action, source index and path count are required because paths are
                    ' later overwritten slot by slot at IdxPath. Equal counts keep that index
                    ' inside both arrays.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Unable to merge Requests due to different FileAction, source, or path count. FileAction={ftRequest.FileAction}, SourcePathIdx={ftRequest.SourcePathIdx}. ",
                    True, True)
                    End If
                    Exit Function
                End If

                'what sub-paths can I merge?
                For Each iPath As ActionPath In ftRequest.ActionPaths
                    With iPath
                        ' Only queued destination paths of the incoming request are merged. Its
                        ' source path and any finished paths leave the waiting request's slots as
                        ' they are.
                        If ftRequest.ActionPaths(.IdxPath).ActionResult = ActionPath.ActionResults.arQueued AndAlso Not ftRequest.ActionPaths(.IdxPath).IsSourcePath Then
                            'merge this action requrest
                            For Each ePath As ActionPath In ftMWaiting.ActionPaths
                                ' Every queued destination of the waiting request is checked,
                                ' including the one in the same slot.
                                With ePath
                                    'only error if a different combination of destination types are being attempted (e.g. network+ftp and ftp, or network then network+ftp)
                                    If Not .IsSourcePath AndAlso .ActionResult = ActionPath.ActionResults.arQueued AndAlso
                                    ftRequest.FileAction <> FileTaskRequest.ActionRequests.rqRenameItemAction AndAlso
                                    CBool(iPath.DestinationTypeFlag And .DestinationTypeFlag) Then

                                        ' The refusal happens when DestinationTypeFlag bits
                                        ' overlap and the action is not a rename. For example,
                                        ' flags 1 and 3 share bit 1 and are refused, while 1 and 2
                                        ' give 0 and the merge continues.
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            cMELRADEX.cMELRADEXLog.InsertMsg($"Unable to merge Requests due to differing destination types. NodeItemId={ftRequest.NodeItemId}, FileName={ftRequest.PrimaryFileName}, DestinationTypeFlags={ iPath.DestinationTypeFlag.ToString}. ",
                                                True, True)
                                        End If
                                        Exit Function
                                    End If
                                End With
                            Next
                            'Merge path into existing request
                            ftMWaiting.ActionPaths(.IdxPath) = iPath
                        End If
                    End With
                Next

                ' Each queued destination of the incoming request has now replaced the ActionPath
                ' at its IdxPath in the waiting request, so that request runs with the newer path
                ' state.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Request merged into queued request. NodeItemId={ftRequest.NodeItemId}, FileName={ftRequest.PrimaryFileName}. ",
                              True, True)
                Return True
            End If 'ftMWaiting is Nothing

        Catch ex As Exception
            ' The exception is recorded and rethrown to the caller. Finally still pops the
            ' routine.
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iRtnRtn)
        End Try
    End Function

    ''' <summary>
    ''' StatusList is ByRef and is created only when there is something to add, so it can come back
    ''' as Nothing. For copy actions the entries come from the servers themselves. Other busy
    ''' requests get a locally built entry with zero byte counts.
    ''' </summary>
    Public Sub GetActiveFileCopyStatus(ByRef StatusList As List(Of FileActionStatus))
        ' The flag remembers whether the previous call on this instance returned entries. It
        ' survives between calls and is read in Finally.
        Static IsPausedPrivate As Boolean
        Dim iRtnRtn As Integer
        Try
            Const cFName As String = "TaskQueueManager.GetActiveFileCopyStatus"

            iRtnRtn = cMELRADEX.MELRADEX_RoutinePush(cFName, -2)

            Dim NotifiedServers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Try
                ' The busy requests are read under the queue lock. UnlockQueues in the inner
                ' Finally releases it before any server is contacted.
                LockQueues()

                For Each ftBusy As FileTaskRequest In m_BusyRequests.Values
                    ' For copy actions, only the names of the servers holding a queued source path
                    ' are collected here. Their progress is fetched after the lock is released.
                    If ftBusy.IsCopyAction Then
                        For iAction As Integer = 0 To UBound(ftBusy.ActionPaths)
                            Dim busyAction As ActionPath = ftBusy.ActionPaths(iAction)
                            If busyAction.ActionResult = ZendaTec.ActionPath.ActionResults.arQueued Then
                                ' The set compares names without regard to case, so each server is
                                ' asked once however many busy copies it serves.
                                If busyAction.IsSourcePath AndAlso Not NotifiedServers.Contains(busyAction.ComServerNameUpper) Then
                                    NotifiedServers.Add(busyAction.ComServerNameUpper)
                                End If
                            End If
                        Next

                    Else
                        ' Requests flagged rfNoProgress are left out of the report entirely.
                        If (ftBusy.Flags And FileTaskRequest.RequestFlags.rfNoProgress) = 0 Then
                            If StatusList Is Nothing Then
                                StatusList = New List(Of FileActionStatus)
                                StatusList.Capacity = 16
                            End If
                            Dim iStatus As New FileActionStatus
                            iStatus.BytesCopied = 0
                            iStatus.BytesTransmitted = 0
                            iStatus.FileSize = 0
                            iStatus.SourceRoot = ""
                            Dim DestList As New List(Of String)
                            For iAction As Integer = 0 To UBound(ftBusy.ActionPaths)
                                With ftBusy.ActionPaths(iAction)
                                    If .IsSourcePath Then
                                        ' Roots are formatted as the server name in brackets
                                        ' followed by the root path.
                                        iStatus.SourceRoot = $"[{ .ComServerName}]{ .RootPath}"
                                    ElseIf .ActionResult = ActionPath.ActionResults.arQueued Then
                                        DestList.Add($"[{ .ComServerName}]{ .RootPath}")
                                    End If
                                End With
                            Next
                            ' If no path is marked as source, the first queued destination is
                            ' shown as the source root.
                            If Len(iStatus.SourceRoot) = 0 Then
                                iStatus.SourceRoot = DestList(0)
                            End If
                            iStatus.DestRoots = DestList.ToArray
                            iStatus.FileAction = ftBusy.FileAction
                            ' Completed copy/move requests report the action they forwarded rather
                            ' than the completion marker.
                            If ftBusy.FileAction = FileTaskRequest.ActionRequests.rqCopyMoveActionComplete Then iStatus.FileAction = ftBusy.ForwardedFileAction
                            iStatus.FileName = ftBusy.PrimaryFileName
                            iStatus.StartTime = ftBusy.TaskStartTime
                            iStatus.SubFolder = ftBusy.Subfolder
                            StatusList.Add(iStatus)
                        End If
                    End If
                Next

            Catch ex As Exception
                Throw
            Finally
                UnlockQueues()
            End Try

            ' These calls run outside the queue lock.
            For Each svrName As String In NotifiedServers
                Dim iItem As Integer

                ' An unknown server name is logged and skipped, and the other servers are still
                ' asked.
                Dim iCOMItem As ComServiceItem = m_ComServiceSet.FindServiceByComputerName(svrName)
                If iCOMItem Is Nothing Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Failed to find ComServiceItem Id={svrName}", True, True)
                Else
                    With iCOMItem
                        ' Only servers with a connected file I/O channel are asked. A failure from
                        ' one server is logged and does not stop the loop.
                        If .FileIOConnected Then
                            Try
                                Dim StatusArr As FileActionStatus() = .GetCopyProgress
                                If StatusArr IsNot Nothing Then
                                    If StatusList Is Nothing Then
                                        StatusList = New List(Of FileActionStatus)
                                        StatusList.Capacity = StatusArr.Length
                                    End If
                                    For iItem = 0 To UBound(StatusArr)
                                        Dim iStatus As FileActionStatus = StatusArr(iItem)
                                        StatusList.Add(StatusArr(iItem))
                                    Next
                                End If
                            Catch ex As Exception
                                cMELRADEX.MELRADEX_ErrAttach(, , True, , , , , , ex)
                            End Try
                        End If
                    End With
                End If

            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            ' This runs even after an exception. If the last call returned entries and this one
            ' found none, StatusList becomes an empty list once instead of Nothing, and the flag
            ' is cleared. For example, a call with 2 entries sets the flag, the next call returns
            ' an empty list, and the call after that returns Nothing.
            If IsPausedPrivate Then
                If StatusList Is Nothing OrElse StatusList.Count = 0 Then
                    IsPausedPrivate = False
                    If StatusList Is Nothing Then StatusList = New List(Of FileActionStatus)
                End If
            End If
            If StatusList IsNot Nothing AndAlso StatusList.Count > 0 Then IsPausedPrivate = True
            cMELRADEX.MELRADEX_RoutinePop(iRtnRtn)
        End Try
    End Sub

    ''' <summary>
    ''' LastQueueCount and LastQueuedPath are ByRef values kept by the caller between calls. They
    ''' let this routine skip the detail list when nothing has changed. The queue lock is held for
    ''' the whole routine and released in Finally.
    ''' </summary>
    Public Sub GetQueuedEventStatus(ByRef StatusList As List(Of FileActionStatus), ByRef LastQueueCount As Integer, ByRef LastQueuedPath As String)
        Dim iRtnRtn As Integer
        Try
            Const cFName As String = "TaskQueueManager.GetQueuedEventStatus"

            iRtnRtn = cMELRADEX.MELRADEX_RoutinePush(cFName, -2)

            Dim queueCnt As Integer
            Dim QueueSize As Integer

            LockQueues()

            ' The reported count leaves out folder requests named SureSyncTempFolder, in both the
            ' main and the delayed queue.
            queueCnt = (From r As FileTaskRequest In Me.m_RequestQueue.Values
                        Where Not r.IsFolder OrElse r.PrimaryFileName <> SureSyncTempFolder
                        Select r.QID).Count
            Dim DelayedQueueCnt As Integer = (From r As FileTaskRequest In m_DelayedRequestQueue
                                              Where Not r.IsFolder OrElse r.PrimaryFileName <> SureSyncTempFolder
                                              Select r.QID).Count
            queueCnt += DelayedQueueCnt

            ' QueueSize counts every request, including temp-folder entries, and is only written
            ' to the log.
            QueueSize = Me.m_RequestQueue.Count + m_DelayedRequestQueue.Count

            ' After this log entry, the detail is rebuilt only when queueCnt differs from
            ' LastQueueCount, or when the head of the main queue (NodeItemId followed by
            ' PrimaryFileName) differs from LastQueuedPath. Otherwise StatusList and both ByRef
            ' values are left as passed in.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"TotalQueued={QueueSize:n0}, CountToReport={queueCnt:n0}, m_DelayedRequestQueue.Count={m_DelayedRequestQueue.Count:n0}",
                                    True, True)

            'If LastQueueCount is zero, that might mean the queue was zero or the status just has not been requested yet
            If LastQueueCount <> queueCnt OrElse (Me.m_RequestQueue.Count > 0 AndAlso LastQueuedPath <> Me.m_RequestQueue.Values(0).NodeItemId & m_RequestQueue.Values(0).PrimaryFileName) Then
                'send a detailed list of up to the first 20 items in the queue

                For Each iRequest As KeyValuePair(Of String, FileTaskRequest) In m_RequestQueue
                    With iRequest.Value
                        ' Entries for the temp folder are skipped here by file name alone,
                        ' matching the name test used in the count.
                        If .PrimaryFileName <> SureSyncTempFolder Then
                            If StatusList Is Nothing Then
                                StatusList = New List(Of FileActionStatus)
                                ' The capacity is sized from the reportable count but never above
                                ' 20. For example, 7 queued gives 7 and 150 gives 20.
                                If queueCnt >= 20 Then
                                    StatusList.Capacity = 20
                                Else
                                    StatusList.Capacity = queueCnt
                                End If
                            End If

                            Dim rStatus As New FileActionStatus
                            rStatus.BytesCopied = 0
                            rStatus.BytesTransmitted = 0
                            rStatus.FileSize = 0
                            Dim DestList As New List(Of String)
                            For i As Integer = 0 To UBound(.ActionPaths)
                                With .ActionPaths(i)
                                    ' Only queued paths are shown. The queued source supplies
                                    ' SourceRoot and, when SuperOpenParams is set, the file size.
                                    ' Other queued paths become destination roots.
                                    If .ActionResult = ActionPath.ActionResults.arQueued Then
                                        If .IsSourcePath Then
                                            rStatus.SourceRoot = $"[{ .ComServerName}]{ .RootPath}"
                                            If .SuperOpenParams IsNot Nothing Then rStatus.FileSize = .SuperOpenParams.CurFileSize
                                        Else
                                            DestList.Add($"[{ .ComServerName}]{ .RootPath}")
                                        End If
                                    End If
                                End With
                            Next
                            rStatus.DestRoots = DestList.ToArray
                            rStatus.FileAction = .FileAction
                            rStatus.FileName = .PrimaryFileName
                            ' For a queued request, StartTime is when it is scheduled to be
                            ' processed, not when it started.
                            rStatus.StartTime = .WhenToProcess
                            rStatus.SubFolder = .Subfolder
                            StatusList.Add(rStatus)
                            ' The main queue contributes at most 20 entries, taken in its
                            ' enumeration order.
                            If StatusList.Count >= 20 Then Exit For
                        End If
                    End With
                Next


                ' Delayed requests are added after the main-queue entries and mapped the same way.
                For Each iRequest As FileTaskRequest In m_DelayedRequestQueue
                    With iRequest
                        If .PrimaryFileName <> SureSyncTempFolder Then
                            If StatusList Is Nothing Then
                                StatusList = New List(Of FileActionStatus)
                                If queueCnt >= 20 Then
                                    StatusList.Capacity = 20
                                Else
                                    StatusList.Capacity = queueCnt
                                End If
                            End If

                            Dim rStatus As New FileActionStatus
                            rStatus.BytesCopied = 0
                            rStatus.BytesTransmitted = 0
                            rStatus.FileSize = 0
                            Dim DestList As New List(Of String)
                            For i As Integer = 0 To UBound(.ActionPaths)
                                With .ActionPaths(i)
                                    If .ActionResult = ZendaTec.ActionPath.ActionResults.arQueued Then
                                        If .IsSourcePath Then
                                            rStatus.SourceRoot = $"[{ .ComServerName}]{ .RootPath}"
                                            If .SuperOpenParams IsNot Nothing Then rStatus.FileSize = .SuperOpenParams.CurFileSize
                                        Else
                                            DestList.Add($"[{ .ComServerName}]{ .RootPath}")
                                        End If
                                    End If
                                End With
                            Next
                            rStatus.DestRoots = DestList.ToArray
                            rStatus.FileAction = .FileAction
                            rStatus.FileName = .PrimaryFileName
                            rStatus.StartTime = .WhenToProcess
                            rStatus.SubFolder = .Subfolder
                            StatusList.Add(rStatus)
                            If StatusList.Count >= 20 Then Exit For
                        End If
                    End With
                Next

                ' The new count and head are stored so the next call can tell whether anything
                ' changed.
                LastQueueCount = queueCnt
                'check for an empty queue
                If LastQueueCount > 0 AndAlso Me.m_RequestQueue.Count > 0 Then
                    LastQueuedPath = Me.m_RequestQueue.Values(0).NodeItemId & m_RequestQueue.Values(0).PrimaryFileName
                Else
                    LastQueuedPath = ""
                End If
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iRtnRtn)
            ' The queue lock taken above is released here on every exit.
            UnlockQueues()
        End Try
    End Sub


End Class
