' Tracks which paths are still referenced by pending work, moves delayed file task requests back
' into the request queue, and shuts a job down. The shared state is the request queue, the delayed
' queue, the busy requests, the completed queue and the journal work queue, all guarded by
' LockQueues/UnlockQueues. m_RequestQueued is the event set after they change, so waiters see the
' new state. ChildItemInUse and NodeInUse answer path-conflict questions by prefix matching across
' these collections, and RequeueDelayedRequests calls ChildItemInUse before it releases a delayed
' folder delete or rename. CancelJob runs in a fixed order: set a termination flag, send cancels
' for busy requests, join the pump thread, wait for busy requests to drain, then ClearQueues,
' which empties the journal queue before the others.
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.Data
Imports System.Threading
Imports System.Threading.Thread
Imports System.IO
Imports System.IO.Path

Imports DorleTra
Imports ZendaTec
Imports MELRADEXEnumLib
Imports MELRADEXComServiceSetLib
Partial Public Class TaskQueueManager
    Implements IDisposable

#Region "FileTaskRequest Queues and Collections"

    'X Timestamped file task requests which need to be released when the file is available

    'X Task Work Queue  -- Requests are inserted into this list while processing duplicates and conflicts. When processing for duplicates and conflicts is complete, items are moved to m_RequestQueue


    'X Test busy names only
    'X Task complete BackToQueue
    'X Request index -- Used to look ahead for work to be dispatched
    'X When items are deleted during processing make sure the folder is marked busy until the delete is complete so that the parent is not scanned

