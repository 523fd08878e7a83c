' Puts file task requests and journal change events into queues, schedules them and sends them to
' the com services. AsyncSendRequests sends one batch of requests to their services in parallel.
' It waits for all of them, folds every result into the first request and hands that request to
' FileTaskRequestComplete. QueueJrnlWork merges each new journal event into a request already
' queued for the same path or the same volume/FRN rename key, and otherwise adds a new request.
' The ReQueue methods move an existing request to a new processing time. All of them change
' m_JrnlWorkQueue, m_JrnlWorkQueueIndexes, m_BusyRequests and the counters only between LockQueues
' and UnlockQueues, and each pairs MELRADEX_RoutinePush with MELRADEX_RoutinePop in a Finally.
Imports System.Text
Imports DorleTra
Imports MELRADEXEnumLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXMsgManager4.MELRADEXExtensions
Imports System.Threading
Imports System.Text.RegularExpressions
Imports ZendaTec
Imports SyncQMgrLib.DebugUtils


Partial Public Class TaskQueueManager : Implements IDisposable

    '
    '   Queue related variables
    '

    Friend Sub AsyncSendRequests(ByVal RequestsToSend As List(Of FileTaskRequest))

        ' Sends every request in the list to the com service of its server at the same time and
        ' blocks until all calls end. It then copies each returned request back into the list and
        ' folds the action path results and the first error into the list's first request, which
        ' is the only one passed to FileTaskRequestComplete. The Finally block always frees the
        ' requests from m_BusyRequests and decrements m_SentToServiceCount, even when a call or
        ' the merge throws.
        Dim RoutineIdx As Integer = -1
        Dim I As Integer
        Dim Request As FileTaskRequest
        Dim WaitHandles() As WaitHandle
        ' These start as one-element arrays so the Finally loop over AsyncResults has an array to
        ' walk even if an exception comes before the ReDim below.
        Dim AsyncCalls(0) As ComServiceItem.FileIOFileTaskRequestDelegate
        Dim AsyncResults(0) As IAsyncResult


        Try
            ' Log lines are held in a buffer while the batch runs, and the Finally block flushes
            ' them.
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = 30
            RoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.AsyncSendRequests", -2)

            ReDim WaitHandles(RequestsToSend.Count - 1)
            ReDim AsyncCalls(RequestsToSend.Count - 1)
            ReDim AsyncResults(RequestsToSend.Count - 1)

            For I = 0 To RequestsToSend.Count - 1
                ' The service is found by the request's ComServerName. If no service is found,
                ' only this request fails and the rest of the batch still runs.
                Dim ComService As ComServiceItem = m_ComServiceSet.FindServiceByComputerName(RequestsToSend.Item(I).ComServerName)

                If ComService Is Nothing Then
                    '
                    '   Handle a corrupted entry...once we get this 
                    '   it messages the one corrupted item in the queue
                    '   only...the rest will be processed.
                    For Each AP As ActionPath In RequestsToSend.Item(I).ActionPaths
                        ' Only paths still Pending are marked as failures, so a result already
                        ' recorded on a path is kept.
                        If AP.ActionResult = ActionPath.ActionResults.Pending Then
                            AP.ActionResult = ActionPath.ActionResults.Failure
                            AP.ResultEx = New MELRADEXException(cMELRADEX, Nothing, 3, String.Format(MELRADEX_Msg(5483), RequestsToSend.Item(I).ComServerName), MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.QueueWork)
                        End If
                    Next

                    ' This slot gets an event that is already set, so WaitAll does not block on
                    ' it. AsyncCalls(I) stays Nothing, so the result merge after the wait skips
                    ' this request.
                    WaitHandles(I) = New ManualResetEvent(True)
                Else

                    '
                    '   For now if the file action is a copy 
                    '   and it is coming back to the same machine we 
                    '   reconnect through the loopback address. This is
                    '   because of a deficiency in the server share api
                    '   related to change notifications. It does not appear
                    '   that we get them on the server copy initiating the
                    '   server share.
                    If ComService IsNot m_ComServiceSet.LocalServiceItem Then
                        ' A remote file copy is sent to the local service instead, as CopyLocal.
                        ' Folders and requests that are not copies keep the service that was
                        ' found.
                        If RequestsToSend.Item(I).IsFolder = False Then
                            If RequestsToSend.Item(I).IsCopyAction Then
                                ' The real action is kept in ForwardedFileAction so it can be put
                                ' back after the wait and again on the request the service
                                ' returns.
                                RequestsToSend.Item(I).ForwardedFileAction = RequestsToSend.Item(I).FileAction
                                RequestsToSend.Item(I).FileAction = FileTaskRequest.ActionRequests.CopyLocal
                                ComService = m_ComServiceSet.LocalServiceItem
                            End If
                        End If
                    End If

                    AsyncCalls(I) = AddressOf ComService.FileIOFileTaskRequest
                    ' The call runs on a thread pool thread with no callback. Its result and any
                    ' exception it throws are only collected by EndInvoke after WaitAll.
                    AsyncResults(I) = AsyncCalls(I).BeginInvoke(RequestsToSend.Item(I), True, Integer.MaxValue, Nothing, Nothing)
                    WaitHandles(I) = AsyncResults(I).AsyncWaitHandle

                    ' The pause and the status call happen only for copies that carry the
                    ' OpenCopyDest flag. Each one delays the start of the next request in the loop
                    ' by at least 500 ms.
                    If RequestsToSend.Item(I).IsCopyAction = True _
                        AndAlso (RequestsToSend.Item(I).Flags And FileTaskRequest.RequestFlags.OpenCopyDest) <> FileTaskRequest.RequestFlags.None Then
                        '
                        '   For copy requests wait a little for the async calls to start up
                        '   so everything get's setup before allowing a copy to client and 
                        '   before allowing a service restart.
                        cMELRADEX.MELRADEX_Sleep(500)

                        '
                        '   Async calls can get balked on some servers 
                        '   when the APPLOCK is in place. To prevent the initial call 
                        '   issued to the remote service from holding up everything, I will issue a 
                        '   status to the remote service which is seeded to try to start the call.
                        '   This should keep a new client from being serviced by this syncengine
                        '   until all the copies to clients have actually initiated. 
                        '   Which would deny a service restart to complete.
                        ComService.GetIOServiceStatus()
                    End If

                End If

            Next


            ' Blocks with no timeout until every slot is signaled. WaitHandle.WaitAll accepts at
            ' most 64 handles, so a batch can hold at most 64 requests.
            WaitHandle.WaitAll(WaitHandles)

            For I = 0 To RequestsToSend.Count - 1
                ' Puts back the action that was replaced by CopyLocal before the call, on the
                ' object that was sent.
                If RequestsToSend.Item(I).FileAction = FileTaskRequest.ActionRequests.CopyLocal Then
                    RequestsToSend.Item(I).FileAction = RequestsToSend.Item(I).ForwardedFileAction
                End If

                ' A slot that is not signaled has its Pending paths marked as failures, in the
                ' same way as an unknown server.
                If WaitHandles(I).WaitOne(0) = False Then
                    For Each AP As ActionPath In RequestsToSend.Item(I).ActionPaths
                        If AP.ActionResult = ActionPath.ActionResults.Pending Then
                            AP.ActionResult = ActionPath.ActionResults.Failure
                            AP.ResultEx = New MELRADEXException(cMELRADEX, Nothing, 0, String.Format(MELRADEX_Msg(6214), RequestsToSend.Item(I).ComServerName), MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.QueueWork)
                        End If
                    Next
                Else
                    If AsyncCalls(I) IsNot Nothing Then
                        Try
                            Dim NewRequestToSend As FileTaskRequest = Nothing

                            ' EndInvoke returns the request object that the service gives back,
                            ' and throws again any exception raised inside the call. The Catch
                            ' below catches that exception.
                            NewRequestToSend = AsyncCalls(I).EndInvoke(AsyncResults(I))
                            ' The returned object lacks the members that are not serialized, so
                            ' they are copied from the request that was sent.
                            NewRequestToSend.MergeUnSerializedMembers(RequestsToSend.Item(I))
                            ' A zero retry delay from the service is treated as not set, so the
                            ' delay of the request that was sent is kept.
                            If NewRequestToSend.OpenRetryDelay = 0 Then
                                NewRequestToSend.OpenRetryDelay = RequestsToSend.Item(I).OpenRetryDelay
                            End If

                            ' Paths are matched by index, so the returned request must have at
                            ' least as many action paths as the request that was sent.
                            For APIdx As Integer = 0 To RequestsToSend.Item(I).ActionPaths.Count - 1
                                If RequestsToSend.Item(I).ActionPaths(APIdx) IsNot Nothing Then
                                    NewRequestToSend.ActionPaths(APIdx).MergeUnSerializedMembers(RequestsToSend.Item(I).ActionPaths(APIdx))
                                End If
                            Next

                            If NewRequestToSend.FileAction = FileTaskRequest.ActionRequests.CopyLocal Then
                                NewRequestToSend.FileAction = RequestsToSend.Item(I).FileAction
                            End If
                            ' The list now holds the returned object, so the folding below and the
                            ' m_BusyRequests removal in the Finally block both see the service's
                            ' results.
                            RequestsToSend.Item(I) = NewRequestToSend

                        Catch ex As Exception
                            MELRADEX_AssertErrAttach(ex)
                            ' Only the first error is kept. An error already set on the request is
                            ' not replaced by this call's exception.
                            If RequestsToSend.Item(I).ex Is Nothing Then
                                RequestsToSend.Item(I).ex = New MELRADEXException(cMELRADEX, ex, 0, "", MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.OpeningObject)
                            End If
                        End Try
                    End If

                End If
            Next

            ' The first request is the one that carries the results. The list must hold at least
            ' one request, or this line throws and nothing is completed.
            Request = RequestsToSend.Item(0)

            If RequestsToSend.Count = 1 Then GoTo AllDone

            ' For each later request, its error is copied only if the first request has none. Its
            ' action paths replace those of the first request at the same index.
            For RTS = 1 To RequestsToSend.Count - 1
                If RequestsToSend.Item(RTS).ex IsNot Nothing Then
                    If Request.ex Is Nothing Then
                        Request.ex = RequestsToSend.Item(RTS).ex
                    End If
                End If

                For APIdx As Integer = 0 To RequestsToSend.Item(RTS).ActionPaths.Count - 1
                    ' A path with result Undefined was not handled by that request, so it is
                    ' skipped. For example, if request 2 reports Success on path 1 and Undefined
                    ' on path 0, only path 1 of the first request is overwritten.
                    If RequestsToSend.Item(RTS).ActionPaths(APIdx).ActionResult <> ActionPath.ActionResults.Undefined Then
                        Request.ActionPaths(APIdx) = RequestsToSend.Item(RTS).ActionPaths(APIdx)
                    End If
                Next

            Next


