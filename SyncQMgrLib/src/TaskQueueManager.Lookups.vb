' Provides lookups and cleanup over the request queues owned by TaskQueueManager: the keyed
' request queue, the delayed, busy and completed request queues, the journal work queue with its
' path index, and the completed journal work list. Most public methods push a routine id, take
' LockQueues, and in Finally pop the id and release the lock, so callers must not hold
' half-finished queue changes across them. MarkLostPaths marks one root's unfinished paths offline
' and retires requests that no longer wait on other targets. FindCompletedJrnlItem hands out a
' completed journal item whose QID is free, and JrnlItemAlreadyQueued can pull a queued journal
' item earlier by re-keying it. AddFileId and RemoveFileId keep a reference-counted set of busy
' file ids, and Dispose stops the pump and worker threads before releasing the lock and events.
Imports System.Collections.Generic
Imports System.IO
Imports MELRADEXEnumLib.MELRADEXEnums
Imports ZendaTec.FileTaskRequest
Imports DorleTra.MELRADEXMsgManagerSupport
Imports ZendaTec

Partial Public Class TaskQueueManager
    Implements IDisposable

    Private Const ProcessTime_DroppedPath As Date = #1/1/2100#

#Region "Publicly Accessible Methods"

    ''' <summary>
    ''' Holds the self-generated change events for one relation/root pair: a case-insensitive
    ''' dictionary of events, a queue of keys, and the next expiry time. The far-future default for
    ''' NextSelfChangeExpire is the same value MarkLostPaths writes when it resets a set, so a reset
    ''' set looks the same as a new one.
    ''' </summary>
    Private Class SelfGenEventRoot
        Public Property RelIdx As Integer
        Public Property RootIdx As Integer
        Public Property NextSelfChangeExpire As Date = #12/31/2078#
        ''' <summary>
        ''' OrdinalIgnoreCase means two keys that differ only in letter case refer to the same
        ''' event.
        ''' </summary>
        Public Property SelfGenChangeEvents As New Dictionary(Of String, SelfGenEvent)(500, StringComparer.OrdinalIgnoreCase)
        Public Property NextSelfGenExpires As New Queue(Of String)(200)

        Public Class SelfGenEvent
            Public Property IsFolderTrunc As Boolean
            Public Property IsFolderSecurityChange As Boolean
            Public Property ExpireTime As Date
        End Class
    End Class

