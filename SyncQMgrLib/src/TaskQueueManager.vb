' Keeps the queues of file-task requests for the synchronizer. New requests are indexed per file
' and per node, merged into matching queued work when allowed, and then either parked on a delayed
' list or added to a time-ordered request queue whose waiters are signalled. Requests parked far
' in the future for a relation index are brought forward to now when that path is restored. A
' dequeued request is split by target server into one request per service and handed to worker
' threads. One mutex, taken through LockQueues and UnlockQueues, guards the queues and indexes,
' and SendRequestToService expects it to be held on entry and releases it itself.
Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Runtime.InteropServices
Imports MELRADEXComServiceSetLib
Imports DorleTra
Imports ZendaTec
Imports SyncDBLib.DBTables
Imports System.Linq
Imports DorleTra.MELRADEXCommon
Imports MELRADEXMsgManager4

Partial Public Class TaskQueueManager
    Implements IDisposable

    Private Const ModuleName As String = "TaskQueueManager"

    Public ptrReleaseFileLock As ReleaseFileLock
    Private m_PumpReqThread As Threading.Thread
    Public ptrAnyScanPending As AnyScanPending
    ''' <summary>
    ''' Raised here whenever a request is parked on the delayed list or is completed because it has
    ''' no pending targets.
    ''' </summary>
    Public Property TestDelayedRequestQueue As Boolean

    Private Shared _cTaskQueueManager As TaskQueueManager
    ''' <summary>
    ''' Returns the shared instance held in _cTaskQueueManager, which is Nothing until that field is
    ''' assigned.
    ''' </summary>
    Friend Shared ReadOnly Property cTaskQueueManager() As TaskQueueManager
        Get
            Return _cTaskQueueManager
        End Get
    End Property

    ''' <summary>
    ''' Lowered with Interlocked by SendRequestToService on every path that does not hand work to a
    ''' worker, including its exception path.
    ''' </summary>
    Private m_SentToServiceCount As Integer
    Private m_PrivateTracing As Boolean
    Private m_ComServiceSet As ComServiceSet
    Private m_JrnlItemNumber As Integer
    Private m_PendingLockCloses As Integer
    Private m_CPUCounter As PerformanceCounter

    Private _CalcMaxThreadPoolSize As Integer
    Private disposedValue As Boolean

    ''' <summary>
    ''' Copies Length bytes between two unmanaged addresses.
    ''' </summary>
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, ByVal Source As IntPtr, ByVal Length As Integer)
    ''' <summary>
    ''' The string is marshalled as a UTF-16 pointer, so Length counts bytes: copying 10 characters
    ''' needs a Length of 20.
    ''' </summary>
    Private Declare Sub CopyMemoryString Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal Source As String, ByVal Length As Integer)

    ''' <summary>
    ''' m_LockQueues is a mutex, so the thread that owns it may take it again. Nested calls, such as
    ''' the count properties read inside QueueFileTaskRequest, work as long as each WaitOne is
    ''' matched by one ReleaseMutex.
    ''' </summary>
    Private Sub LockQueues()
        m_LockQueues.WaitOne()
    End Sub

    ''' <summary>
    ''' ReleaseMutex throws if the calling thread does not own the mutex, so this must run on the
    ''' thread that called LockQueues.
    ''' </summary>
    Private Sub UnlockQueues()
        m_LockQueues.ReleaseMutex()
    End Sub

    Public ReadOnly Property LatestJrnlEventQueueTime As Date
        Get
            Return _LatestJrnlEventQueueTime
        End Get
    End Property

    Public ReadOnly Property PendingLockCloses() As Integer
        Get
            ' Also read from QueueFileTaskRequest while that method already holds the mutex; the
            ' nested acquire succeeds because the same thread owns it.
            LockQueues()
            PendingLockCloses = m_PendingLockCloses
            UnlockQueues()
        End Get
    End Property

    Public ReadOnly Property SelfGenChangeEventsCount() As Integer
        Get
            Dim RtrnCount As Integer = 0

            ' Uses a lock of its own, not the queue mutex, and sums the change events across every
            ' root.
            SyncLock m_SelfGenChangeEventsLock
                For Each EventRoot As SelfGenEventRoot In m_SelfGenEventRoots.Values
                    RtrnCount += EventRoot.SelfGenChangeEvents.Count
                Next
            End SyncLock

            Return RtrnCount
        End Get
    End Property

    Public ReadOnly Property RequestQueueCount() As Integer
        Get
            LockQueues()
            RequestQueueCount = m_RequestQueue.Count
            UnlockQueues()
        End Get
    End Property

    Public ReadOnly Property DelayedRequestQueueCount() As Integer
        Get
            DelayedRequestQueueCount = m_DelayedRequestQueue.Count
        End Get
    End Property

    Public ReadOnly Property DelayedRequestCountForNonTemp() As Integer
        Get
            LockQueues()
            ' The Count = 0 test skips the query. The query counts delayed requests whose primary
            ' name is not the temp folder, which are the ones not parked by the temp-folder rule
            ' in QueueFileTaskRequest.
            DelayedRequestCountForNonTemp = If(m_DelayedRequestQueue.Count = 0, 0, (From eTasks As FileTaskRequest In m_DelayedRequestQueue
                Where eTasks.PrimaryFileName <> SureSyncTempFolder Select eTasks).Count)
            UnlockQueues()
        End Get
    End Property

    Public ReadOnly Property Terminating() As Boolean
        Get
            Return m_Terminating
        End Get
    End Property

    ''' <summary>
    ''' Indexes, merges or queues one request while holding the queue mutex for the whole call; the
    ''' Finally block releases it on the early merge return as well.
    ''' </summary>
    Public Sub QueueFileTaskRequest(Request As FileTaskRequest)
        Dim StackIdx As Integer
        Dim DelayRequest As Boolean
        Dim FileKey As String
        Dim HasFolderDelete As Boolean

        Try
            StackIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.QueueFileTaskRequest", -2)
            LockQueues()

            If Request.IsCopyAction Then
                ' A copy request first runs RequeueDelayedRequests, still under the lock and
                ' before this request is indexed.
                RequeueDelayedRequests()
            End If

            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RequestQueueCount={0:n0}, PendingLockCloses={1:n0}", RequestQueueCount, PendingLockCloses), True, True)

            DelayRequest = False

            With Request
                .TaskQueueTime = Date.UtcNow
                AddFileId(CType(.FileActionsRow, FileActionsRow))

                ' The key joins the node id to the upper-cased name. Node "N1" and file "a\b.txt"
                ' give "N1A\B.TXT", so the same file with different casing maps to one entry.
                FileKey = .NodeItemId & .PrimaryFileName.ToUpperInvariant()
                If m_QueueIndexes.ContainsKey(FileKey) Then
                    ' A successful merge returns before either the file count or the node count is
                    ' raised, so merged requests leave the indexes unchanged. The NoMerge flag
                    ' forces a separate queue entry.
                    If (.Flags And FileTaskRequest.RequestFlags.NoMerge) = 0 AndAlso MergeRequestActions(Request) Then
                        Return
                    End If
                    m_QueueIndexes(FileKey) += 1
                Else
                    m_QueueIndexes.Add(FileKey, 1)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueIndex created for FileKey={0}", FileKey), True, True)
                    End If
                End If

                ' Node counts share the dictionary with file keys, keyed by the node id alone, and
                ' count every queued request for that node.
                If m_QueueIndexes.ContainsKey(.NodeItemId) Then
                    m_QueueIndexes(.NodeItemId) += 1
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueIndex count incremented to {0:n0} for NodeItemId={1}", m_QueueIndexes(.NodeItemId), .NodeItemId), True, True)
                    End If
                Else
                    m_QueueIndexes.Add(.NodeItemId, 1)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueIndex created for NodeItemId={0}", .NodeItemId), True, True)
                    End If
                End If
            End With

            If Request.FileAction = FileTaskRequest.ActionRequests.Delete AndAlso Request.IsFolder Then
                If Request.FileAction = FileTaskRequest.ActionRequests.Delete Then
                    For Each Path As ActionPath In Request.ActionPaths
                        If (Path.Flags And ActionPath.FileHistoryFlags.DeleteFolder) <> 0 Then
                            HasFolderDelete = True
                            Exit For
                        End If
                    Next
                    ' The key ends in a backslash to mark it as a folder. If a delete for the same
                    ' folder is already recorded, the first request id is kept.
                    If HasFolderDelete Then
                        Dim FolderKey As String = Request.NodeItemId & Request.PrimaryFileName.ToUpperInvariant() & "\"
                        If Not m_QueuedFolderDeletes.ContainsKey(FolderKey) Then
                            m_QueuedFolderDeletes.Add(FolderKey, Request.RequestId)
                        End If
                    End If
                End If

                ' Only folder deletes of the temp folder can be delayed. They are delayed while
                ' they are not yet due or while ChildItemInUse reports an item in use. Every other
                ' request goes straight to the request queue.
                If Request.PrimaryFileName = SureSyncTempFolder Then
                    DelayRequest = Request.WhenToProcess > Date.UtcNow OrElse ChildItemInUse(Request, False, True)
                End If
            End If

            If DelayRequest Then
                m_DelayedRequestQueue.AddLast(Request)
                TestDelayedRequestQueue = True
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Request placed on DelayedRequestQueue. Count={0:n0}, RequestId={1}, QID={2}" & vbCrLf & "FileAction={3} for {4}",
                        m_DelayedRequestQueue.Count, Request.RequestId.ToString(), Request.QID, Request.FileAction.ToString(), Request.NodeItemId & Request.PrimaryFileName), True, True)
                End If
            Else
                ' Keys sort as text. The round-trip "o" time string orders UTC times
                ' chronologically, and the 10-digit suffix (42 becomes "0000000042") makes each
                ' key unique and keeps equal times in arrival order.
                Dim Suffix As Integer = Interlocked.Increment(m_FileTaskRequestSuffix)
                m_RequestQueue.Add(Request.WhenToProcess.ToString("o") & Suffix.ToString("0000000000"), Request)
                ' Wakes any thread waiting for queued work.
                m_RequestQueued.Set()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RequestQueue.Count={0:n0}, DelayedRequestQueue.Count={1:n0}, MaxThreadPoolSize={2:n0}, MaxNetLoad={3}" & vbCrLf & "FileAction={4} for {5}" & vbCrLf & "RequestId={6}, QID={7}, WhenToProcess={8}",
                        m_RequestQueue.Count, m_DelayedRequestQueue.Count, MaxThreadPoolSize, Request.MaxNetLoad, Request.FileAction.ToString(), Request.NodeItemId & Request.PrimaryFileName,
                        Request.RequestId.ToString(), Request.QID.ToString(), Request.WhenToProcess.ToLocalTime()), True, True)
                End If
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            ' The error is rethrown after the context is attached, and the Finally block still
            ' pops the routine stack and releases the mutex.
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackIdx)
            UnlockQueues()
        End Try
    End Sub

    ''' <summary>
    ''' Brings forward requests for IdxRel that were parked at or after the year-2100 marker, first
    ''' in the request queue and then in the journal work queue, and signals each queue that gains
    ''' entries.
    ''' </summary>
    Public Sub PathRestored(IdxRel As Integer)
        Dim StackIdx As Integer
        Dim RestoredRequests As List(Of FileTaskRequest)
        Dim Idx As Integer
        Dim Suffix As Integer
        Dim JrnlIdx As Integer

        Try
            StackIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.PathRestored IdxRel=" & CStr(IdxRel), -2)
            LockQueues()

            RestoredRequests = New List(Of FileTaskRequest)
            ' The loop walks backwards so that removing by index does not shift entries that have
            ' not been visited yet.
            For Idx = m_RequestQueue.Count - 1 To 0 Step -1
                If m_RequestQueue.Values(Idx).WhenToProcess >= #1/1/2100# AndAlso m_RequestQueue.Values(Idx).IdxRel = IdxRel Then
                    RestoredRequests.Add(m_RequestQueue.Values(Idx))
                    m_RequestQueue.Remove(m_RequestQueue.Keys(Idx))
                End If
            Next

            For Each Req As FileTaskRequest In RestoredRequests
                ' Each restored request gets a new key built from the current time. Because the
                ' list was filled from the end of the queue, the requests are re-added in the
                ' reverse of their former order.
                Req.WhenToProcess = Date.UtcNow
                Suffix = Interlocked.Increment(m_FileTaskRequestSuffix)
                m_RequestQueue.Add(Req.WhenToProcess.ToString("o") & Suffix.ToString("0000000000"), Req)
                cMELRADEX.cMELRADEXLog.InsertMsg("Re-queued file action: " & Req.ToString(), True, True)
            Next

            If RestoredRequests.Count > 0 Then
                m_RequestQueued.Set()
            End If

            RestoredRequests.Clear()
            ' Applies the same selection to the journal work queue, re-keying entries through
            ' JrnlItemKey.
            For JrnlIdx = m_JrnlWorkQueue.Count - 1 To 0 Step -1
                If m_JrnlWorkQueue.Values(JrnlIdx).WhenToProcess >= #1/1/2100# AndAlso m_JrnlWorkQueue.Values(JrnlIdx).IdxRel = IdxRel Then
                    RestoredRequests.Add(m_JrnlWorkQueue.Values(JrnlIdx))
                    m_JrnlWorkQueue.Remove(m_JrnlWorkQueue.Keys(JrnlIdx))
                End If
            Next

            For Each JrnlReq As FileTaskRequest In RestoredRequests
                JrnlReq.WhenToProcess = Date.UtcNow
                m_JrnlWorkQueue.Add(JrnlItemKey(JrnlReq), JrnlReq)
                cMELRADEX.cMELRADEXLog.InsertMsg("Re-queued journal request: " & JrnlReq.ToString(), True, True)
            Next

            If RestoredRequests.Count > 0 Then
                m_JrnlWorkQueued.Set()
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackIdx)
            UnlockQueues()
        End Try
    End Sub

    ''' <summary>
    ''' Expects the caller to hold the queue mutex and releases it exactly once, either before
    ''' starting workers or in the Finally block. Every early completion also lowers the sent count
    ''' and signals the request queue so the queue keeps moving.
    ''' </summary>
    Private Sub SendRequestToService(Request As FileTaskRequest)
        Dim StackIdx As Integer
        Dim ServiceAccessNames As New List(Of String)
        Dim ServerNames As New List(Of String)
        Dim MustUnlock As Boolean = True
        Dim Requests As List(Of FileTaskRequest)
        Dim PendingTargets As Integer

        Try
            StackIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.SendRequestToService", -2)

            With Request
                For Each Path As ActionPath In .ActionPaths
                    With Path
                        ' Counts the target paths that are still pending; the source path is never
                        ' a target.
                        If .ActionResult = ActionPath.ActionResults.Pending AndAlso Not .IsSourcePath Then
                            PendingTargets += 1
                        End If
                    End With
                Next

                ' With no pending target, the request is completed at once with message 6455
                ' attached as an error.
                If PendingTargets = 0 Then
                    cMELRADEX.MELRADEX_ErrClear()
                    Request.ex = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(6455), EventSeverity.Error, EventCategory.Synchronization, "")
                    TestDelayedRequestQueue = True
                    FileTaskRequestComplete(Request)
                    Interlocked.Decrement(m_SentToServiceCount)
                    m_RequestQueued.Set()
                    Return
                End If

                ' For a file copy with a known source, the whole request runs through the source
                ' path's service, server and agent values.
                If .SourcePathIdx <> -1 AndAlso Not .IsFolder AndAlso .IsCopyAction Then
                    ' The source is no longer pending, so the copy cannot run. An Unavailable or
                    ' NotFound source without an existing result error gets an informational
                    ' message before the request is completed.
                    If .ActionPaths(.SourcePathIdx).ActionResult <> ActionPath.ActionResults.Pending Then
                        If .ActionPaths(.SourcePathIdx).ResultEx Is Nothing Then
                            cMELRADEX.MELRADEX_ErrClear()
                            If .ActionPaths(.SourcePathIdx).ActionResult = ActionPath.ActionResults.Unavailable OrElse .ActionPaths(.SourcePathIdx).ActionResult = ActionPath.ActionResults.NotFound Then
                                .ActionPaths(.SourcePathIdx).ResultEx = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(6456), EventSeverity.Information, EventCategory.ComService, "")
                            End If
                        End If
                        FileTaskRequestComplete(Request)
                        Interlocked.Decrement(m_SentToServiceCount)
                        m_RequestQueued.Set()
                        Return
                    End If
                    ServiceAccessNames.Add(.ActionPaths(.SourcePathIdx).ComServiceAccessName)
                    ServerNames.Add(.ActionPaths(.SourcePathIdx).ComServerNameUpper)
                    .ComServiceAccessName = .ActionPaths(.SourcePathIdx).ComServiceAccessName
                    .ComServerName = .ActionPaths(.SourcePathIdx).ComServerName
                    .AgentReg1 = .ActionPaths(.SourcePathIdx).AgentReg1
                    .AgentReg2 = .ActionPaths(.SourcePathIdx).AgentReg2
                ' With a single path, that path's service is used whatever its result is.
                ElseIf .ActionPaths.Count = 1 Then
                    ServiceAccessNames.Add(.ActionPaths(0).ComServiceAccessName)
                    ServerNames.Add(.ActionPaths(0).ComServerNameUpper)
                    .ComServiceAccessName = .ActionPaths(0).ComServiceAccessName
                    .ComServerName = .ActionPaths(0).ComServerName
                    .AgentReg1 = .ActionPaths(0).AgentReg1
                    .AgentReg2 = .ActionPaths(0).AgentReg2
                Else
                    ' Collects one service per distinct upper-cased server among pending paths,
                    ' skipping source paths of folders. The request's own service fields end up
                    ' holding the last new server found.
                    For Each Path As ActionPath In .ActionPaths
                        If Path.ActionResult = ActionPath.ActionResults.Pending Then
                            If Not .IsFolder OrElse Not Path.IsSourcePath Then
                                If Not ServerNames.Contains(Path.ComServerNameUpper) Then
                                    ServiceAccessNames.Add(Path.ComServiceAccessName)
                                    ServerNames.Add(Path.ComServerNameUpper)
                                    .ComServiceAccessName = Path.ComServiceAccessName
                                    .ComServerName = Path.ComServerName
                                    .AgentReg1 = Path.AgentReg1
                                    .AgentReg2 = Path.AgentReg2
                                End If
                            End If
                        End If
                    Next
                End If
            End With

            If ServiceAccessNames.Count = 0 Then
                cMELRADEX.MELRADEX_ErrClear()
                Request.ex = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(6457), EventSeverity.Warning, EventCategory.ComService, "")
                FileTaskRequestComplete(Request)
                Interlocked.Decrement(m_SentToServiceCount)
                m_RequestQueued.Set()
                Return
            End If

            Requests = New List(Of FileTaskRequest)
            ' With one service, the original request itself is tracked in m_BusyRequests under its
            ' RequestId.
            If ServiceAccessNames.Count = 1 Then
                Requests.Add(Request)
                m_BusyRequests.Add(Request.RequestId, Request)
            Else
                ' Creates one clone per server and shares the data rows with the original. Pending
                ' paths that belong to other servers are reset to None. For example, pending paths
                ' on servers A, B and A give two clones: clone A keeps paths 0 and 2 pending, and
                ' clone B keeps only path 1.
                For Idx As Integer = 0 To ServiceAccessNames.Count - 1
                    Dim ReqClone As FileTaskRequest = Request.Clone(False, True, False)
                    ReqClone.FileActionsRow = Request.FileActionsRow
                    ReqClone.ComServiceAccessName = ServiceAccessNames(Idx)
                    ReqClone.ComServerName = ServerNames(Idx)
                    Dim HasTarget As Boolean = False
                    For PathIdx As Integer = 0 To ReqClone.ActionPaths.Length - 1
                        Dim ClonePath As ActionPath = ReqClone.ActionPaths(PathIdx)
                        ClonePath.FileHistoryRow = Request.ActionPaths(PathIdx).FileHistoryRow
                        If ClonePath.ActionResult = ActionPath.ActionResults.Pending Then
                            If ClonePath.ComServerNameUpper <> ServerNames(Idx) Then
                                ClonePath.ActionResult = ActionPath.ActionResults.None
                            Else
                                ReqClone.AgentReg1 = ClonePath.AgentReg1
                                ReqClone.AgentReg2 = ClonePath.AgentReg2
                                HasTarget = True
                            End If
                        End If
                    Next
                    If HasTarget Then
                        Requests.Add(ReqClone)
                        m_BusyRequests.Add(ReqClone.RequestId, ReqClone)
                    End If
                Next
            End If

            ' Reached only in the multi-server case, because a single service always adds the
            ' request. The original is dropped from the busy map if present and then completed.
            If Requests.Count = 0 Then
                If m_BusyRequests.ContainsKey(Request.RequestId) Then
                    m_BusyRequests.Remove(Request.RequestId)
                End If
                FileTaskRequestComplete(Request)
                Interlocked.Decrement(m_SentToServiceCount)
                m_RequestQueued.Set()
                Return
            End If

            ' The mutex is released before the event filter is set and the workers start. Clearing
            ' MustUnlock stops the Finally block from releasing it a second time.
            UnlockQueues()
            MustUnlock = False
            SetEventFilter(Request, False)
            WorkerThreadItem.StartTask(Requests)
        Catch ex As Exception
            ' Exceptions are reported and not rethrown. The sent count is still lowered, and the
            ' mutex is released only if this method has not already released it.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Interlocked.Decrement(m_SentToServiceCount)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackIdx)
            If MustUnlock Then
                UnlockQueues()
            End If
        End Try
    End Sub

End Class