AllDone:

            ' OpenCopyDest is cleared before completion, so a later send of this request does not
            ' repeat the 500 ms pause and the status call.
            Request.Flags = Request.Flags And (Not FileTaskRequest.RequestFlags.OpenCopyDest)

            ' Completion runs only when no exception was thrown. An exception skips it but still
            ' runs the Finally block.
            FileTaskRequestComplete(Request)

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            '
            '   Get the locks for queue operations
            Try

                ' The cleanup changes shared queue state, so it runs under the queue lock.
                LockQueues()

                If RequestsToSend IsNot Nothing Then
                    For Each Request In RequestsToSend
                        ' The loop variable is Request, so after this loop Request points at the
                        ' last request in the list.
                        m_BusyRequests.Remove(Request.RequestId)
                    Next
                End If


                For I = 0 To AsyncResults.Count - 1
                    If AsyncResults(I) IsNot Nothing Then
                        ' Each async wait handle is closed here. The pre-set events used for
                        ' unknown servers are not in AsyncResults.
                        AsyncResults(I).AsyncWaitHandle.Close()
                        AsyncResults(I) = Nothing
                    End If
                Next

                ' The whole batch counts as one send, and m_RequestQueued is set so the dispatcher
                ' can check again for work.
                Interlocked.Decrement(m_SentToServiceCount)
                m_RequestQueued.Set()
            Catch ex As Exception
                MELRADEX_AssertNotify(ex)
            Finally
                cMELRADEX.MELRADEX_RoutinePop(RoutineIdx)
                UnlockQueues()
                '
                '   Force a flush
                cMELRADEX.cMELRADEXLog.FlushBufferedLines()
            End Try

        End Try

    End Sub


    ''' <summary>
    ''' Event that is set each time a journal request is added to m_JrnlWorkQueue or put back in it.
    ''' </summary>
    Public ReadOnly Property JrnlWorkQueued() As EventWaitHandle
        Get
            Return m_JrnlWorkQueued
        End Get
    End Property

    ''' <summary>
    ''' Adds one journal change event to the queue. The event is merged into a queued request with
    ''' the same volume/FRN rename key or the same NodeItemId plus upper-case file name, and if none
    ''' matches it becomes a new queued request. Returns True only when a new request was queued.
    ''' Returns False when the event was merged or had no action paths. RenameMatched is True only
    ''' when a rename matched by FRN changed the folder or file name, and not when only the letter
    ''' case changed. Exceptions are logged and thrown again.
    ''' </summary>
    Public Function QueueJrnlWork(ByVal Request As FileTaskRequest, Optional ByRef RenameMatched As Boolean = False, Optional ClearFRN As Boolean = False) As Boolean
        Dim Retval As Boolean
        Dim RoutineIdx As Integer
        Dim ExistingQueueItem As FileTaskRequest = Nothing
        Dim MatchPath As Boolean

        Try

            RoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.QueueJrnlWork", -2)
            ' The lock is held for the whole method because the queue and both indexes must stay
            ' consistent with each other.
            LockQueues()

            ' RenameMatched is reset first, so every path that does not set it returns False.
            RenameMatched = False

            '
            '   Sanity check
            If Request Is Nothing Then
                Throw New ApplicationException("FileTaskRequest is nothing.")
            End If

            With Request

                ' A request without action paths is logged and not queued, and the method returns
                ' False.
                If .ActionPaths Is Nothing Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(("FileTaskRequest ActionPaths is nothing. " & vbCrLf & .ToString), True, True)
                    GoTo Cleanup
                End If

                '
                '   Clear FRN on all paths except for the trigger path,
                '   which is cleared only when ClearFRN is set.
                For Each PathItem As ActionPath In Request.ActionPaths
                    ' Only the trigger path can keep its FRN, and it keeps it unless ClearFRN is
                    ' set. Every other path's FRN is reset, so only the trigger can produce an FRN
                    ' index key.
                    If PathItem.IdxPath = .TriggerPathIdx Then
                        If ClearFRN Then
                            PathItem.FRN = New FRN
                        End If
                    Else
                        PathItem.FRN = New FRN
                    End If
                Next

                Dim NameChgPathIndex As StringBuilder

                NameChgPathIndex = Nothing

                '
                '   All journal events snapshots paths
                '   to the DB on collection.
                .FileAction = FileTaskRequest.ActionRequests.SnapToDB

                '
                '   Set Latest Event Collection time
                If .OpenRetriesAttempted = 0 AndAlso .FileRetriesAttempted <= 1 AndAlso .WhenToProcess > LatestJrnlEventQueueTime AndAlso .WhenToProcess < (Date.UtcNow.AddHours(1)) Then
                    ' The latest queue time only moves forward, and only for a first attempt (no
                    ' open retries, at most one file retry) whose time is less than an hour ahead.
                    ' For example, at 10:00 UTC a time of 10:30 counts but one of 11:30 does not.
                    _LatestJrnlEventQueueTime = .WhenToProcess
                End If

                '
                '   Index by path name
                Dim PathIndex As String = .NodeItemId & .PrimaryFileName.ToUpperInvariant
                '
                '   Index by trigger path frn
                If .ActionPaths(.TriggerPathIdx).FRN.FRN1 = 0 AndAlso .ActionPaths(.TriggerPathIdx).FRN.FRN2 = 0 Then GoTo MatchOldName

                ' For a rename event with a non-zero trigger FRN, the rename key is built as
                ' IdxRel, VolumeKey and FRN joined by '~'.
                If (.MonReason And MELRADEXEnums.USN_ReasonCodes.RenameEvent) <> 0 Then

                    NameChgPathIndex = New StringBuilder(256)
                    NameChgPathIndex.Append(.IdxRel.ToString)
                    NameChgPathIndex.Append("~"c)
                    NameChgPathIndex.Append(.ActionPaths(.TriggerPathIdx).VolumeKey)
                    NameChgPathIndex.Append("~"c)
                    NameChgPathIndex.Append(.ActionPaths(.TriggerPathIdx).FRN.ToString)


                    ' TryGetValue leaves ExistingQueueItem as Nothing when the key is not found.
                    m_JrnlWorkQueueIndexes.TryGetValue(NameChgPathIndex.ToString, ExistingQueueItem)

                    ' The event is merged by FRN only when both requests use the same trigger path
                    ' index. A match with a different index goes to the else branch below.
                    If ExistingQueueItem IsNot Nothing AndAlso .TriggerPathIdx = ExistingQueueItem.TriggerPathIdx Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Matched on FRN Key=" & NameChgPathIndex.ToString, True, True)
                        '
                        '   Determine type of rename and replace path information.
                        If (.MonReason And MELRADEXEnums.USN_ReasonCodes.RenameNewName) = 0 Then

                            '
                            'Prevent the merge of a RenameOldName into an existing Rename

                            .ActionPaths(.TriggerPathIdx).FRN = New FRN
                            ' An old-name event is never folded into a rename found by FRN. It
                            ' drops its FRN key and is matched by path instead.
                            NameChgPathIndex = Nothing
                            ExistingQueueItem = Nothing
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Preventing the merge of a new Rename Old into an existing rename. ", True, True)
                            End If
                            GoTo MatchOldName

                        End If

                        ' A second new-name event is merged only if its full path equals the new
                        ' name already recorded on the queued request's trigger path. Otherwise it
                        ' is matched by path.
                        If (ExistingQueueItem.MonReason And MELRADEXEnums.USN_ReasonCodes.RenameNewName) <> 0 AndAlso (.Subfolder & .PrimaryFileName) <> ExistingQueueItem.ActionPaths(ExistingQueueItem.TriggerPathIdx).NewFileName Then
                            '
                            ' If it is a rename new name following a rename new name which does not match the full path of the first rename
                            ' then prevent the merge
                            '
                            .ActionPaths(.TriggerPathIdx).FRN = New FRN
                            NameChgPathIndex = Nothing
                            ExistingQueueItem = Nothing
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Preventing the merge of a new Rename New into an existing rename. ", True, True)
                            End If
                            GoTo MatchOldName

                        End If

                        ' The comparison ignores case, so a rename that only changes letter case
                        ' leaves RenameMatched False.
                        If Not .Subfolder.Equals(ExistingQueueItem.Subfolder, StringComparison.InvariantCultureIgnoreCase) OrElse Not .PrimaryFileName.Equals(ExistingQueueItem.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase) Then
                            RenameMatched = True
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Matched for full rename on JrnlItemNumber={0}. NewName={1}", ExistingQueueItem.JrnlItemNumber, .Subfolder & .PrimaryFileName), True, True)
                            End If
                        Else
                            ' possible case change rename
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Matched for case change rename on JrnlItemNumber={0}. NewName={1}", ExistingQueueItem.JrnlItemNumber, .Subfolder & .PrimaryFileName), True, True)
                            End If

                        End If

                        ' Reason bits are combined with Or, so a merged request keeps every reason
                        ' from both events.
                        ExistingQueueItem.MonReason = ExistingQueueItem.MonReason Or .MonReason

                        '
                        '   Re-Assign path
                        For PathIdx = 0 To UBound(.ActionPaths)
                            ' Every action path of the queued request is given the new name, up to
                            ' the bound of the incoming request's path array.
                            ExistingQueueItem.ActionPaths(PathIdx).NewFileName = .Subfolder & .PrimaryFileName
                        Next


                        ' m_PendingLockCloses goes up once per queued request, the first time that
                        ' request gets the CreateNodeUponNameChangeCompletion flag.
                        If (.Flags And FileTaskRequest.RequestFlags.CreateNodeUponNameChangeCompletion) <> 0 Then
                            If (ExistingQueueItem.Flags And FileTaskRequest.RequestFlags.CreateNodeUponNameChangeCompletion) = 0 Then
                                ExistingQueueItem.Flags = ExistingQueueItem.Flags Or .Flags
                                m_PendingLockCloses += 1
                            End If
                        End If

                        ' A queued rename that is not yet due is moved to three seconds from now.
                        ' It is removed under its current key and added again after the change, so
                        ' its queue entry matches its new time.
                        If ExistingQueueItem.WhenToProcess >= Date.UtcNow Then
                            m_JrnlWorkQueue.Remove(JrnlItemKey(ExistingQueueItem))
                            ExistingQueueItem.WhenToProcess = DateTime.UtcNow.AddSeconds(3)
                            m_JrnlWorkQueue.Add(JrnlItemKey(ExistingQueueItem), ExistingQueueItem)
                        End If

                        ' A rename merged by FRN returns False without adding any index key.
                        GoTo Cleanup


                    Else

                        ' Only an old-name event keeps its FRN key for indexing. Any other rename
                        ' that found no match by FRN clears its FRN and is matched only by path.
                        If (.MonReason And MELRADEXEnums.USN_ReasonCodes.RenameOldName) = 0 Then
                            .ActionPaths(.TriggerPathIdx).FRN = New FRN
                            NameChgPathIndex = Nothing
                            ExistingQueueItem = Nothing
                        End If

                    End If


                Else

                    ' An event that is not a rename never keeps an FRN key.
                    .ActionPaths(.TriggerPathIdx).FRN = New FRN

                End If

MatchOldName:
                '
                '
                '   Index by the path as passed in.
                If ExistingQueueItem Is Nothing Then
                    ' If a request was found by FRN with a different trigger index, the path
                    ' lookup is skipped and that request is used.
                    MatchPath = m_JrnlWorkQueueIndexes.TryGetValue(PathIndex, ExistingQueueItem)
                    If MatchPath Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Matched on path for JrnlItemNumber={0}, QID={1}", ExistingQueueItem.JrnlItemNumber, ExistingQueueItem.QID.ToString), True, True)
                        '
                        '   Matched on path but the frn may have changed.
                        If NameChgPathIndex IsNot Nothing Then
                            ' When an old-name event with an FRN key matches by path, each other
                            ' FRN key of the queued request is removed from the index and that
                            ' path's FRN is cleared, so the queued request ends up with at most
                            ' the new key.
                            For Each Path As ActionPath In ExistingQueueItem.ActionPaths
                                '
                                '   Insert the index only if necessary
                                If Path.FRN.FRN1 = 0 AndAlso Path.FRN.FRN2 = 0 Then GoTo NextPath

                                Dim RWPathIndex As New StringBuilder(256)
                                RWPathIndex.Append(ExistingQueueItem.IdxRel.ToString)
                                RWPathIndex.Append("~"c)
                                RWPathIndex.Append(Path.VolumeKey)
                                RWPathIndex.Append("~"c)
                                RWPathIndex.Append(Path.FRN.ToString)

                                If RWPathIndex.ToString <> NameChgPathIndex.ToString Then
                                    m_JrnlWorkQueueIndexes.Remove(RWPathIndex.ToString)
                                    Path.FRN = New FRN
                                End If

NextPath:
                                ' This only clears the loop variable. The path object in the
                                ' queued request is not changed.
                                Path = Nothing
                            Next
                        End If

                    End If


                End If

                If ExistingQueueItem IsNot Nothing Then

                    '
                    '   If the trigger frn path changed, remove the old path
                    '   from the index, but leave the trigger path in place.
                    If .TriggerPathIdx <> ExistingQueueItem.TriggerPathIdx Then
                        ' When the trigger index differs, the incoming trigger FRN is not indexed.
                        ' If both triggers have a USN, the queued request is flagged for a USN
                        ' check.
                        .ActionPaths(.TriggerPathIdx).FRN = New FRN
                        NameChgPathIndex = Nothing
                        If .ActionPaths(.TriggerPathIdx).USN <> 0 AndAlso ExistingQueueItem.ActionPaths(ExistingQueueItem.TriggerPathIdx).USN <> 0 Then
                            ExistingQueueItem.Flags = ExistingQueueItem.Flags Or FileTaskRequest.RequestFlags.USNMismatchCheck
                        End If
                    End If


                    ' If the queued request is waiting because of a missing folder or a failed
                    ' folder creation, the incoming event takes its time. The earlier-time check
                    ' below then cannot move the request forward, unless the event is a change to
                    ' a file inside a directory.
                    If (.MonReason And MELRADEXEnums.USN_ReasonCodes.DirectorySubFileChange) = 0 Then
                        If ExistingQueueItem.RetryReason = MELRADEXCommon.EventCategory.DirectoryNoExist OrElse _
                            ExistingQueueItem.RetryReason = MELRADEXCommon.EventCategory.DirCreationFailed Then

                            .WhenToProcess = ExistingQueueItem.WhenToProcess
                        End If
                    End If

                    ExistingQueueItem.MonReason = ExistingQueueItem.MonReason Or .MonReason
                    ' ItemCreate is kept once it is set. Any other change event is replaced by the
                    ' latest one.
                    If ExistingQueueItem.ChangeEvent <> MELRADEXEnumLib.MELRADEXEnums.MonitorChangeEvents.ItemCreate Then
                        ExistingQueueItem.ChangeEvent = .ChangeEvent
                    End If
                    '
                    '   Merge usn for new paths.
                    For PathIdx = 0 To .ActionPaths.Count - 1
                        ' Only USNs that are zero on the queued request are filled in. USNs it
                        ' already has are kept.
                        If ExistingQueueItem.ActionPaths(PathIdx) IsNot Nothing AndAlso .ActionPaths(PathIdx) IsNot Nothing Then
                            If ExistingQueueItem.ActionPaths(PathIdx).USN = 0 Then
                                ExistingQueueItem.ActionPaths(PathIdx).USN = .ActionPaths(PathIdx).USN
                            End If
                        End If
                    Next

                    ' The first time the queued request gets the flag, it is counted and, if it is
                    ' not yet due, made due now. Otherwise the request's time only moves earlier.
                    ' For example, a request queued for 10:05 that gets an event for 10:02 is
                    ' moved to 10:02.
                    If (.Flags And FileTaskRequest.RequestFlags.CreateNodeUponNameChangeCompletion) <> 0 Then
                        If (ExistingQueueItem.Flags And FileTaskRequest.RequestFlags.CreateNodeUponNameChangeCompletion) = 0 Then
                            ExistingQueueItem.Flags = ExistingQueueItem.Flags Or .Flags
                            m_PendingLockCloses += 1
                            If ExistingQueueItem.WhenToProcess >= DateTime.UtcNow Then
                                m_JrnlWorkQueue.Remove(JrnlItemKey(ExistingQueueItem))
                                ExistingQueueItem.WhenToProcess = DateTime.UtcNow
                                m_JrnlWorkQueue.Add(JrnlItemKey(ExistingQueueItem), ExistingQueueItem)
                            End If
                        End If
                    Else
                        If .WhenToProcess < ExistingQueueItem.WhenToProcess Then
                            m_JrnlWorkQueue.Remove(JrnlItemKey(ExistingQueueItem))
                            ExistingQueueItem.WhenToProcess = .WhenToProcess
                            m_JrnlWorkQueue.Add(JrnlItemKey(ExistingQueueItem), ExistingQueueItem)
                        End If
                    End If



                    '
                    '   Change the index to point to the existing request. 
                    '   Should have a different trigger path. 
                    If NameChgPathIndex IsNot Nothing Then


                        ' If the queued request has no FRN on that path, there is no old key to
                        ' remove.
                        If ExistingQueueItem.ActionPaths(.TriggerPathIdx).FRN.FRN1 = 0 AndAlso ExistingQueueItem.ActionPaths(.TriggerPathIdx).FRN.FRN2 = 0 Then GoTo NewPath


                        Dim RWPathIndex As New StringBuilder(256)
                        RWPathIndex.Append(ExistingQueueItem.IdxRel.ToString)
                        RWPathIndex.Append("~"c)
                        RWPathIndex.Append(ExistingQueueItem.ActionPaths(.TriggerPathIdx).VolumeKey)
                        RWPathIndex.Append("~"c)
                        RWPathIndex.Append(ExistingQueueItem.ActionPaths(.TriggerPathIdx).FRN.ToString)
                        m_JrnlWorkQueueIndexes.Remove(RWPathIndex.ToString)


NewPath:

                        ' The queued request's trigger path takes the incoming FRN and is indexed
                        ' under the new rename key, so a later new-name event with that FRN finds
                        ' it.
                        ExistingQueueItem.ActionPaths(.TriggerPathIdx).FRN = Request.ActionPaths(.TriggerPathIdx).FRN
                        m_JrnlWorkQueueIndexes.Add(NameChgPathIndex.ToString, ExistingQueueItem)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}", ExistingQueueItem.JrnlItemNumber, NameChgPathIndex.ToString), True, True)
                        End If
                    End If

                    ' A request merged by path also returns False.
                    GoTo Cleanup

                End If

                '
                '   Got here so ExistingQueueItem should be nothing

                m_JrnlItemNumber += 1
                ' Each new request gets the next journal item number. Merged events never use a
                ' number.
                .JrnlItemNumber = m_JrnlItemNumber

                If (.Flags And FileTaskRequest.RequestFlags.CreateNodeUponNameChangeCompletion) <> 0 Then
                    ' A new request that carries the flag is counted once, in the same way as the
                    ' merge branches.
                    m_PendingLockCloses += 1
                End If


                '
                ' Note this change to be consistent with the 
                ' m_BusyRequests collection. --do not index by jrnlitemnumber,
                ' simplified and indexed by QID. Assume everywhere QID uniquely identifies
                ' a request.
                m_JrnlWorkQueue.Add(JrnlItemKey(Request), Request)


                ' Every new request is indexed by path. Only an old-name event whose FRN survived
                ' the checks is also indexed by its rename key.
                m_JrnlWorkQueueIndexes.Add(PathIndex, Request)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}", Request.JrnlItemNumber, PathIndex), True, True)
                End If

                If NameChgPathIndex IsNot Nothing Then
                    m_JrnlWorkQueueIndexes.Add(NameChgPathIndex.ToString, Request)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}", Request.JrnlItemNumber, NameChgPathIndex.ToString), True, True)
                    End If
                End If

                ' Consumers waiting on JrnlWorkQueued are woken only after the queue entry and its
                ' index keys exist.
                m_JrnlWorkQueued.Set()

                Retval = True

                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3}" & vbCrLf & "Path={4}", .JrnlItemNumber, .IdxRel, .QID.ToString, .WhenToProcess.ToLocalTime, .NodeItemId & .PrimaryFileName), True, True)

            End With

Cleanup:

        Catch ex As Exception
            ' The request and any matched queued item are logged before the exception is thrown
            ' again. The lock is still released in the Finally block.
            MELRADEX_AssertErrAttach(ex)
            If Request IsNot Nothing Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Request=" & Request.ToString, True, True)
            End If
            If ExistingQueueItem IsNot Nothing Then
                cMELRADEX.cMELRADEXLog.InsertMsg("ExistingQueueItem=" & ExistingQueueItem.ToString, True, True)
            End If
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdx)
            UnlockQueues()
        End Try

        Return Retval

    End Function

    ''' <summary>
    ''' Moves a request to NewWhenToProcess. If the request is in the queue it is removed under its
    ''' current key, and it is always added again with the new time, so an item that was not queued
    ''' is added to the queue. The path and FRN indexes are not changed.
    ''' </summary>
    Public Sub ReQueueJrnlWork(ByVal Request As FileTaskRequest, ByVal NewWhenToProcess As Date)
        '
        '   Queue a journal entry for processing
        Dim RoutineIdx As Integer

        Try
            RoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ReQueueJrnlWork", -2)
            LockQueues()

            With Request
                Dim ItemKey As String = JrnlItemKey(Request)
                ' The key is read before the time changes, so it finds the existing entry.
                If m_JrnlWorkQueue.ContainsKey(ItemKey) Then
                    m_JrnlWorkQueue.Remove(ItemKey)
                End If

                .WhenToProcess = NewWhenToProcess
                m_JrnlWorkQueue.Add(JrnlItemKey(Request), Request)
                ' The event is set so a waiting consumer sees the new time.
                m_JrnlWorkQueued.Set()

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Re-Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3}" & vbCrLf & "Path={4}", .JrnlItemNumber, .IdxRel, .QID.ToString, .WhenToProcess.ToLocalTime, .NodeItemId & .PrimaryFileName), True, True)
                End If
            End With

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdx)
            UnlockQueues()
        End Try

    End Sub

    ''' <summary>
    ''' Moves the completed request with the given QID back into the queue at WhenToProcess. Returns
    ''' True if it was found and False if no completed request has that QID.
    ''' </summary>
    Public Function ReQueueCompeletedJrnl(ByVal QID As Guid, ByVal WhenToProcess As Date) As Boolean
        '
        '   Queue a journal entry for processing
        Dim Retval As Boolean
        Dim RoutineIdx As Integer

        Try
            RoutineIdx = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ReQueueCompeletedJrnl", -2)
            LockQueues()

            With Me

                ' The search is linear and stops at the first request with that QID.
                For Each FTR As FileTaskRequest In m_CompletedJrnlWork
                    With FTR
                        If .QID = QID Then
                            ' The request is removed while the For Each is still running. The Exit
                            ' For below is reached before the enumerator moves again, so the
                            ' changed collection is never enumerated.
                            m_CompletedJrnlWork.Remove(FTR)
                            Retval = True
                            .WhenToProcess = WhenToProcess
                            m_JrnlWorkQueue.Add(JrnlItemKey(FTR), FTR)
                            Dim PathIndex As String = .NodeItemId & .PrimaryFileName.ToUpperInvariant
                            ' The path index is added only if the path is free, so a request
                            ' already queued for the same path keeps the index. No FRN rename key
                            ' is restored.
                            If m_JrnlWorkQueueIndexes.ContainsKey(PathIndex) = False Then

                                m_JrnlWorkQueueIndexes.Add(PathIndex, FTR)
                            End If

                            m_JrnlWorkQueued.Set()

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Re-Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3}" & vbCrLf & "Path={4}", FTR.JrnlItemNumber, FTR.IdxRel, FTR.QID.ToString, FTR.WhenToProcess.ToLocalTime, FTR.NodeItemId & FTR.PrimaryFileName), True, True)
                            End If
                            Exit For

                        End If

                    End With
                Next

            End With

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdx)
            UnlockQueues()
        End Try

        ' Retval stays False when no completed request had this QID, and in that case nothing is
        ' queued or signaled.
        Return Retval

    End Function


End Class