#Region "Solve partial or never sent Rename|Delete error messages with self-cleaning objects"
    ''' <summary>
    ''' Handles a root that has gone offline for relation IdxRel by treating every unfinished path
    ''' on root IdxRoot as Offline, then completing each request, in either the request queue or the
    ''' delayed queue, that no longer waits on any non-source path. The whole method runs under
    ''' LockQueues, and the self-generated event lock is taken inside it just long enough to clear
    ''' that root's event set.
    ''' </summary>
    Public Sub MarkLostPaths(ByVal IdxRel As Integer, ByVal IdxRoot As Integer)

        Dim ftr As FileTaskRequest
        Dim PathSelfCleanCompleted As Boolean
        Dim bSelfCleaningPathsFound As Boolean
        Dim lRelRootIdx As Long
        Dim ProcedureId As Integer

        Try

            ProcedureId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.MarkLostPaths", -2)

            LockQueues()

            SyncLock m_SelfGenChangeEventsLock

                ' Packs relation and root into one 64-bit key, relation in the high 32 bits; for
                ' IdxRel=3 and IdxRoot=5 the key is 3*4294967296+5 = 12884901893.
                lRelRootIdx = CLng(IdxRel) << 32 Or CLng(IdxRoot)

                Dim RootEventSet As SelfGenEventRoot = Nothing
                If m_SelfGenEventRoots.TryGetValue(lRelRootIdx, RootEventSet) Then
                    RootEventSet.SelfGenChangeEvents.Clear()
                    RootEventSet.NextSelfGenExpires.Clear()
                    RootEventSet.NextSelfChangeExpire = #12/31/2078#
                End If

            End SyncLock

            ' A For Each over m_RequestQueue cannot continue after an entry is removed, so each
            ' pass removes at most one request, exits the loop and rescans from the start until a
            ' full pass finds nothing to remove.
            Do

                bSelfCleaningPathsFound = False

                For Each ftkp As KeyValuePair(Of String, FileTaskRequest) In m_RequestQueue

                    ftr = ftkp.Value

                    'IdxRel must be same for both before testing the paths
                    If ftr.IdxRel <> IdxRel Then
                        ftr = Nothing
                        Continue For
                    End If

                    ' A request counts as finished unless some NotCompleted non-source path lies
                    ' on another root. Example: source on root 1 NotCompleted, target on root 2
                    ' NotCompleted, target on root 3 Completed; MarkLostPaths(rel, 2) sets root 2
                    ' Offline, skips the source, and the request is retired.
                    PathSelfCleanCompleted = True
                    For Each ap As ActionPath In ftr.ActionPaths
                        If ap.ActionResult = ActionPath.ActionResults.NotCompleted Then
                            If ap.RootIndex = IdxRoot Then
                                'Pretend Offline was set in all notifications for this request
                                'Then we'll clear the queue of event objects related to it
                                ap.ActionResult = ActionPath.ActionResults.Offline
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Offline path set for RequestId={0}, RootPath={1}", ftr.RequestId, ap.RootPath), True, True)
                                End If
                            ElseIf Not ap.IsSourcePath Then
                                'Wait for all Non-Source paths to either complete, fail, or be set to offline
                                PathSelfCleanCompleted = False
                            End If
                        End If
                    Next
                    If PathSelfCleanCompleted Then
                        ' Releases the request's busy file id count before it leaves the queue.
                        ' FileTaskRequestComplete then runs on the entry's value after the entry
                        ' has been removed.
                        RemoveFileId(m_RequestQueue(ftkp.Key).FileActionsRow)
                        m_RequestQueue.Remove(ftkp.Key)
                        FileTaskRequestComplete(ftkp.Value)

                        bSelfCleaningPathsFound = True
                        Exit For
                    End If

                    ftr = Nothing
                Next
            Loop While bSelfCleaningPathsFound

            ' Same sweep over the delayed queue, restarted after each removal for the same
            ' enumeration reason. Unlike the first loop, it releases no busy file id count.
            Do

                bSelfCleaningPathsFound = False

                For Each ftrdly As FileTaskRequest In m_DelayedRequestQueue

                    If ftrdly.IdxRel <> IdxRel Then
                        Continue For
                    End If

                    PathSelfCleanCompleted = True
                    For Each ap As ActionPath In ftrdly.ActionPaths
                        If ap.ActionResult = ActionPath.ActionResults.NotCompleted Then
                            If ap.RootIndex = IdxRoot Then
                                'Pretend Offline was set in all notifications for this request
                                'Then we'll clear the queue of event objects related to it
                                ap.ActionResult = ActionPath.ActionResults.Offline
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Offline path set for RequestId={0}, RootPath={1}", ftrdly.RequestId, ap.RootPath), True, True)
                                End If
                            ElseIf Not ap.IsSourcePath Then
                                'Wait for all Non-Source paths to either complete, fail, or be set to offline
                                PathSelfCleanCompleted = False
                            End If
                        End If
                    Next
                    If PathSelfCleanCompleted Then
                        m_DelayedRequestQueue.Remove(ftrdly)
                        FileTaskRequestComplete(ftrdly)
                        bSelfCleaningPathsFound = True
                        Exit For
                    End If
                Next
            Loop While bSelfCleaningPathsFound
            ' Runs after both queues are pruned, while LockQueues is still held.
            RequeueDelayedRequests()

        Catch ex As Exception
            ' Errors are attached and rethrown. Finally always pops the routine id and calls
            ' UnlockQueues.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ProcedureId)
            UnlockQueues()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first completed journal item whose QID QIDInUseCounts reports as not in use, and
    ''' removes it from m_CompletedJrnlWork. Returns Nothing when every item is still in use or the
    ''' list is empty. Before the scan, it sets TestDelayedRequestQueue when no request is busy and
    ''' then calls RequeueDelayedRequests.
    ''' </summary>
    Public Function FindCompletedJrnlItem() As FileTaskRequest

        Dim ftr As FileTaskRequest = Nothing
        Dim ProcedureId As Integer

        Try

            ProcedureId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.FindCompletedJrnlItem", -2)

            LockQueues()

            If m_BusyRequests.Count = 0 Then
                TestDelayedRequestQueue = True
            End If
            RequeueDelayedRequests()

            ' These counters are passed to QIDInUseCounts for every item tested and are logged
            ' only when no free item was found.
            Dim NumJrnlWorkQueue, NumRequestQueue, NumDelayedRequestQueue, NumBusyRequest, NumCompletedRequestQueue As Integer
            For Each cjr As FileTaskRequest In m_CompletedJrnlWork

                If Not QIDInUseCounts(cjr, NumJrnlWorkQueue, NumRequestQueue, NumDelayedRequestQueue, NumCompletedRequestQueue, NumBusyRequest) Then
                    ftr = cjr
                    ' Removing the item inside the For Each is followed straight away by Exit Try,
                    ' so the changed list is never enumerated again. Exit Try also skips the
                    ' counter log and goes to Finally.
                    m_CompletedJrnlWork.Remove(cjr)
                    Exit Try
                End If

            Next

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QIDInUseCounts NumBusyRequest={0:n0}, NumCompletedRequestQueue={1:n0}" & vbCrLf &
"NumDelayedRequestQueue={2:n0}, NumJrnlWorkQueue={3:n0}, NumRequestQueue={4:n0}", NumBusyRequest, NumCompletedRequestQueue, NumDelayedRequestQueue, NumJrnlWorkQueue, NumRequestQueue), True, True)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ProcedureId)
            UnlockQueues()
        End Try

        Return ftr

    End Function

    ''' <summary>
    ''' Reads the count without taking LockQueues.
    ''' </summary>
    Public ReadOnly Property NumBusyRequests As Integer
        Get
            Return m_BusyRequests.Count
        End Get
    End Property

    ''' <summary>
    ''' Counts completed journal folder scans for one relation whose PrimaryFileName is "*". The
    ''' result is logged in Finally, so the log line is also written when the loop throws.
    ''' </summary>
    Public Function NumCompletedJrnlScans(ByVal IdxRel As Integer) As Integer

        'NOTE: Restarts can repeat scans of the same path.
        'We only need to requeue completed scans once.

        Dim NumCompletedScans = 0
        Dim ProcedureId As Integer
        Try

            ProcedureId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.NumCompletedJrnlScans", -2)

            LockQueues()

            For Each cjr As FileTaskRequest In m_CompletedJrnlWork
                If cjr.IdxRel = IdxRel AndAlso cjr.IsFolderScan AndAlso cjr.PrimaryFileName = "*" Then
                    NumCompletedScans += 1
                End If
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumCompletedJrnlScans={0:n0} for IdxRel={1:n0}", NumCompletedScans, IdxRel), True, True)
            End If
            cMELRADEX.MELRADEX_RoutinePop(ProcedureId)
            UnlockQueues()
        End Try

        Return NumCompletedScans

    End Function

    ''' <summary>
    ''' Reports whether a journal item for this relation and path is already pending or completed,
    ''' and returns True in both cases. The pending index key is the relation, "|" and the
    ''' upper-cased path; for IdxRel=7 and path "c:\data\" the key is "7|C:\DATA\". A pending item
    ''' can only be moved earlier: a NewProcessTime later than its WhenToProcess leaves it
    ''' unchanged.
    ''' </summary>
    Public Function JrnlItemAlreadyQueued(ByVal IdxRel As Integer, ByVal Path As String, ByVal NewProcessTime As DateTime) As Boolean

        Dim AlreadyQueued As Boolean = False
        Dim ProcedureId As Integer

        Try

            ProcedureId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.JrnlItemAlreadyQueued", -2)

            LockQueues()

            Dim IdxKeyRelPath As String = IdxRel.ToString & "|" & Path.ToUpperInvariant
            'if Jrnl Item hasn't been processed then
            Dim QueuedJrnlItem As FileTaskRequest = Nothing

            If m_JrnlWorkQueueIndexes.TryGetValue(IdxKeyRelPath, QueuedJrnlItem) Then

                If QueuedJrnlItem.WhenToProcess > NewProcessTime Then

                    'Reduce the time to process the request
                    Dim qjrLocal = QueuedJrnlItem
                    ' The old key must be built before WhenToProcess and JrnlItemNumber change, or
                    ' the Remove below would look up a key that was never stored.
                    Dim OldJrnlItemKey As String = JrnlItemKey(QueuedJrnlItem)

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Altering JrnlWorkQueue JrnlItemNumber={0} to JrnlItemNumber={1}, WhenToProcess from {2} to {3}",
                                                                                          qjrLocal.JrnlItemNumber, m_JrnlItemNumber + 1, qjrLocal.WhenToProcess.ToLocalTime, NewProcessTime.ToLocalTime), True, True)

                    'Remove the jrnl item from the queue
                    m_JrnlWorkQueue.Remove(OldJrnlItemKey)

                    'Change the process time
                    qjrLocal.WhenToProcess = NewProcessTime

                    'Change the jrnl item counter
                    m_JrnlItemNumber += 1
                    ' A fresh sequence number keeps the new key unique even when another item has
                    ' the same processing time.
                    qjrLocal.JrnlItemNumber = m_JrnlItemNumber

                    'Adding the jrnl item back into the queue, but with a new time
                    m_JrnlWorkQueue.Add(JrnlItemKey(QueuedJrnlItem), QueuedJrnlItem)
                    ' Signals m_JrnlWorkQueued because the queue now holds an item with an earlier
                    ' processing time.
                    m_JrnlWorkQueued.Set()

                    qjrLocal = Nothing

                End If

                Dim qjrJrnlWorkQueue = QueuedJrnlItem

                cMELRADEX.cMELRADEXLog.InsertMsg("Found queued Jrnl: " &
                        String.Format("QID={0}, JrnlItemNumber={1}, WhenToProcess.ToLocalTime={2}, Path={3}{4}",
                                      qjrJrnlWorkQueue.QID.ToString, qjrJrnlWorkQueue.JrnlItemNumber, qjrJrnlWorkQueue.WhenToProcess.ToLocalTime,
                                      qjrJrnlWorkQueue.Subfolder, qjrJrnlWorkQueue.PrimaryFileName), True, True)

                AlreadyQueued = True
                qjrJrnlWorkQueue = Nothing

            Else

                ' When nothing is pending, the completed journal list is searched. Each entry's
                ' NodeItemId plus upper-cased PrimaryFileName is compared against the same key
                ' string.
                For Each cjrCompleted In m_CompletedJrnlWork
                    If cjrCompleted.NodeItemId & cjrCompleted.PrimaryFileName.ToUpperInvariant = IdxKeyRelPath Then
                        QueuedJrnlItem = cjrCompleted
                        Exit For
                    End If
                Next

                If QueuedJrnlItem Is Nothing Then
                    Exit Try
                End If

                Dim qjrCompletedQueue = QueuedJrnlItem
                cMELRADEX.cMELRADEXLog.InsertMsg("Found completed Jrnl: " & String.Format("QID={0}, JrnlItemNumber={1}, Path={2}{3}", qjrCompletedQueue.QID.ToString, qjrCompletedQueue.JrnlItemNumber, qjrCompletedQueue.Subfolder, qjrCompletedQueue.PrimaryFileName), True, True)

                AlreadyQueued = True
                qjrCompletedQueue = Nothing

            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ProcedureId)
            UnlockQueues()
        End Try

        Return AlreadyQueued

    End Function

    ''' <summary>
    ''' Checks only m_QueueIndexes, using NodeItemId followed by the upper-cased PrimaryFileName as
    ''' the key, so the match ignores the case of the file name but not of NodeItemId. The other
    ''' queues are not consulted.
    ''' </summary>
    Public Function RequestAlreadyExists(ByVal Request As FileTaskRequest) As Boolean

        Dim AlreadyExists As Boolean = False
        Dim ProcedureId As Integer

        Try

            ProcedureId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.RequestAlreadyExists", -2)
            LockQueues()

            Dim key As String = Request.NodeItemId & Request.PrimaryFileName.ToUpperInvariant
            AlreadyExists = m_QueueIndexes.ContainsKey(key)
            If AlreadyExists AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Request key={0} is already in QueueIndexes", key), True, True)
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ProcedureId)
            UnlockQueues()
        End Try

        Return AlreadyExists

    End Function

    ''' <summary>
    ''' Builds the sort key for m_JrnlWorkQueue. The first 23 characters of the round-trip "o"
    ''' format are yyyy-MM-ddTHH:mm:ss.fff, so the key keeps millisecond precision and drops
    ''' sub-millisecond ticks and any offset suffix. A nine-digit zero-padded sequence number
    ''' follows; item 42 gives "|000000042". Items falling in the same millisecond are ordered by
    ''' that number.
    ''' </summary>
    Private Function JrnlItemKey(ByVal JrnlItem As FileTaskRequest) As String
        Return JrnlItem.WhenToProcess.ToString("o").Substring(0, 23) & "|" & JrnlItem.JrnlItemNumber.ToString("000000000")
    End Function

#End Region

#Region "Contact with SourceChangeMgr object"
    Public Delegate Function AnyScanPending(ByVal ftRequest As FileTaskRequest) As Boolean

    Public Delegate Sub ReleaseFileLock(ByVal ftRequest As FileTaskRequest)

#End Region

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Shuts down in dependency order: wake and stop the pump thread, terminate worker threads,
        ' then dispose the queue lock and the three events. disposedValue is set even when
        ' disposing is False, so later calls do nothing.
        Dim iProcId As Integer
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    iProcId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.Dispose", -2)
                    ' Stop thread
                    If m_PumpReqThread IsNot Nothing Then
                        ' Setting the event releases a pump thread blocked on it so the Join can
                        ' finish. The thread is aborted only if it has not ended within 3 seconds.
                        m_RequestQueued.Set() 'Release pend
                        If Not m_PumpReqThread.Join(System.TimeSpan.FromSeconds(3)) Then
                            m_PumpReqThread.Abort()
                        End If
                        m_PumpReqThread = Nothing
                    End If

                    'Dispose worker threads
                    Call WorkerThreadItem.TerminateAllThreads()

                    'Note:
                    'Order should match the call to release items in the reverse order
                    If m_LockQueues IsNot Nothing Then
                        m_LockQueues.Dispose()
                        m_LockQueues = Nothing
                    End If

                    'Release the events.
                    If m_JrnlWorkQueued IsNot Nothing Then
                        m_JrnlWorkQueued.Dispose()
                        m_JrnlWorkQueued = Nothing
                    End If
                    If m_RequestQueued IsNot Nothing Then
                        m_RequestQueued.Dispose()
                        m_RequestQueued = Nothing
                    End If
                    If m_CompletedRequestQueued IsNot Nothing Then
                        m_CompletedRequestQueued.Dispose()
                        m_CompletedRequestQueued = Nothing
                    End If
                Catch ex As Exception
                    ' Errors during disposal are reported through MELRADEX_AssertNotify rather
                    ' than rethrown, so Dispose itself does not throw from this block.
                    MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(iProcId)
                End Try
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Sub CancelActiveRequests(ByVal ServiceItem As MELRADEXComServiceSetLib.ComServiceItem)

    End Sub

#End Region

#Region "DetermineReadyOrDelay Helper Methods"
    ''' <summary>
    ''' Returns True when the request's NodeItemId starts with the key of any folder delete or
    ''' rename in m_BusyFolderDeletesAndRenames; for example a key "AB" delays a request whose
    ''' NodeItemId is "ABC". Folder deletes return False at once and are never delayed by this
    ''' check. The method takes no lock of its own.
    ''' </summary>
    Private Function IsBusyFolderDeleteOrRename(ByVal Request As FileTaskRequest, ByVal Trace As Boolean) As Boolean

        With Request
            If .FileAction = ActionRequests.Delete AndAlso
                .IsFolder Then
                Return False
            End If

            'This routine is called before requests enter the queue to see if it has a deleted/renamed parent folder in process.
            'If so, then return TRUE to flag that it is delayed

            For Each bfdr As KeyValuePair(Of String, Guid) In m_BusyFolderDeletesAndRenames
                If .NodeItemId.StartsWith(bfdr.Key) Then
                    If Trace AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Delaying RequestId={0} because an active folder delete or rename was found for RequestId={1}, NodeItemId={2}", .RequestId, bfdr.Value.ToString, bfdr.Key), True, True)
                    Return True
                End If
            Next

        End With

        Return False

    End Function

    ''' <summary>
    ''' Like IsFolderDeleteQueued's neighbour above, but it scans m_QueuedFolderDeletes and takes
    ''' LockQueues itself. It returns False at once when m_RequestQueue is empty. Unlike
    ''' IsBusyFolderDeleteOrRename, it applies to folder delete requests too.
    ''' </summary>
    Public Function IsFolderDeleteQueued(ByVal Request As FileTaskRequest, ByVal Trace As Boolean) As Boolean

        'Same as above but check queue for folder deletes
        'If so, then return TRUE to flag that it is delayed
        Dim rc As Boolean = False

        Try

            LockQueues()
            If m_RequestQueue.Count = 0 Then Exit Try

            With Request

                For Each qfd As KeyValuePair(Of String, Guid) In m_QueuedFolderDeletes
                    If .NodeItemId.StartsWith(qfd.Key) Then
                        If Trace Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Delaying RequestId={0} because a folder delete is queued for RequestId={1}, NodeItemId={2}", .RequestId, qfd.Value.ToString, qfd.Key), True, True)
                        End If
                        rc = True
                        Exit Try
                    End If
                Next

            End With

        Catch ex As Exception
            ' Rethrows unchanged. Finally still calls UnlockQueues, including on the early Exit
            ' Try paths.
            Throw
        Finally
            UnlockQueues()
        End Try

        Return rc

    End Function

