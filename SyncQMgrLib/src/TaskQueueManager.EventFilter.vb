' Chooses which queued file task may start next, retires completed tasks, and keeps per-root
' tables of path filters that callers test incoming NTFS change-journal events against. The
' scheduler takes the head of the request queue and does one of three things: returns it with
' TaskStartTime stamped, leaves it in place if it is not yet due, or parks it on the delayed
' queue. A request is parked when a folder delete or rename, a scan, a busy child item or a drive
' copy delay conflicts with it. Completed tasks are dequeued under LockQueues, their use counts in
' m_QueueIndexes are decremented, and parked requests are requeued. SetEventFilter writes filters
' through UpdateFilterItem, SearchEventFilter matches an event path and its ancestors against
' them, and DiscardObsoleteEventFilters drains expired ones in queue order; all three share
' m_SelfGenChangeEventsLock.
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Collections.Generic
Imports MELRADEXEnumLib.MELRADEXEnums
Imports ZendaTec
Imports ZendaTec.FileTaskRequest

Imports SyncDBLib.DBTables

Partial Public Class TaskQueueManager
    Implements IDisposable

    ' ===========================================
    ' On screen request queue
    ''' <summary>
    ''' Returns the next request that may start now, or Nothing. Blocked requests are moved to
    ''' m_DelayedRequestQueue rather than left in place. NextAvailTime changes from its initial
    ''' value only when the head request is not yet due.
    ''' </summary>
    Private Function GetNextFileTaskRequest(ByRef NextAvailTime As Date) As FileTaskRequest
        Dim FtReq As FileTaskRequest = Nothing
        Dim RoutineId As Integer
        ' Set before the Try, so the exception path and every early exit also hand back this
        ' value.
        NextAvailTime =
          New Date(599266080000000000L)
        Try
            ' The id from the push is passed to the pop in Finally, so the pair stays balanced on
            ' every Exit Try and on exceptions.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.GetNextFileTaskRequest", -2)

            ' Each pass takes the current head. A blocked head is removed and parked, so the next
            ' pass sees the following request. The loop leaves with a request only through Exit
            ' Do; every other exit is Exit Try, which skips the TaskStartTime stamp.
            Do While True
                If m_Terminating OrElse m_TerminatingRelation Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                      String.Format(
                        "m_Terminating={0}, m_TerminatingRelation={1}",
                        m_Terminating, m_TerminatingRelation
                        ),
                      True, True
                    )
                    ' m_RequestQueued is reset on each exit that yields no request, so the signal
                    ' stays off until something sets it again.
                    m_RequestQueued.Reset()
                    Exit Try
                End If

                If m_RequestQueue.Count = 0 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("RequestQueue is empty.", True, True)
                    m_RequestQueued.Reset()
                    Exit Try
                End If

                ' Look for a request with a due time that is satisfied
                FtReq = m_RequestQueue.Values(0)

                ' Look for a request that is not already active for the same node item or has a delayed start
                If FtReq.WhenToProcess > Date.UtcNow.AddSeconds(1) Then
                    ' Reached only when WhenToProcess is more than one second ahead. A request due
                    ' at most one second from now counts as due. Example: with now 10:00:00,
                    ' WhenToProcess 10:00:01 is taken, while 10:00:02 stays at the head and
                    ' becomes NextAvailTime.
                    NextAvailTime = FtReq.WhenToProcess
                    m_RequestQueued.Reset()
                    FtReq = Nothing ' Request is now available, but is not ready to schedule. Maybe a disk retry.

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                      String.Format(
                        "Next request scheduled to run at LocalTime={0}, m_RequestQueue.Count={1:n0}, m_DelayedRequestQueue.Count={2:n0}",
                        NextAvailTime.ToLocalTime, m_RequestQueue.Count, m_DelayedRequestQueue.Count
                        ),
                      True, True
                    )
                    Exit Try
                Else
                    ' The head is removed only once it is due. From here on it belongs either to
                    ' the caller or to m_DelayedRequestQueue, so every later branch must either
                    ' park it or return it.
                    m_RequestQueue.Remove(m_RequestQueue.Keys(0))
                End If

                ' Only folder deletes and renames go through the checks in this block. Every other
                ' IsFolder action, creates included, falls through to the general busy-folder
                ' check below.
                If FtReq.IsFolder Then  ' CreateRealFolder, DeleteRealFolder, RenameRealFolder, DeleteRealFile, RenameRealFile

                    ' Delete and rename block any pending scan for the folder/file,
                    ' but scans block deletes or renames for the same folder/file.

                    ' Always do creates promptly
                    If FtReq.FileAction = FileTaskRequest.ActionRequests.DeleteRealFolder OrElse
                      FtReq.FileAction = FileTaskRequest.ActionRequests.RenameRealFolder Then

                        ' A pending scan on the folder or beneath it takes precedence over the
                        ' delete or rename, so the request is parked and the loop moves to the
                        ' next head.
                        If ptrAnyScanPending(FtReq) Then
                            m_DelayedRequestQueue.AddLast(FtReq)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                              String.Format(
                                "Scan pending for folder or subfolder. QID={0} placed on DelayedRequestQueue, Count={1:n0}, RequestId={2}",
                                FtReq.QID, m_DelayedRequestQueue.Count, FtReq.RequestId.ToString()
                                ),
                              True, True
                            )
                            FtReq = Nothing ' Skip this item if scan is pending 
                            Continue Do
                        Else

                            ' A child item still in use also parks the request.
                            ' TestDelayedRequestQueue is set here and in the other parking
                            ' branches below.
                            If ChildItemInUse(FtReq, False, True) Then
                                m_DelayedRequestQueue.AddLast(FtReq)
                                TestDelayedRequestQueue = True
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                                  String.Format(
                                    "Child item in use. RequestId={0} placed on DelayedRequestQueue, Count={1:n0}",
                                    FtReq.RequestId.ToString(), m_DelayedRequestQueue.Count
                                    ),
                                  True, True
                                )
                                FtReq = Nothing ' skip for now and process others, to avoid conflicts. This is usually because a rename failed
                                Continue Do
                            End If

                            ' Look for a request that is not already active for the same node item or has low priority
                            For Each FtReqInProcess As FileTaskRequest In m_BusyRequests.Values
                                ' The folder prefix is NodeItemId plus the upper-cased folder name
                                ' and a backslash; any busy request whose NodeItemId starts with
                                ' it lies inside this folder. Example: NodeItemId "N1\" with
                                ' PrimaryFileName "Data" gives "N1\DATA\". That matches a busy
                                ' "N1\DATA\SUB\" but not "N1\DATABASE\", thanks to the trailing
                                ' backslash.
                                If FtReqInProcess.NodeItemId.StartsWith(FtReq.NodeItemId & FtReq.PrimaryFileName.ToUpperInvariant() & "\") Then
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                                      "Placed on DelayedRequestQueue because active task found in folder or subfolder for NodeItemId=" & FtReq.NodeItemId,
                                      True, True
                                    )
                                    m_DelayedRequestQueue.AddLast(FtReq)
                                    TestDelayedRequestQueue = True
                                    FtReq = Nothing ' Request is now available, but is not ready to schedule because conflict is active
                                    Exit For
                                End If
                            Next

                            ' Setting FtReq to Nothing inside the For Each is the only sign that
                            ' the request was parked there.
                            If FtReq Is Nothing Then Continue Do

                            Dim FileKey As String
                            With FtReq
                                ' For the special temp folder name the key is NodeItemId alone;
                                ' otherwise it is the same prefix used in the busy-request check
                                ' above.
                                If FtReq.PrimaryFileName = SureSyncTempFolder Then
                                    FileKey = FtReq.NodeItemId
                                Else
                                    FileKey = FtReq.NodeItemId & FtReq.PrimaryFileName.ToUpperInvariant() & "\"
                                End If
                                ' At most one delete or rename per key can be active; a second one
                                ' for the same folder is parked until the first key is removed.
                                If m_BusyFolderDeletesAndRenames.ContainsKey(FileKey) Then
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                                      String.Format(
                                        "Moved to DelayedRequestQueue because folder delete/rename is already active blocking RequestId={0}, NodeItemId={1}, PrimaryFileName={2}",
                                        .RequestId, .NodeItemId, .PrimaryFileName
                                        ),
                                      True, True
                                    )
                                    m_DelayedRequestQueue.AddLast(FtReq)
                                    TestDelayedRequestQueue = True
                                    FtReq = Nothing
                                    Continue Do
                                End If

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                                  String.Format(
                                    "Selecting folder delete/rename with RequestId={0}, NodeItemId={1}, PrimaryFileName={2}",
                                    .RequestId, .NodeItemId, .PrimaryFileName
                                    ),
                                  True, True
                                )

                                ' Registering the key before returning is what makes later
                                ' requests for this folder see it as busy. If the key were left in
                                ' place after this request ends, later deletes or renames of the
                                ' same folder would keep being parked at the check above.
                                m_BusyFolderDeletesAndRenames.Add(FileKey, FtReq.RequestId)
                            End With

                            ' A folder delete or rename that passes every check skips the general
                            ' checks below.
                            Exit Do ' Move on and process this request
                        End If

                    End If
                End If

                ' Look for a request that is not already active for the same node item
                ' and is not blocking by a folder delete or rename. 
                If IsBusyFolderDeleteOrRename(FtReq, True) Then
                    ' Every request that reaches here, folder or not, is parked if
                    ' IsBusyFolderDeleteOrRename reports a conflicting delete or rename.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                      String.Format(
                        "Moved to DelayedRequestQueue because IsBusyFolderDelete=True. RequestId={0}, NodeItemId={1}, PrimaryFileName={2}",
                        FtReq.RequestId, FtReq.NodeItemId, FtReq.PrimaryFileName
                        ),
                      True, True
                    )
                    m_DelayedRequestQueue.AddLast(FtReq)
                    TestDelayedRequestQueue = True
                    FtReq = Nothing ' Request is now available, but is not ready to schedule because conflict is active
                ElseIf m_AllowDiskBusyThrottle AndAlso FtReq.IsCopyAction Then

                    ' Disk busy throttle is active, allow current copies to complete before starting a new one for the same drive

                    ' Add check for pending file copy rescehdule delay. We do this here because it is a shared queue.
                    Dim SkipThis As Boolean = False

                    ' In memory check for a pending reschedule delay because multiple files were reported busy all at once.
                    ' Delay is only until the first file is successfully copied without busy report
                    For Each ap As ActionPath In FtReq.ActionPaths
                        ' Source path is not considered
                        If ap.ActionResult = ActionPath.ActionResults.Pending Then ' Destination path
                            ' Each pending path looks up the service for its upper-cased server
                            ' name and asks whether DelayFileCopies is set. The first such path
                            ' parks the whole request; paths with any other ActionResult are
                            ' ignored.
                            If m_ComServiceSet.FindServiceByComputerName(ap.ComServerNameUpper).DelayFileCopies Then
                                ' The required source or destination logical drive has a non-zero file copy delay timeout in progress.
                                ' Add to the FtReq.Subfolder check for active drive access by this service instance.
                                ' This is a stopgap solution for a random access failure and is not related to disk busy throttle, but it makes good sense here.
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                                    String.Format(
                                        "Moved to DelayedRequestQueue because {3} set DelayFileCopies. RequestId={0}, NodeItemId={1}, PrimaryFileName={2}",
                                        FtReq.RequestId, FtReq.NodeItemId, FtReq.PrimaryFileName, ap.ComServerName
                                    ),
                                    True, True
                                )
                                SkipThis = True
                                ' The flag is OR-ed in so earlier flags survive. It marks the
                                ' request as parked for a drive delay rather than for a path
                                ' conflict.
                                FtReq.Flags = FtReq.Flags Or FileTaskRequest.RequestFlags.QueuedAsDrvDelayed
                                Exit For
                            End If
                        End If
                    Next

                    If SkipThis Then
                        m_DelayedRequestQueue.AddLast(FtReq)
                        TestDelayedRequestQueue = True
                        FtReq = Nothing
                        Continue Do
                    Else
                        ' A copy with no delaying drive is returned here.
                        Exit Do ' Move on and process this request
                    End If

                Else
                    ' Any request that is not a copy, or any request when the throttle is off, is
                    ' returned without the drive check.
                    Exit Do ' Move on to process FileTaskRequest
                End If

            Loop
            ' Stamped only for the request actually handed back, since every exit that yields
            ' Nothing leaves the Try before this line.
            FtReq.TaskStartTime = Date.UtcNow

        Catch ex As Exception
            ' Any exception is treated as fatal. m_Terminating is set, so the next call returns
            ' Nothing at the first check.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
            cMELRADEX.MELRADEX_TerminateProgram = True
            m_Terminating = True
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return FtReq

    End Function

    ' ===========================================
    ' Completed request queue
    Public ReadOnly Property CompletedRequestAvailable() As Boolean
        Get
            ' WaitOne(0) tests the manual-reset event without blocking and without clearing it. It
            ' stays signalled until GetCompletedFileTskReq empties the queue.
            Return m_CompletedRequestQueued.WaitOne(0)
        End Get
    End Property

    ''' <summary>
    ''' Exposes the event itself so a caller can wait on it together with other handles. It is reset
    ''' by GetCompletedFileTskReq when the queue becomes empty.
    ''' </summary>
    Public ReadOnly Property CompletedRequestReady() As ManualResetEvent
        Get
            Return m_CompletedRequestQueued
        End Get
    End Property

    ''' <summary>
    ''' Takes one completed request, releases its hold on m_QueueIndexes and gives parked requests
    ''' another chance, all while the queues are locked. Returns Nothing when the queue is empty;
    ''' the event reset and RequeueDelayedRequests still run in that case.
    ''' </summary>
    Public Function GetCompletedFileTskReq() As FileTaskRequest
        Dim FtReq As FileTaskRequest = Nothing
        Try
            LockQueues()
            ' Count is used as a Boolean, so any non-zero count is true.
            If m_CompletedRequestQueue.Count Then
                FtReq = m_CompletedRequestQueue.Dequeue

                With FtReq

                    ' m_QueueIndexes holds use counts under two keys per request: NodeItemId
                    ' alone, and NodeItemId plus the upper-cased PrimaryFileName. Each is
                    ' decremented and dropped at zero. Example: a count of 2 becomes 1 and stays;
                    ' a count of 1 becomes 0 and the key is removed, so FileInUse then returns
                    ' False for it.
                    If m_QueueIndexes.ContainsKey(.NodeItemId) Then
                        m_QueueIndexes.Item(.NodeItemId) -= 1
                        If m_QueueIndexes.Item(.NodeItemId) = 0 Then
                            m_QueueIndexes.Remove(.NodeItemId)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                              "Removing QueueIndex for NodeItemId=" & .NodeItemId, True, True
                            )
                        End If
                    Else
                        ' Unlike the other messages in this method, this one is not guarded by
                        ' LogIsActive.
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                          "QueueIndex NodeItemId not found=" & .NodeItemId,
                          True, True
                        )
                    End If

                    ' No trailing backslash here, matching the key that FileInUse tests. The
                    ' folder keys in m_BusyFolderDeletesAndRenames end in a backslash and form a
                    ' separate set.
                    Dim FileKey As String = .NodeItemId & .PrimaryFileName.ToUpperInvariant
                    If m_QueueIndexes.ContainsKey(FileKey) Then
                        m_QueueIndexes.Item(FileKey) -= 1
                        If m_QueueIndexes.Item(FileKey) = 0 Then
                            m_QueueIndexes.Remove(FileKey)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                              "Removing QueueIndex for FileKey=" & FileKey, True, True
                            )
                        End If
                    Else
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                          "QueueIndex FileKey not found=" & FileKey,
                          True, True
                        )
                    End If


                End With

            End If

            ' Resetting only when the queue is empty keeps the event set while more completions
            ' remain, so a waiter can keep looping on it.
            If m_CompletedRequestQueue.Count = 0 Then
                m_CompletedRequestQueued.Reset()
            End If

            ' A completion can free the folder or file that parked requests were waiting on, so
            ' they are requeued while the queue lock is still held.
            RequeueDelayedRequests()

        Catch ex As Exception
            ' Rethrown unchanged; Finally still releases the file id and the lock.
            Throw

        Finally

            If FtReq IsNot Nothing Then
                ' Runs even if a later step threw, so the row's file id is released for every
                ' request that was dequeued.
                RemoveFileId(FtReq.FileActionsRow)
            End If
            UnlockQueues()
        End Try

        Return FtReq

    End Function

    ' ===========================================
    ' Remote service busy throttle

    Public Sub ClearEventFilter()
        ' Drops every root and its filters at once. Until SetEventFilter runs again, every
        ' SearchEventFilter call returns False.
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ClearEventFilter", -2)
            SyncLock m_SelfGenChangeEventsLock
                m_SelfGenEventRoots.Clear()
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when an unexpired filter sits on the exact path. It also returns True at an
    ''' unexpired ancestor filter marked as a folder truncation, or at one marked for security
    ''' changes when the event carries only security-change and close bits. Expired filters met on
    ''' the way are removed, so a search also prunes the table.
    ''' </summary>
    Public Function SearchEventFilter(RelIdx As Integer, RootIndex As Integer, Subpath As String, EventTime As Date, USN_ReasonCode As USN_ReasonCodes) As Boolean
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.SearchEventFilter", -2)
            ' RelIdx fills the upper 32 bits and RootIndex the lower, giving one key per relation
            ' and root. Example: RelIdx 3 and RootIndex 5 give 3 << 32 = 12884901888, Or 5 =
            ' 12884901893. SetEventFilter and DiscardObsoleteEventFilters build the same key.
            Dim Key As Int64 = CLng(RelIdx) << 32 Or RootIndex
            Dim SelfGenEventRoot As SelfGenEventRoot = Nothing
            SyncLock m_SelfGenChangeEventsLock
                ' Since this routine is usually rejecting messages,
                ' it precedes tracing code with IsActive check to avoid the call overhead if not tracing.
                If m_SelfGenEventRoots.TryGetValue(Key, SelfGenEventRoot) Then

                    Dim SelfGenChangeEvent As SelfGenEventRoot.SelfGenEvent = Nothing

                    ' The event path is upper-cased and stripped of a trailing backslash before
                    ' lookup, matching how SetEventFilter writes its folder keys.
                    Dim SubFolder As String = cMELRADEX.MELRADEX_NoBackslashAtEnd(Subpath, "").ToUpperInvariant
                    If SelfGenEventRoot.SelfGenChangeEvents.TryGetValue(SubFolder, SelfGenChangeEvent) Then
                        ' An event later than ExpireTime shows the filter is stale. It is removed
                        ' and the search goes on to the ancestors instead of answering True; an
                        ' event exactly at ExpireTime still matches.
                        If EventTime > SelfGenChangeEvent.ExpireTime Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                              String.Format(
                               "Removing obsolete filter for RelIdx={0}, RootIndex={1}, SubPath={2}, ExpireTime={3:o}, NewEventTime={4:o}, ",
                               RelIdx, RootIndex, SubFolder, SelfGenChangeEvent.ExpireTime.ToLocalTime, EventTime.ToLocalTime
                              ),
                              True, True
                            )
                            SelfGenEventRoot.SelfGenChangeEvents.Remove(SubFolder)
                        Else
                            Return True
                        End If
                    End If

                    ' Walks up one directory per pass. It ends with False once the remaining path
                    ' is shorter than two characters, or with True via Exit Do at the first
                    ' unexpired ancestor that applies. Unexpired ancestors that do not apply are
                    ' passed over.
                    Do
                        SubFolder = cMELRADEX.MELRADEX_GetDirFromPath(SubFolder, False)
                        If Len(SubFolder) < 2 Then Return False
                        If SelfGenEventRoot.SelfGenChangeEvents.TryGetValue(SubFolder, SelfGenChangeEvent) Then
                            If EventTime > SelfGenChangeEvent.ExpireTime Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                                     String.Format(
                                      "Removing obsolete filter for RelIdx={0}, RootIndex={1}, SubPath={2}, ExpireTime={3:o}, NewEventTime={4:o}, ",
                                      RelIdx, RootIndex, SubFolder, SelfGenChangeEvent.ExpireTime.ToLocalTime, EventTime.ToLocalTime
                                     ),
                                     True, True
                                   )
                                SelfGenEventRoot.SelfGenChangeEvents.Remove(SubFolder)
                            Else
                                ' Lib USN_ReasonCodes.USN_REASON_SECURITY_CHANGE = 2048&
                                Dim IsFolderSecurityChangeEvent As Boolean = (USN_ReasonCode And USN_ReasonCodes.USN_REASON_SECURITY_CHANGE) <> 0 AndAlso
                                   (USN_ReasonCode And Not (USN_ReasonCodes.USN_REASON_SECURITY_CHANGE Or USN_ReasonCodes.USN_REASON_CLOSE)) = 0 AndAlso
                                   SelfGenChangeEvent.IsFolderSecurityChange

                                ' The security case needs three things: the security-change bit
                                ' set, no bits other than security-change and close, and the
                                ' filter flagged for security changes. Example: security-change
                                ' plus close qualifies, but adding any further reason bit does
                                ' not, and the walk goes on upward.
                                If SelfGenChangeEvent.IsFolderTrunc OrElse IsFolderSecurityChangeEvent Then
                                    Exit Do
                                End If
                            End If
                        End If

                    Loop
                    ' Reached only through Exit Do. A missing root falls past End SyncLock and
                    ' returns the default False.
                    Return True
                End If

            End SyncLock

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Function

    ''' <summary>
    ''' Records filters for the non-source action paths of a request. With ForCompletion False each
    ''' filter gets the never-expire time, so SearchEventFilter answers True for matching events
    ''' while that holds. With ForCompletion True the expiry becomes the current UTC time; later
    ''' events then remove the filter in SearchEventFilter, and DiscardObsoleteEventFilters drains
    ''' it.
    ''' </summary>
    Private Sub SetEventFilter(ftRequest As FileTaskRequest, ForCompletion As Boolean)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.SetEventFilter", -2)

            With ftRequest
                Select Case .FileAction
                    Case FileTaskRequest.ActionRequests.ll_CopyCancel, FileTaskRequest.ActionRequests.ll_CopyLogSource, FileTaskRequest.ActionRequests.ll_CopyLogDestination, FileTaskRequest.ActionRequests.ll_MakeReadOnly
                        ' Do not add an event filter for any of these actions
                        Return
                End Select

                SyncLock m_SelfGenChangeEventsLock
                    For Each ap As ActionPath In ftRequest.ActionPaths
                        ' Source paths add no filter in either branch; only non-source paths with
                        ' ChangeEventFiltered set are handled.
                        If ap.IsSourcePath Then
                            With ap
                                If .SuperOpenParams Is Nothing OrElse
                                   (.SuperOpenParams.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseOplockRequest) = 0 Then
                                Else
                                    ' With the strict rules for when an oplock is released or broken.
                                    ' SourcePaths, which must acquire oplock before any actions, do not block later actions by driving change events.
                                End If

                            End With

                        ElseIf (ap.Flags And ActionPath.FileHistoryFlags.ChangeEventFiltered) <> 0 Then
                            Dim AllowAddFilter As Boolean = True
                            ' On completion, None skips the path, Pending and Completed refresh
                            ' the filter, and any other result passes AllowAddFilter False, which
                            ' makes UpdateFilterItem remove an existing filter. Before completion,
                            ' only Pending and Completed paths are filtered and nothing is
                            ' removed.
                            If ForCompletion Then
                                Select Case ap.ActionResult
                                    Case ActionPath.ActionResults.None
                                        Continue For ' skip this action path
                                    Case ActionPath.ActionResults.Pending, ActionPath.ActionResults.Completed
                                    ' Add the filter because we need it
                                    Case Else ' Busy, Failed, Cancel
                                        AllowAddFilter = False
                                End Select
                            Else
                                If ap.ActionResult <> ActionPath.ActionResults.Pending AndAlso
                                   ap.ActionResult <> ActionPath.ActionResults.Completed Then
                                    Continue For
                                End If
                            End If

                            Dim ExpireTime As Date
                            If ForCompletion Then
                                ' An expiry of now lets a completion's filter lapse: the first
                                ' event for the path stamped after this moment removes it.
                                ExpireTime = Date.UtcNow
                            Else
                                ' This constant is the never-expire value that UpdateFilterItem
                                ' and DiscardObsoleteEventFilters compare against; paths with it
                                ' are not put on the expiry queue.
                                ExpireTime = New Date(655752672000000000L)
                            End If

                            Dim Key As Int64 = CLng(ftRequest.IdxRel) << 32 Or ap.RootIndex
                            Dim SelfGenEventRoot As SelfGenEventRoot = Nothing
                            ' Roots are created on first use per key; in this file only
                            ' ClearEventFilter removes them.
                            If Not m_SelfGenEventRoots.TryGetValue(Key, SelfGenEventRoot) Then
                                SelfGenEventRoot = New SelfGenEventRoot
                                With SelfGenEventRoot
                                    .RelIdx = ftRequest.IdxRel
                                    .RootIdx = ap.RootIndex
                                    m_SelfGenEventRoots.Add(Key, SelfGenEventRoot)
                                End With
                            End If

                            ' First filter: the item itself, Subfolder plus FileName. The
                            ' truncation flag is set only for a DeleteRealFolder whose existing
                            ' destination object is a directory. The security flag is set only for
                            ' a CreateRealFolder that carries a security descriptor.
                            Dim Subpath As String = (ftRequest.Subfolder & ap.FileName).ToUpperInvariant
                            UpdateFilterItem(SelfGenEventRoot, Subpath, ExpireTime, AllowAddFilter, ftRequest.IsFolder AndAlso
                                             ftRequest.FileAction = FileTaskRequest.ActionRequests.DeleteRealFolder AndAlso
                                             (ap.Flags And ActionPath.FileHistoryFlags.DstObjExisted) <> 0 AndAlso
                                             (ap.SuperOpenParams.CurAttributes And FileAttributes.Directory) <> 0,
                                             ftRequest.IsFolder AndAlso
                                             ftRequest.FileAction = FileTaskRequest.ActionRequests.CreateRealFolder AndAlso
                                             ap.SuperOpenParams.SecurityDescriptor IsNot Nothing
                                             )

                            ' Second filter: the containing folder, without a trailing backslash,
                            ' so events reported on the parent also match.
                            Subpath = cMELRADEX.MELRADEX_NoBackslashAtEnd(ftRequest.Subfolder, "").ToUpperInvariant
                            UpdateFilterItem(SelfGenEventRoot, Subpath, ExpireTime, AllowAddFilter, False, False)

                            ' For a rename target, the new path and its directory both get filters
                            ' with no special flags.
                            If Len(ap.NewFileName) > 0 Then
                                Subpath = cMELRADEX.MELRADEX_NoBackslashAtEnd(ap.NewFileName, "").ToUpperInvariant
                                UpdateFilterItem(SelfGenEventRoot, Subpath, ExpireTime, AllowAddFilter, False, False)

                                Subpath = cMELRADEX.MELRADEX_GetDirFromPath(ap.NewFileName, False).ToUpperInvariant
                                UpdateFilterItem(SelfGenEventRoot, Subpath, ExpireTime, AllowAddFilter, False, False)
                            End If
                        End If
                    Next

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                      String.Format(
                        "Total active filters={0:n0}",
                        SelfGenChangeEventsCount
                        ),
                      True, True
                    )
                End SyncLock

            End With

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Adds, refreshes or removes one filter, with EventTime as the expiry to store. With
    ''' AllowAddFilter True an existing entry is updated only when its expiry differs, and its flags
    ''' can be turned on but never off. With AllowAddFilter False an existing entry is removed and a
    ''' missing one stays missing.
    ''' </summary>
    Private Sub UpdateFilterItem(SelfGenEventRoot As SelfGenEventRoot, Subpath As String, EventTime As Date, AllowAddFilter As Boolean, IsFolderTrunc As Boolean, IsFolderSecurityChange As Boolean)
        With SelfGenEventRoot
            ' using get to test for surrounding folder filter that might have trunc set, use temp construct so only single copy of test is required.
            Dim TempEvt As SelfGenEventRoot.SelfGenEvent = Nothing
            If .SelfGenChangeEvents.TryGetValue(Subpath, TempEvt) Then

                If AllowAddFilter Then
                    ' If the stored expiry already equals EventTime, nothing changes, including
                    ' the flags passed in.
                    If .SelfGenChangeEvents(Subpath).ExpireTime <> EventTime Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                          String.Format(
                            "UpdateFilterItem Updating RelIdx={0}, RootIdx={1}, Subpath={2}, EventTime.ToLocalTime={3:o}, IsFolderTrunc={4}, IsFolderSecurityChange={5}",
                            .RelIdx, .RootIdx, Subpath, EventTime.ToLocalTime, IsFolderTrunc, IsFolderSecurityChange
                            ),
                          True, True
                        )
                        If IsFolderTrunc Then .SelfGenChangeEvents(Subpath).IsFolderTrunc = True
                        If IsFolderSecurityChange Then .SelfGenChangeEvents(Subpath).IsFolderSecurityChange = True

                        .SelfGenChangeEvents(Subpath).ExpireTime = EventTime
                        ' NextSelfChangeExpire only moves earlier here, keeping it at or before
                        ' the earliest expiry stored; DiscardObsoleteEventFilters uses it to skip
                        ' work.
                        If EventTime < .NextSelfChangeExpire Then .NextSelfChangeExpire = EventTime
                        ' A path updated twice is enqueued twice. DiscardObsoleteEventFilters
                        ' copes by looking each queued path up again.
                        If EventTime < New Date(655752672000000000L) Then
                            ' Schedule for delayed ACK, only if not set for never expire
                            .NextSelfGenExpires.Enqueue(Subpath)
                        End If
                    End If
                Else
                    ' The subfolder might be deleted.  The change event is a delete event.
                    ' Return value remains true, but delete the subfolder change events.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                      String.Format(
                        "UpdateFilterItem removing RelIdx={0}, RootIdx={1}, Subpath={2}",
                        .RelIdx, .RootIdx, Subpath
                        ),
                      True, True
                    )
                    ' The path may still sit on NextSelfGenExpires; DiscardObsoleteEventFilters
                    ' drops such entries when it finds no filter for them.
                    .SelfGenChangeEvents.Remove(Subpath)
                    ' Do not bother to remove from the expired event queue.
                End If
            ElseIf AllowAddFilter Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                  String.Format(
                    "UpdateFilterItem Adding RelIdx={0}, RootIdx={1}, Subpath={2}, EventTime.ToLocalTime={3:o}, IsFolderTrunc={4}, IsFolderSecurityChange={5}",
                    .RelIdx, .RootIdx, Subpath, EventTime.ToLocalTime, IsFolderTrunc, IsFolderSecurityChange
                    ),
                  True, True
                )
                Dim tempSGEvt As New SelfGenEventRoot.SelfGenEvent With {
                  .IsFolderTrunc = IsFolderTrunc, .IsFolderSecurityChange = IsFolderSecurityChange, .ExpireTime = EventTime
                }
                .SelfGenChangeEvents.Add(Subpath, tempSGEvt)
                If EventTime < .NextSelfChangeExpire Then .NextSelfChangeExpire = EventTime
                If EventTime < New Date(655752672000000000L) Then
                    ' Schedule for delayed ACK, unless set for never expire
                    .NextSelfGenExpires.Enqueue(Subpath)
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Removes filters whose expiry is at or before EventTime, working from the front of
    ''' NextSelfGenExpires in the order paths were queued. The first lock gives a quick exit when
    ''' the root is unknown, or when EventTime is before NextSelfChangeExpire and ForceScan is
    ''' False.
    ''' </summary>
    Public Sub DiscardObsoleteEventFilters(EventTime As Date, RelIdx As Integer, RootIndex As Integer, Optional ForceScan As Boolean = False)
        Dim RoutineId As Integer
        Dim Key As Int64 = CLng(RelIdx) << 32 Or RootIndex
        Dim SelfGenEventRoot As SelfGenEventRoot = Nothing
        Dim RemoveCount As Integer
        SyncLock m_SelfGenChangeEventsLock
            ' Since this routine is usually rejecting messages,
            ' it precedes tracing code with IsActive check to avoid the call overhead if not tracing.
            If Not m_SelfGenEventRoots.TryGetValue(Key, SelfGenEventRoot) Then
                Return
            ElseIf (EventTime < SelfGenEventRoot.NextSelfChangeExpire) AndAlso Not ForceScan Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    With SelfGenEventRoot
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                          String.Format(
                            "Filters for RelIdx={0}, RootIndex={1}. SelfGenChangeEvents.Count={2:n0}, NextSelfChangeExpire.ToLocalTime={3:o}, NextSelfGenExpires.Count={4:n0}",
                            .RelIdx, .RootIdx, .SelfGenChangeEvents.Count, .NextSelfChangeExpire.ToLocalTime, .NextSelfGenExpires.Count
                          ),
                          True, True
                        )
                    End With
                End If
                Return
            End If
        End SyncLock

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.DiscardObsoleteEventFilters", -2)
            With SelfGenEventRoot

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(
                      String.Format(
                        "ForceScan={0}, EventTime={1:o}, RelIdx={2}, RootIndex={3}, NextSelfGenExpires.Count={4:n0}",
                        ForceScan, EventTime.ToLocalTime, RelIdx, RootIndex, .NextSelfGenExpires.Count
                      ),
                      True, True
                    )
                End If
                SyncLock m_SelfGenChangeEventsLock

                    ' Stops at the first queued path whose filter still expires in the future, so
                    ' later entries are not examined even if older. Example: with queue A (expires
                    ' 10:00), B (10:05), C (10:01) and EventTime 10:02, only A is removed; B stops
                    ' the loop and C waits.
                    Do While .NextSelfGenExpires.Count > 0
                        Dim FirstKey As String = .NextSelfGenExpires.Peek
                        Dim SelfGenChangeEvent As SelfGenEventRoot.SelfGenEvent = Nothing
                        If .SelfGenChangeEvents.TryGetValue(FirstKey, SelfGenChangeEvent) Then
                            ' Never-expire entries are only dequeued, not removed. Their filters
                            ' stay until a completion sets a real expiry or AllowAddFilter False
                            ' removes them.
                            If SelfGenChangeEvent.ExpireTime >= New Date(655752672000000000L) Then
                                .NextSelfGenExpires.Dequeue()
                                Continue Do
                            ElseIf SelfGenChangeEvent.ExpireTime > EventTime Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                                  String.Format(
                                    "Future expire time found for RelIdx={0}, RootIndex={1}, SubPath={2}, ExpireTime.ToLocalTime={3:o}",
                                    RelIdx, RootIndex, FirstKey, SelfGenChangeEvent.ExpireTime.ToLocalTime
                                  ),
                                  True, True
                                )
                                Exit Do
                            Else
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                                  String.Format(
                                    "Removing expired filter for RelIdx={0}, RootIndex={1}, SubPath={2}, ExpireTime.ToLocalTime={3:o}",
                                    RelIdx, RootIndex, FirstKey, SelfGenChangeEvent.ExpireTime.ToLocalTime
                                  ),
                                  True, True
                                )
                                .SelfGenChangeEvents.Remove(FirstKey)
                                .NextSelfGenExpires.Dequeue()
                                RemoveCount += 1
                            End If
                        Else
                            ' No filter exists for this path because UpdateFilterItem or
                            ' SearchEventFilter removed it earlier, so the stale queue entry is
                            ' just dropped.
                            .NextSelfGenExpires.Dequeue()
                        End If
                    Loop
                End SyncLock

            End With

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            ' The summary log takes the lock again to read the counts, and runs after an exception
            ' too.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                SyncLock m_SelfGenChangeEventsLock
                    With SelfGenEventRoot
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                          String.Format(
                            "Removed {0:n0} filters for RelIdx={1}, RootIndex={2}. SelfGenChangeEvents.Count={3:n0}, NextSelfChangeExpire.ToLocalTime={4:o}, NextSelfGenExpires.Count={5:n0}",
                            RemoveCount, .RelIdx, .RootIdx, .SelfGenChangeEvents.Count, .NextSelfChangeExpire.ToLocalTime, .NextSelfGenExpires.Count
                          ),
                          True, True
                        )
                    End With
                End SyncLock
            End If

            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ' ===========================================
    ' Sequential folder operations.

    ' When a folder delete or rename direct copy are active, this queue blocks all later operations on folders or items inside the folders.

    Public Function FileInUse(NodeItemId As String, FileName As String) As Boolean
        ' Tests the per-file use count key in m_QueueIndexes: NodeItemId followed by the
        ' upper-cased FileName, with no trailing backslash, the same form GetCompletedFileTskReq
        ' decrements. The NodeItemId-only key is not checked here.
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.FileInUse", 0)
            LockQueues()
            ' Assigning to the function name sets the return value, which the logging line then
            ' reuses.
            FileInUse = m_QueueIndexes.ContainsKey(NodeItemId & FileName.ToUpperInvariant())
            If FileInUse AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
              "FileInUse = True in QueueIndexes for " & NodeItemId & FileName.ToUpperInvariant(),
              True, True
            )

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            UnlockQueues()
        End Try
    End Function

    ' ===========================================

    ' Thread management

End Class