#End Region


    ''' <summary>
    ''' Returns True at the first other request found under the request's path, logging both
    ''' requests, and otherwise False. It searches the request queue, then the delayed queue if
    ''' TestDelayed, then the busy requests, then the completed queue if TestCompleted. It takes no
    ''' lock of its own, so the caller is responsible for keeping the collections stable while they
    ''' are enumerated. RequeueDelayedRequests passes False and True, so completed work does not
    ''' hold back a delayed folder action.
    ''' </summary>
    Private Function ChildItemInUse(ByVal Request As FileTaskRequest, ByVal TestCompleted As Boolean, ByVal TestDelayed As Boolean) As Boolean
        Dim RoutineId As Integer
        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ChildItemInUse", -2)
            Dim ParentPath As String
            ' For a folder, the prefix is the folder's own path: NodeItemId \\S\SHARE\A\ with
            ' PrimaryFileName docs gives \\S\SHARE\A\DOCS\, so only items inside that folder
            ' match. For a file, or for the temp folder itself, the prefix is the containing
            ' NodeItemId, so siblings in the same container match too. The name is upper-cased, so
            ' the prefix matches only NodeItemId values stored in upper case.
            If Request.IsFolder AndAlso Request.PrimaryFileName <> SureSyncTempFolder Then
                ParentPath = Request.NodeItemId & Request.PrimaryFileName.ToUpperInvariant() & "\"
            Else
                ParentPath = Request.NodeItemId
            End If

            For Each QueuedRequest As FileTaskRequest In m_RequestQueue.Values
                If QueuedRequest.NodeItemId.StartsWith(ParentPath) Then
                    ' An entry counts as in use unless it is a folder with the temp folder name
                    ' sitting exactly at ParentPath. A temp folder deeper in the tree, or a
                    ' non-folder at ParentPath, still counts.
                    If Not QueuedRequest.IsFolder OrElse QueuedRequest.PrimaryFileName <> SureSyncTempFolder OrElse QueuedRequest.NodeItemId <> ParentPath Then
                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Child request in queue: {0}, RequestId={1}, Path={2}", QueuedRequest.FileAction.ToString(), QueuedRequest.RequestId.ToString(), QueuedRequest.NodeItemId & QueuedRequest.PrimaryFileName) & vbCrLf & String.Format("New request: {0}, RequestId={1}, Path={2}", Request.FileAction.ToString(), Request.RequestId.ToString(), Request.NodeItemId & Request.PrimaryFileName), True, True)
                        End If
                        Return True
                    End If
                End If
            Next

            If TestDelayed Then
                For Each DelayedRequest As FileTaskRequest In m_DelayedRequestQueue
                    With DelayedRequest
                        ' The request being tested can still sit in the delayed queue, because
                        ' RequeueDelayedRequests checks it before removing it. It is therefore
                        ' skipped here by reference; the other collections have no such exclusion.
                        If DelayedRequest IsNot Request AndAlso .NodeItemId.StartsWith(ParentPath) Then
                            If Not .IsFolder OrElse .PrimaryFileName <> SureSyncTempFolder OrElse .NodeItemId <> ParentPath Then
                                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DelayedRequestQueue item in use: {0}, RequestId={1}, Path={2}", .FileAction.ToString(), .RequestId.ToString(), .NodeItemId & .PrimaryFileName) & vbCrLf & String.Format("New request: {0}, RequestId={1}, Path={2}", Request.FileAction.ToString(), Request.RequestId.ToString(), Request.NodeItemId & Request.PrimaryFileName), True, True)
                                End If
                                Return True
                            End If
                        End If
                    End With
                Next
            End If

            ' Busy requests are checked on every call, whatever the two flags say.
            For Each BusyRequest As FileTaskRequest In m_BusyRequests.Values
                If BusyRequest.NodeItemId.StartsWith(ParentPath) Then
                    If Not BusyRequest.IsFolder OrElse BusyRequest.PrimaryFileName <> SureSyncTempFolder OrElse BusyRequest.NodeItemId <> ParentPath Then
                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            ' A forwarded request logs the action it forwarded, so the log shows
                            ' the real operation rather than Forwarded.
                            Dim LogAction As FileTaskRequest.ActionRequests = BusyRequest.FileAction
                            If LogAction = FileTaskRequest.ActionRequests.Forwarded Then
                                LogAction = BusyRequest.ForwardedFileAction
                            End If
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("BusyRequest item in use: {0}, RequestId={1}, Path={2}", LogAction.ToString(), BusyRequest.RequestId.ToString(), BusyRequest.NodeItemId & BusyRequest.PrimaryFileName) & vbCrLf & String.Format("New request: {0}, RequestId={1}, Path={2}", Request.FileAction.ToString(), Request.RequestId.ToString(), Request.NodeItemId & Request.PrimaryFileName), True, True)
                        End If
                        Return True
                    End If
                End If
            Next

            If TestCompleted Then
                For Each CompletedRequest As FileTaskRequest In m_CompletedRequestQueue
                    If CompletedRequest.NodeItemId.StartsWith(ParentPath) Then
                        If Not CompletedRequest.IsFolder OrElse CompletedRequest.PrimaryFileName <> SureSyncTempFolder OrElse CompletedRequest.NodeItemId <> ParentPath Then
                            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CompletedRequestQueue item in use: {0}, RequestId={1}, Path={2}", CompletedRequest.FileAction.ToString(), CompletedRequest.RequestId.ToString(), CompletedRequest.NodeItemId & CompletedRequest.PrimaryFileName) & vbCrLf & String.Format("New request: {0}, RequestId={1}, Path={2}", Request.FileAction.ToString(), Request.RequestId.ToString(), Request.NodeItemId & Request.PrimaryFileName), True, True)
                            End If
                            Return True
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' The routine context is attached and the exception is rethrown. The Finally pops the
            ' trace entry pushed at entry on every exit path, including the early Returns.
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reports, under the queue lock, whether any work still refers to NodeItemId or anything below
    ''' it. An exact key in m_QueueIndexes answers at once. Otherwise every queued, delayed, busy
    ''' and completed entry is prefix-matched, with no temp folder exception, unlike ChildItemInUse.
    ''' Assigning the function name and then exiting returns True; falling out of all the loops
    ''' leaves the default False.
    ''' </summary>
    Public Function NodeInUse(ByVal NodeItemId As String) As Boolean
        Dim RoutineId As Integer
        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.NodeInUse", -2)
            LockQueues()
            NodeInUse = m_QueueIndexes.ContainsKey(NodeItemId)
            If NodeInUse Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("NodeInUse=True on QueueIndexes for " & NodeItemId, True, True)
                End If
                Exit Function
            End If

            For Each QueuedRequest As FileTaskRequest In m_RequestQueue.Values
                ' StartsWith makes this a subtree test: with NodeItemId \\S\SHARE\A\, an entry at
                ' \\S\SHARE\A\B\C\ counts as in use.
                If QueuedRequest.NodeItemId.StartsWith(NodeItemId) Then
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("RequestQueue item in use: " & QueuedRequest.NodeItemId & QueuedRequest.PrimaryFileName & vbCrLf & "For NodeItemId=" & NodeItemId, True, True)
                    End If
                    Return True
                End If
            Next

            For Each DelayedRequest As FileTaskRequest In m_DelayedRequestQueue
                If DelayedRequest.NodeItemId.StartsWith(NodeItemId) Then
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("DelayedRequestQueue item in use: " & DelayedRequest.NodeItemId & DelayedRequest.PrimaryFileName & vbCrLf & "For NodeItemId=" & NodeItemId, True, True)
                    End If
                    Return True
                End If
            Next

            For Each BusyRequest As FileTaskRequest In m_BusyRequests.Values
                If BusyRequest.NodeItemId.StartsWith(NodeItemId) Then
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("BusyRequest item in use: " & BusyRequest.NodeItemId & BusyRequest.PrimaryFileName & vbCrLf & "For NodeItemId=" & NodeItemId, True, True)
                    End If
                    Return True
                End If
            Next

            For Each CompletedRequest As FileTaskRequest In m_CompletedRequestQueue
                If CompletedRequest.NodeItemId.StartsWith(NodeItemId) Then
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("CompletedRequestQueue item in use: " & CompletedRequest.NodeItemId & CompletedRequest.PrimaryFileName & vbCrLf & "For NodeItemId=" & NodeItemId, True, True)
                    End If
                    Return True
                End If
            Next
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            ' UnlockQueues sits in the Finally, so the early Exit Function and Return paths also
            ' release the lock.
            UnlockQueues()
        End Try
    End Function

    ''' <summary>
    ''' Moves delayed requests into m_RequestQueue when they are due, or when nothing else is queued
    ''' or busy. It takes no lock of its own. It returns at once unless TestDelayedRequestQueue has
    ''' been set or the earliest remembered due time has passed, so frequent calls cost little.
    ''' </summary>
    Private Sub RequeueDelayedRequests()
        ' A Static local in an instance method, so it is kept per instance between calls. It holds
        ' the earliest WhenToProcess seen in the last pass; the far-future initial value means no
        ' delayed item is known.
        Static NextDelayedDate As Date = #12/31/2078#
        If TestDelayedRequestQueue OrElse Date.UtcNow >= NextDelayedDate Then
            Dim RoutineId As Integer
            Try
                RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.RequeueDelayedRequests", -2)
                ' The flag and the due time are reset before the scan. The due time is then
                ' rebuilt as the minimum WhenToProcess over every item visited, including items
                ' moved out during this pass.
                TestDelayedRequestQueue = False
                NextDelayedDate = #12/31/2078#
                Dim NextCopyTime As Date = #1/1/1900#
                ' Walks backwards so that removing the current element does not shift the indexes
                ' still to be visited.
                For Index As Integer = m_DelayedRequestQueue.Count - 1 To 0 Step -1
                    Dim DelayedRequest As FileTaskRequest = m_DelayedRequestQueue.ElementAtOrDefault(Index)
                    With DelayedRequest
                        If .WhenToProcess < NextDelayedDate Then
                            NextDelayedDate = .WhenToProcess
                        End If
                        ' An item is eligible when its time has come. It is also eligible early
                        ' when both the request queue and the busy set are empty, so an idle
                        ' manager drains the delayed queue without waiting.
                        If .WhenToProcess <= Date.UtcNow OrElse (m_RequestQueue.Count = 0 AndAlso m_BusyRequests.Count = 0) Then
                            ' Only folder deletes and renames need extra checks. They stay delayed
                            ' while a scan is pending for them, or while any other request under
                            ' the folder is queued, delayed or busy; completed requests are not
                            ' consulted here.
                            Dim OkToQueue As Boolean = Not .IsFolder OrElse (.FileAction <> FileTaskRequest.ActionRequests.Delete AndAlso Not .FileAction = FileTaskRequest.ActionRequests.Rename)
                            If Not OkToQueue Then
                                OkToQueue = Not ptrAnyScanPending.Invoke(DelayedRequest) AndAlso Not ChildItemInUse(DelayedRequest, False, True)
                            End If
                            If OkToQueue Then
                                ' When IsBusyFolderDeleteOrRename reports True, Continue For
                                ' leaves the item in the delayed queue for a later pass.
                                If IsBusyFolderDeleteOrRename(DelayedRequest, False) Then
                                    Continue For
                                End If
                                ' With the disk-busy throttle on, a copy stays delayed if any
                                ' still-pending target is served by a service reporting
                                ' DelayFileCopies. Targets whose result is no longer Pending are
                                ' ignored, and the first busy service ends the check.
                                If m_AllowDiskBusyThrottle AndAlso .IsCopyAction Then
                                    Dim DiskBusy As Boolean = False
                                    For Each TargetPath As ActionPath In .ActionPaths
                                        If TargetPath.ActionResult = ActionPath.ActionResults.Pending Then
                                            Dim ComService As ComServiceItem = m_ComServiceSet.FindServiceByComputerName(TargetPath.ComServerNameUpper)
                                            If ComService.DelayFileCopies Then
                                                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} is too busy to process a new copy action. ", ComService.DisplayName(False)), True, True)
                                                End If
                                                DiskBusy = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If DiskBusy Then
                                        Continue For
                                    End If
                                End If
                                ' The item is removed from the delayed queue before it is
                                ' re-keyed, so it ends up in one queue only.
                                m_DelayedRequestQueue.Remove(DelayedRequest)
                                ' Folder deletes and renames get a due time half a second ahead.
                                ' For copies, NextCopyTime starts at an early sentinel. The first
                                ' copy carrying DelayNextCopy keeps its own time and sets
                                ' NextCopyTime to now plus one second; every later copy in the
                                ' pass, flagged or not, gets that time. Example: copies A
                                ' (flagged), B and C visited in that order at time T leave A
                                ' unchanged and give B and C the time T+1s. Copies visited before
                                ' A keep their own times.
                                If .IsFolder AndAlso (.FileAction = FileTaskRequest.ActionRequests.Delete OrElse .FileAction = FileTaskRequest.ActionRequests.Rename) Then
                                    .WhenToProcess = Date.UtcNow.AddSeconds(0.5)
                                ElseIf .IsCopyAction Then
                                    If NextCopyTime > #1/1/1900# Then
                                        .WhenToProcess = NextCopyTime
                                    ElseIf (DelayedRequest.Flags And FileTaskRequest.RequestFlags.DelayNextCopy) <> 0 Then
                                        NextCopyTime = Date.UtcNow.AddSeconds(1)
                                    End If
                                End If
                                ' The key is the round-trip ("o") timestamp followed by a
                                ' ten-digit zero-padded counter. For UTC values that timestamp has
                                ' a fixed width, so string order follows due time. The Interlocked
                                ' counter keeps two requests with the same time from colliding on
                                ' Add.
                                Dim Suffix As Integer = Interlocked.Increment(m_FileTaskRequestSuffix)
                                m_RequestQueue.Add(.WhenToProcess.ToString("o") & Suffix.ToString("0000000000"), DelayedRequest)
                                m_RequestQueued.Set()
                                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Re-Queued to RequestQueue: FileAction={0}, WhenToProcess.ToLocalTime={1}, Path={2}, RequestId={3}", .FileAction.ToString(), .WhenToProcess.ToLocalTime(), .NodeItemId & DelayedRequest.PrimaryFileName, .RequestId.ToString()), True, True)
                                End If
                            End If
                        End If
                    End With
                Next
            Catch ex As Exception
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            Finally
                ' The summary is written whether the pass succeeded or threw. The per-item dump is
                ' added only when nothing is in the request queue and the next due time is still
                ' ahead, so everything pending is waiting on a delay.
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive AndAlso m_DelayedRequestQueue.Count > 0 Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} items in DelayedRequestQueue. NextDelayedDate.ToLocalTime={1}, m_AllowDiskBusyThrottle={2}", m_DelayedRequestQueue.Count, NextDelayedDate.ToLocalTime(), m_AllowDiskBusyThrottle), True, True)
                    If m_RequestQueue.Count = 0 AndAlso NextDelayedDate > Date.UtcNow Then
                        For Each DelayedItem As FileTaskRequest In m_DelayedRequestQueue
                            With DelayedItem
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DelayedRequest WhenToProcess.ToLocalTime={0}, JrnlItemNumber={1}, Path={2}", .WhenToProcess.ToLocalTime(), .JrnlItemNumber, .NodeItemId & .PrimaryFileName), True, True)
                            End With
                        Next
                    End If
                End If
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Releases every delayed request at once, under the queue lock, with none of
    ''' RequeueDelayedRequests' folder, scan or disk-busy checks. All items share one captured time,
    ''' so their keys differ only in the suffix. Walking backwards gives the last delayed item the
    ''' lowest suffix, so key order reverses the delayed-queue order. The event is set once after
    ''' the loop, even when the delayed queue was empty.
    ''' </summary>
    Public Sub QueueAllDelayedRequests()
        Dim RoutineId As Integer
        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.QueueAllDelayedRequests", -2)
            LockQueues()
            Dim ProcessTime As Date = Date.UtcNow
            For Index As Integer = m_DelayedRequestQueue.Count - 1 To 0 Step -1
                Dim DelayedRequest As FileTaskRequest = m_DelayedRequestQueue.ElementAtOrDefault(Index)
                m_DelayedRequestQueue.Remove(DelayedRequest)
                DelayedRequest.WhenToProcess = ProcessTime
                Dim Suffix As Integer = Interlocked.Increment(m_FileTaskRequestSuffix)
                m_RequestQueue.Add(DelayedRequest.WhenToProcess.ToString("o") & Suffix.ToString("0000000000"), DelayedRequest)
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Re-Queued to RequestQueue: {0} {1}, RequestId={2}", DelayedRequest.FileAction.ToString(), DelayedRequest.NodeItemId & DelayedRequest.PrimaryFileName, DelayedRequest.RequestId), True, True)
                End If
            Next
            m_RequestQueued.Set()
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            UnlockQueues()
        End Try
    End Sub

    ''' <summary>
    ''' Stops work either for the relation only (CancelRelationOnly) or for the whole manager. The
    ''' matching flag is set first, so it is already visible when m_RequestQueued is signalled
    ''' below. With CancelBusyTasks it sends cancels for busy requests. It then joins the pump
    ''' thread under full termination, waits about ten seconds for busy requests to finish, and
    ''' clears the queues.
    ''' </summary>
    Public Sub CancelJob(ByVal CancelRelationOnly As Boolean, Optional ByVal CancelBusyTasks As Boolean = True)
        Dim RoutineId As Integer
        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.CancelJob", -2)
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CancelRelationOnly={0}, CancelBusyTasks={1}", CancelRelationOnly, CancelBusyTasks), True, True)
            End If
            If CancelRelationOnly Then
                m_TerminatingRelation = True
            Else
                m_Terminating = True
            End If
            Dim WaitUntil As Date
            If CancelBusyTasks Then
                m_RequestQueued.Set()
                Try
                    LockQueues()
                    ' Exit Try still runs the Finally, so the lock is released when nothing is
                    ' busy.
                    If m_BusyRequests.Count = 0 Then
                        Exit Try
                    End If
                    Dim ServerNames As New List(Of String)
                    ' Only the first busy request seen for each server, compared by upper-cased
                    ' name, is acted on; other busy requests on that server get no message here.
                    ' If the service has no file-IO connection, the request is marked aborted
                    ' locally. Otherwise a clone with no action paths and the CancelRequest action
                    ' is sent. A failed send is logged and also falls back to marking the request
                    ' aborted.
                    For Each BusyRequest As FileTaskRequest In m_BusyRequests.Values
                        If Not ServerNames.Contains(BusyRequest.ComServerNameUpper) Then
                            ServerNames.Add(BusyRequest.ComServerNameUpper)
                            Dim ComService As ComServiceItem = m_ComServiceSet.FindServiceByComputerName(BusyRequest.ComServerName)
                            If Not ComService.FileIOConnected Then
                                m_ComServiceSet.FileIORequestAborted(BusyRequest.RequestId)
                            Else
                                Dim CancelRequest As FileTaskRequest = BusyRequest.Clone(False, False, False)
                                CancelRequest.ActionPaths = Nothing
                                CancelRequest.FileAction = FileTaskRequest.ActionRequests.CancelRequest
                                Try
                                    ComService.FileIOFileTaskRequest(CancelRequest, False, 10000)
                                Catch ex As Exception
                                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, Nothing, Nothing, ex, "")
                                    m_ComServiceSet.FileIORequestAborted(BusyRequest.RequestId)
                                End Try
                            End If
                        End If
                    Next
                Catch ex As Exception
                    Throw
                Finally
                    UnlockQueues()
                End Try
            End If

            ' m_Terminating is never cleared in this file, so after an earlier full cancel even a
            ' relation-only cancel reaches this block. The thread is joined twice with ten-second
            ' timeouts, and only the second result decides whether the failure is logged, so this
            ' wait can last up to twenty seconds.
            If m_Terminating Then
                m_RequestQueued.Set()
                If m_PumpReqThread IsNot Nothing Then
                    m_PumpReqThread.Join(TimeSpan.FromSeconds(10))
                    If Not m_PumpReqThread.Join(TimeSpan.FromSeconds(10)) Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Failed to terminate PumpRequests thread. ", True, True)
                    End If
                End If
            End If

            ' Polls for about ten seconds until m_BusyRequests is empty. The lock is held only to
            ' read the count and is released before each sleep, so other threads can update the
            ' busy set in between. On timeout, the remaining busy requests are logged and the wait
            ' is abandoned. Cleanup proceeds either way.
            WaitUntil = Date.UtcNow.AddSeconds(10)
            Do
                LockQueues()
                If m_BusyRequests.Count = 0 Then
                    UnlockQueues()
                    Exit Do
                End If
                Dim SleepTime As Short
                If Date.UtcNow > WaitUntil Then
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        Dim Msg As New System.Text.StringBuilder(4096)
                        Msg.AppendFormat("Aborting wait for task completion with m_BusyRequests.Count={0:n0}. ", m_BusyRequests.Count)
                        For Each BusyRequest As FileTaskRequest In m_BusyRequests.Values
                            Msg.Append(vbCrLf)
                            Msg.AppendLine(BusyRequest.ToString())
                        Next
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(Msg.ToString(), True, True)
                    End If
                    UnlockQueues()
                    Exit Do
                End If
                UnlockQueues()
                ' The shorter interval applies when cancels were sent; the longer one applies when
                ' busy tasks are left to finish on their own.
                SleepTime = 500
                If Not CancelBusyTasks Then
                    SleepTime = 2000
                End If
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_Sleep(SleepTime, True)
            Loop

            ClearQueues(CancelRelationOnly)
            ' ClearQueues has just set m_TerminatingRelation to True. Resetting it here means a
            ' relation-only cancel does not leave that flag behind, while m_Terminating keeps
            ' whatever value it now has.
            m_TerminatingRelation = False
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    Public Sub AgentDropped(ByVal ServiceGuid As Guid)
        Dim RoutineId As Integer
        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.AgentDropped", -2)
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the journal queue first, then sets the termination flags before emptying the request,
    ''' delayed, index, folder-delete and busy-file-id collections under the queue lock.
    ''' m_BusyRequests and m_CompletedRequestQueue are not cleared here. ClearJrnlQueue takes the
    ''' queue lock again while this method holds it, so LockQueues must let the same thread enter
    ''' twice. The event is set last, so waiters wake to empty queues.
    ''' </summary>
    Private Sub ClearQueues(ByVal CancelRelationOnly As Boolean)
        Dim RoutineId As Integer
        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ClearQueues", -2)
            LockQueues()
            ClearJrnlQueue()
            If Not CancelRelationOnly Then
                m_Terminating = True
            End If
            m_TerminatingRelation = True
            m_RequestQueue.Clear()
            m_DelayedRequestQueue.Clear()
            m_QueueIndexes.Clear()
            m_BusyFolderDeletesAndRenames.Clear()
            m_QueuedFolderDeletes.Clear()
            m_BusyFileIds.Clear()
            _BusyFileIds.Clear()
            CancelActiveRequests(Nothing)
            m_RequestQueued.Set()
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            UnlockQueues()
        End Try
    End Sub

    ''' <summary>
    ''' Passes every journal work item to ReleaseJrnlWorkItem. Only when that returns True and the
    ''' item carries HoldsFileLock is the file lock released through ptrReleaseFileLock and
    ''' m_PendingLockCloses decremented. The queue and its index are then cleared together so they
    ''' stay in step. JrnlWorkQueued is reset, leaving waits on it blocked until it is set again.
    ''' </summary>
    Private Sub ClearJrnlQueue()
        Dim RoutineId As Integer
        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ClearJrnlQueue", -2)
            LockQueues()
            For Each JrnlItem As KeyValuePair(Of String, FileTaskRequest) In m_JrnlWorkQueue
                If ReleaseJrnlWorkItem(JrnlItem.Value, False) AndAlso (JrnlItem.Value.Flags And FileTaskRequest.RequestFlags.HoldsFileLock) <> 0 Then
                    ptrReleaseFileLock.Invoke(JrnlItem.Value)
                    m_PendingLockCloses -= 1
                End If
            Next
            m_JrnlWorkQueue.Clear()
            m_JrnlWorkQueueIndexes.Clear()
            JrnlWorkQueued.Reset()
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            UnlockQueues()
        End Try
    End Sub

End Class