#End Region

#Region "Touching a complete general list of files exists" '20151219

    ''' <summary>
    ''' Returns the live set rather than a snapshot, so callers see ids added or removed after the
    ''' call.
    ''' </summary>
    Public ReadOnly Property BusyFileIds As HashSet(Of Integer)
        Get
            Return _BusyFileIds
        End Get
    End Property

    ''' <summary>
    ''' Counts how many queued requests reference each FileId. The first reference also adds the id
    ''' to _BusyFileIds; for example two requests on file 12 give a count of 2 while the set holds
    ''' 12 once. Detached and deleted rows are not counted.
    ''' </summary>
    Private Sub AddFileId(ByVal FileActionsRow As SyncDBLib.DBTables.FileActionsRow)

        If FileActionsRow Is Nothing Then Exit Sub
        If FileActionsRow.RowState = DataRowState.Detached OrElse
            FileActionsRow.RowState = DataRowState.Deleted Then
            Exit Sub
        End If

        With FileActionsRow
            If m_BusyFileIds.ContainsKey(.FileId) Then
                m_BusyFileIds(.FileId) += 1
            Else
                m_BusyFileIds.Add(.FileId, 1)
                _BusyFileIds.Add(.FileId)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Undoes one AddFileId. When the count reaches zero, the id leaves both the dictionary and the
    ''' set, and unknown ids are ignored. Detached rows are skipped because they carry no FileId to
    ''' read.
    ''' </summary>
    Private Sub RemoveFileId(ByVal FileActionsRow As SyncDBLib.DBTables.FileActionsRow)

        If FileActionsRow Is Nothing Then Exit Sub

        If FileActionsRow.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        Dim lFileId As Integer
        If FileActionsRow.RowState = DataRowState.Deleted Then
            ' A deleted DataRow cannot be read through its current version, so the FileId is taken
            ' from the original version.
            lFileId = CInt(FileActionsRow("FileId", DataRowVersion.Original))
        Else
            lFileId = FileActionsRow.FileId
        End If

        If m_BusyFileIds.ContainsKey(lFileId) Then
            m_BusyFileIds(lFileId) -= 1
            If m_BusyFileIds(lFileId) <= 0 Then
                m_BusyFileIds.Remove(lFileId)
                _BusyFileIds.Remove(lFileId)
            End If

        End If

    End Sub

#End Region

#Region "Testing Synchronizer Support"
    ''' <summary>
    ''' Collects every request in the request, delayed, busy and completed request queues whose
    ''' NodeItemId starts with the given prefix, skipping entries whose PrimaryFileName equals the
    ''' temporary folder name constant. The journal queues are not searched. An empty list means
    ''' nothing under that prefix is queued.
    ''' </summary>
    Public Function ActiveActions(ByVal NodeItemId As String) As List(Of FileTaskRequest)

        Dim alFtr As New List(Of FileTaskRequest)
        Dim ProcedureId As Integer

        Try

            ProcedureId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ActiveActions", -2)

            LockQueues()

            For Each rq As FileTaskRequest In m_RequestQueue.Values

                If rq.NodeItemId.StartsWith(NodeItemId) AndAlso rq.PrimaryFileName <> SureSyncTempFolder Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("RequestQueue item in use: " & rq.NodeItemId & rq.PrimaryFileName, True, True)
                    alFtr.Add(rq)
                End If

            Next

            For Each rqDly As FileTaskRequest In m_DelayedRequestQueue

                If rqDly.NodeItemId.StartsWith(NodeItemId) AndAlso rqDly.PrimaryFileName <> SureSyncTempFolder Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("DelayedRequestQueue item in use: " & rqDly.NodeItemId & rqDly.PrimaryFileName, True, True)
                    alFtr.Add(rqDly)
                End If

            Next

            For Each rqBusy As FileTaskRequest In m_BusyRequests.Values
                With rqBusy
                    If .NodeItemId.StartsWith(NodeItemId) AndAlso .PrimaryFileName <> SureSyncTempFolder Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("BusyRequest item in use: " & .NodeItemId & .PrimaryFileName, True, True)
                        alFtr.Add(rqBusy)
                    End If
                End With
            Next

            For Each rqCompleted As FileTaskRequest In m_CompletedRequestQueue

                If rqCompleted.NodeItemId.StartsWith(NodeItemId) AndAlso rqCompleted.PrimaryFileName <> SureSyncTempFolder Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("CompletedRequestQueue item in use: " & rqCompleted.NodeItemId & rqCompleted.PrimaryFileName, True, True)
                    alFtr.Add(rqCompleted)
                End If

            Next

            If alFtr.Count > 0 AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} ActiveActions found for NodeItemId={1}", alFtr.Count, NodeItemId), True, True)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ProcedureId)
            UnlockQueues()
        End Try

        Return alFtr

    End Function
#End Region

End Class
