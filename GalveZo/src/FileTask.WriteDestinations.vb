' Fans each file block out to the task's remote destinations and to its local destination, gathers
' the results, and closes those destinations after the last block. WriteToDestinations starts one
' asynchronous send per remote request and queues the block on a local CopyBlockTask.
' WaitForDestWrites must follow it for the same block, because it waits on the handles and the
' event that call leaves behind and then folds failures into m_TaskRequest. CloseDestinations ends
' or cancels the remote destinations and closes the local files. WriteToDestinations and
' CloseDestinations hold m_LockCopyDests while they run, and each path outcome is written back
' into m_TaskRequest.ActionPaths as a clone, indexed by IdxPath.
Imports System.Threading
Imports System
Imports System.Collections.Generic
Imports ZendaTec
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXMsgManager4
Imports MELRADEXEnumLib
Imports ValriRiaLib
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports System.Net.Sockets
Imports MELRADEXVssLibInterface
Imports MELRADEXCommonAuditSvc
Imports MELRADEXThrottleLib
Imports System.IO
Imports SyncFiles

Partial Friend Class FileTask
    Implements IDisposable

    ''' <summary>
    ''' Holds one IAsyncResult for each remote send started by the latest WriteToDestinations call.
    ''' WaitForDestWrites reads each outcome from this list, and the next write clears it.
    ''' </summary>
    Private m_RemoteWriteAsyncResults As List(Of IAsyncResult)
    ''' <summary>
    ''' Holds the wait handles of those same sends, kept in step with m_RemoteWriteAsyncResults so
    ''' that WaitForDestWrites can block on all of them at once with WaitHandle.WaitAll.
    ''' </summary>
    Private m_RemoteWriteWaitHandles As List(Of WaitHandle)
    ''' <summary>
    ''' Reset when an EOF block is queued for the local destination. WaitForDestWrites then blocks
    ''' on it for up to five minutes, until it is signalled again.
    ''' </summary>
    Private m_WaitForLocalEOFWrite As ManualResetEvent


    ''' <summary>
    ''' Holds blocks sent over UDP in memory until read confirmation, keyed by SequenceNumber.
    ''' WaitForDestWrites empties the list after an EOF block sent over UDP completes.
    ''' </summary>
    Private m_UdpCopyBlocks As SortedList(Of Integer, FileBuffer)

    Private Function WriteToDestinations(ByVal FileBuffer As FileBuffer, ByVal CloneForLocal As Boolean) As Boolean
        Dim bRet As Boolean, Idx As Integer, bError As Boolean
        bError = False
        Try
            Idx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".WriteToDestinations", FeatureSet.Data)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Writing: " & FileBuffer.ToString)

            ' The mutex keeps m_CopyRemoteDests and m_CopyLocalDest from changing while requests
            ' are built. The Finally block releases it on every way out of the method.
            m_LockCopyDests.WaitOne()

            ' Results and handles from the previous block are discarded here, so WaitForDestWrites
            ' for that block must already have run.
            m_RemoteWriteAsyncResults.Clear()
            ReleaseWaitHandles(m_RemoteWriteWaitHandles)

            JobState.LastJobReference = Date.UtcNow
            Dim AsyncWriteToRemotes As New FileIOService.AsyncSendRequestToRemotes(AddressOf FileIOService.cFileIOService.SendRequestToRemotes)
            ' Every remote request is given the same FileBuffer instance, so flags set on .Buffer
            ' below change the buffer that every other destination sees.
            For Each DestRequest As FileTaskRequest In m_CopyRemoteDests.Values
                With DestRequest
                    .FileAction = FileTaskRequest.ActionRequests.Write
                    .Buffer = FileBuffer
                    PrepDestinationRequest(DestRequest)
                    .RequestId = Guid.NewGuid

                    Dim bEOF As Boolean = FileBuffer.BlockType And FileBuffer.sectDescFlags.sectBufEOF
                    If DestRequest.UseUdpTransport Then
                        ' WaitForDestWrites later checks this sectUdpSent flag on the shared
                        ' buffer to decide whether to clear m_UdpCopyBlocks.
                        .Buffer.BlockType = .Buffer.BlockType Or FileBuffer.sectDescFlags.sectUdpSent
                        'Put block in memory until Read confirmation.
                        SyncLock m_UdpCopyBlocks
                            ' Only the first buffer for a sequence number is kept. A second UDP
                            ' destination for the same block finds the key already present and
                            ' adds nothing.
                            If m_UdpCopyBlocks.ContainsKey(.Buffer.SequenceNumber) = False Then
                                m_UdpCopyBlocks.Add(.Buffer.SequenceNumber, .Buffer)
                            End If
                        End SyncLock
                    End If


                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Sending to {0}, RequestId={1}", DestRequest.ComServerName, .RequestId.ToString))
                    End If

                    ' The request itself is passed as the async state, and WaitForDestWrites casts
                    ' it back to read its paths and ex. The ex argument is filled in when
                    ' EndInvoke is called.
                    Dim ar As IAsyncResult = AsyncWriteToRemotes.BeginInvoke(DestRequest, .ex, m_ParentSourceId, m_ParentSourceAgent, False, Nothing, DestRequest)
                    m_RemoteWriteAsyncResults.Add(ar)
                    m_RemoteWriteWaitHandles.Add(ar.AsyncWaitHandle)
                End With
            Next

            If m_CopyLocalDest IsNot Nothing Then
                Dim LocalBuffer As FileBuffer = FileBuffer
                ' With CloneForLocal the local write gets its own array starting at offset 0. For
                ' DataInBuffer = 1000 and BufferOffset = 24, source bytes 24 to 1023 land at 0 to
                ' 999 of a buffer from BufferManager. An empty block gets a fresh four-byte array
                ' instead.
                If CloneForLocal = True Then
                    LocalBuffer = FileBuffer.Clone
                    LocalBuffer.BufferOffset = 0
                    If FileBuffer.DataInBuffer = 0 Then
                        LocalBuffer.Buffer = New Byte(3) {}
                    Else
                        LocalBuffer.Buffer = BufferManager.GetBuffer(FileBuffer.DataInBuffer)
                        Array.Copy(FileBuffer.Buffer, FileBuffer.BufferOffset, LocalBuffer.Buffer, 0, FileBuffer.DataInBuffer)
                    End If
                End If

                ' The CopyBlockTask is created and registered with the service on the first block
                ' that has a local destination. Later blocks are enqueued on that same task.
                If m_LocalCopyBlockTask Is Nothing Then
                    m_LocalCopyBlockTask = New CopyBlockTask(m_TaskId, m_CopyLocalDest.JobDisplayId, AddressOf LocalCopyBlockTaskComplete, Me, m_TaskRequest.JobId, JobState)
                    FileIOService.cFileIOService.AddCopyBlockTask(m_LocalCopyBlockTask)
                End If

                ' The reset happens before the enqueue, so the event cannot already be signalled
                ' for this EOF block when WaitForDestWrites checks it.
                If LocalBuffer.BlockType And FileBuffer.sectDescFlags.sectBufEOF Then
                    m_WaitForLocalEOFWrite.Reset()
                End If

                ' A fresh clone of the local destination request carries this block, tagged with
                ' the originating task, server and parent request ids from m_TaskRequest.
                Dim LocalWriteRequest As FileTaskRequest = m_CopyLocalDest.Clone(False, True)
                With LocalWriteRequest
                    .OriginFileTaskId = TaskId
                    .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
                    .OriginComServerName = m_TaskRequest.ComServerName
                    .ParentRequestId = m_TaskRequest.RequestId
                    .Buffer = LocalBuffer
                End With
                m_LocalCopyBlockTask.EnqueueBuffer(LocalWriteRequest, True)
            End If
        Catch ex As Exception
            ' Any exception is recorded on the task and turned into a False return. Sends that
            ' already started stay in the lists for WaitForDestWrites.
            CreateTaskException(ex)
            bError = True
        Finally
            m_LockCopyDests.ReleaseMutex()
            bRet = Not (bError)
            cMELRADEX.MELRADEX_RoutinePop(Idx)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Must run after WriteToDestinations for the same FileBuffer. It returns False if any
    ''' destination failed or timed out, and True otherwise, including when the user cancelled.
    ''' </summary>
    Private Function WaitForDestWrites(ByVal FileBuffer As FileBuffer) As Boolean
        Dim Idx As Integer, bError As Boolean, bRet As Boolean, DestReturnRequest As FileTaskRequest = Nothing

        bError = False
        Try
            Idx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".WaitForDestWrites", FeatureSet.Data)
            If m_CopyLocalDest IsNot Nothing Then
                Dim LocalWaitTime As TimeSpan = TimeSpan.FromMinutes(5.0)
                ' WaitOne returns at once if the event is signalled. It stays unsignalled after an
                ' EOF block has reset it until that local write completes.
                If m_WaitForLocalEOFWrite.WaitOne(LocalWaitTime) = False Then
                    ' On cancel the remote results are not examined at all and the method returns
                    ' True.
                    If CancelAction = True Then
                        'Do not wait for return if user cancels the request.
                        Exit Try
                    Else
                        ' On timeout every non-null local path is invalidated, whatever its
                        ' current result, with a message built from 300 seconds and its full path.
                        ' Each one is then copied into m_TaskRequest.
                        For Each Pth As ActionPath In m_CopyLocalDest.ActionPaths
                            If Pth Is Nothing = False Then
                                InvalidateFileCopy(Pth, "", New MELRADEXException(cMELRADEX, Nothing, 0, String.Format(MELRADEX_Msg(5816), LocalWaitTime.TotalSeconds, m_CopyLocalDest.FullPath(Pth.IdxPath))))
                                'Thread held up by local disk subsystem.  Throw exceptions for all awaiting destinations.
                                m_TaskRequest.ActionPaths(Pth.IdxPath) = Pth.Clone
                                bError = True
                            End If

                        Next
                    End If
                End If
            End If

            ' Nothing was sent remotely, so there are no results to collect.
            If m_RemoteWriteAsyncResults.Count = 0 Then Exit Try
            If m_RemoteWriteWaitHandles.Count = 0 Then Exit Try

            Dim RemoteWaitTime As TimeSpan = TimeSpan.FromMinutes(7.0)
            ' The result of WaitAll is ignored. After up to seven minutes, each send is judged by
            ' its own IsCompleted below.
            WaitHandle.WaitAll(m_RemoteWriteWaitHandles.ToArray, RemoteWaitTime)

            For Each ar As IAsyncResult In m_RemoteWriteAsyncResults
                Dim tr As FileTaskRequest = CType(ar.AsyncState, FileTaskRequest)
                ' On cancel the pending request is only removed from the service wait queue, and
                ' its paths are not marked failed.
                If CancelAction Then
                    FileIOService.cFileIOService.RemoveRequestFromServiceWaitQueue(tr)
                ElseIf ar.IsCompleted = False OrElse tr.ex IsNot Nothing Then
                    For Each URPth As ActionPath In tr.ActionPaths.Where(Function(ap) (ap IsNot Nothing))
                        If URPth.IsSourcePath = False Then
                            If URPth.ActionResult = ActionPath.ActionResults.SuccessfullyCompleted Then
                                If tr.ex Is Nothing Then
                                    CreatePathEvent(URPth, EventSeverity.Error, EventCategory.WriteFails, String.Format(MELRADEX_Msg(5817), RemoteWaitTime.TotalSeconds, URPth.ComServerName))
                                Else
                                    CreatePathEvent(URPth, EventSeverity.Error, EventCategory.WriteFails, , tr.ex)
                                End If

                                URPth.ActionResult = ActionPath.ActionResults.CopyFailed
                                m_TaskRequest.ActionPaths(URPth.IdxPath) = URPth.Clone
                                FileIOService.cFileIOService.RemoveRequestFromServiceWaitQueue(tr)
                                bError = True
                            End If
                        End If
                    Next
                    ' The same request objects are sent again for the next block, so clearing
                    ' tr.ex keeps this failure from being reported a second time.
                    tr.ex = Nothing
                Else
                    ' Delegate BeginInvoke returns a
                    ' System.Runtime.Remoting.Messaging.AsyncResult, and its AsyncDelegate is the
                    ' delegate used for EndInvoke. The exception out-parameter is written back
                    ' into tr.ex.
                    Dim SendBuffer As FileIOService.AsyncSendRequestToRemotes = CType(CType(ar, Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, FileIOService.AsyncSendRequestToRemotes)
                    ' On a False result the sent request stands in as the returned request. If it
                    ' also has an exception, its still-successful non-source paths become
                    ' TransferFailed and carry that exception.
                    If SendBuffer.EndInvoke(DestReturnRequest, tr.ex, ar) = False Then
                        If tr.ex IsNot Nothing Then
                            For Each URPth As ActionPath In tr.ActionPaths.Where(Function(ap) (ap IsNot Nothing) _
                                                             AndAlso (ap.ActionResult = ActionPath.ActionResults.SuccessfullyCompleted) _
                                                             AndAlso (ap.IsSourcePath = False))
                                URPth.ActionResult = ActionPath.ActionResults.TransferFailed
                                URPth.ResultEx = tr.ex
                            Next
                        End If
                        tr.ex = Nothing
                        DestReturnRequest = tr
                    End If
                    ' Paths are merged into m_TaskRequest only when the EOF block completes, and
                    ' earlier blocks only check for failures. When EndInvoke returned True,
                    ' DestReturnRequest is the request it handed back.
                    If FileBuffer.BlockType And FileBuffer.sectDescFlags.sectBufEOF Then
                        MergeCompletitionIntoOriginalRequest(DestReturnRequest)

                        ' After an EOF block sent over UDP completes, the whole m_UdpCopyBlocks
                        ' list is emptied, not just this sequence number.
                        If FileBuffer.BlockType And FileBuffer.sectDescFlags.sectUdpSent Then
                            m_UdpCopyBlocks.Clear()
                        End If

                    End If

                End If
            Next

        Catch ex As Exception
            ' Failures here are reported through MELRADEX_AssertNotify instead of being recorded
            ' on the task, and the method returns False.
            MELRADEX_AssertNotify(ex)
            bError = True
        Finally
            bRet = Not (bError)
            cMELRADEX.MELRADEX_RoutinePop(Idx)
        End Try
        Return bRet

    End Function

    ''' <summary>
    ''' Folds one destination's returned path results, stats and exception into m_TaskRequest, and
    ''' does nothing when handed m_TaskRequest itself. When FromCopyWithDeltas is True, stats are
    ''' not carried over from the original path.
    ''' </summary>
    Private Sub MergeCompletitionIntoOriginalRequest(ByVal ReturnedRequest As FileTaskRequest, Optional ByVal FromCopyWithDeltas As Boolean = False)
        Dim bCopyError As Boolean
        If ReturnedRequest Is m_TaskRequest = False Then
            For Each ReturnPath As ActionPath In ReturnedRequest.ActionPaths.Where(Function(ap) (ap IsNot Nothing))
                With ReturnPath
                    ' The enum is tested as a number, so paths whose ActionResult is zero are
                    ' skipped.
                    If .ActionResult Then
                        If .IsSourcePath = False Then
                            Dim OriginalPath As ActionPath = m_TaskRequest.ActionPaths(.IdxPath)
                            ' A path still Pending when its destination returns is counted as a
                            ' success and promoted to SuccessfullyCompleted.
                            If .ActionResult = ActionPath.ActionResults.Pending OrElse .ActionResult = ActionPath.ActionResults.SuccessfullyCompleted Then
                                .ActionResult = ActionPath.ActionResults.SuccessfullyCompleted
                                If OriginalPath.CopyStats IsNot Nothing Then
                                    If .CopyStats Is Nothing Then .CopyStats = New CopyStats
                                    ' When both paths point to the same CopyStats object nothing
                                    ' is merged, because the additions below would add the numbers
                                    ' to themselves.
                                    If OriginalPath.CopyStats Is .CopyStats = False Then
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MergeCompletitionIntoOriginalRequest ReturnedRequest.FileAction={0}, IdxPath={1:0}, FromCopyWithDeltas={2}", ReturnedRequest.FileAction, .IdxPath, FromCopyWithDeltas) + Environment.NewLine + "Old: " + OriginalPath.CopyStats.ToString + Environment.NewLine + Environment.NewLine + "New Updates: " + .CopyStats.ToString)
                                        End If
                                        With .CopyStats
                                            If FromCopyWithDeltas = False Then
                                                ' Delta counters are taken from the original
                                                ' whenever it has any delta bytes, overwriting the
                                                ' returned values.
                                                If OriginalPath.CopyStats.DeltaBytes > 0 Then
                                                    .BytesFromLocal = OriginalPath.CopyStats.BytesFromLocal
                                                    .DeltaBytes = OriginalPath.CopyStats.DeltaBytes
                                                    .DeltaBlocks = OriginalPath.CopyStats.DeltaBlocks
                                                End If
                                                ' Byte and block totals are added only when the
                                                ' returned stats show no bytes copied. Original
                                                ' BytesCopied 5000, DataBytes 5000 and DataBlocks 5
                                                ' with a returned BytesCopied of 0 give 5000, 5000
                                                ' and 5. A returned BytesCopied of 3000 keeps the
                                                ' returned values.
                                                If .BytesCopied = 0 Then
                                                    .BytesCopied += OriginalPath.CopyStats.BytesCopied
                                                    .DataBytes += OriginalPath.CopyStats.DataBytes
                                                    .DataBlocks += OriginalPath.CopyStats.DataBlocks
                                                End If
                                            End If
                                        End With
                                    Else
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MergeCompletitionIntoOriginalRequest Same Stats Object ReturnedRequest.FileAction={0}, IdxPath={1:0}", ReturnedRequest.FileAction, .IdxPath))
                                        End If
                                    End If
                                End If
                            End If
                            ' Each path without its own exception gets the request's exception,
                            ' and bCopyError records that it was attached to a path. Otherwise a
                            ' path inherits any exception already stored on the original path.
                            If .ResultEx Is Nothing AndAlso ReturnedRequest.ex IsNot Nothing Then
                                .ResultEx = ReturnedRequest.ex
                                bCopyError = True
                            End If
                            If OriginalPath.ResultEx IsNot Nothing AndAlso .ResultEx Is Nothing Then
                                .ResultEx = OriginalPath.ResultEx
                            End If
                            ' The stored clone holds the merged results. The returned path's
                            ' counters are then zeroed, so a later merge of the same request
                            ' starts from zero.
                            m_TaskRequest.ActionPaths(ReturnPath.IdxPath) = .Clone
                            If .CopyStats IsNot Nothing Then
                                With .CopyStats
                                    .BytesCopied = 0
                                    .BytesFromLocal = 0
                                    .DataBlocks = 0
                                    .DataBytes = 0
                                    .DeltaBlocks = 0
                                    .DeltaBytes = 0
                                End With
                            End If
                        End If
                    End If
                End With
            Next
            ' A request exception not attached to any path is raised to the task level, without
            ' replacing an exception the task already has. The returned request's ex is cleared
            ' either way.
            If ReturnedRequest.ex IsNot Nothing AndAlso bCopyError = False Then
                If m_TaskRequest.ex Is Nothing Then
                    m_TaskRequest.ex = ReturnedRequest.ex
                End If
            End If
            ReturnedRequest.ex = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Ends every destination after the last block. Remote requests get EndFiles, or CancelFiles
    ''' when CloseSuccess is False, and DeleteFiles adds the delete flag; local files are closed
    ''' directly. Returns False if any close failed or timed out.
    ''' </summary>
    Private Function CloseDestinations(ByVal CloseSuccess As Boolean, ByVal DeleteFiles As Boolean) As Boolean
        Dim DestCloseRequests As New List(Of IAsyncResult), _
            DestReturnRequest As FileTaskRequest, _
            ar As IAsyncResult, _
            CloseArs As New List(Of WaitHandle)
        Dim bRet As Boolean, Idx As Integer, bError As Boolean, FileIOItem As FileIOItem
        bError = False

        Try
            Idx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CloseDestinations", FeatureSet.Data)
            m_LockCopyDests.WaitOne()

            Dim AsyncCloseToRemotes As New FileIOService.AsyncSendRequestToRemotes(AddressOf FileIOService.cFileIOService.SendRequestToRemotes)
            For Each ReqDest As FileTaskRequest In m_CopyRemoteDests.Values
                With ReqDest
                    If CloseSuccess Then
                        .FileAction = FileTaskRequest.ActionRequests.EndFiles
                    Else
                        .FileAction = FileTaskRequest.ActionRequests.CancelFiles
                    End If

                    If DeleteFiles = True Then
                        .Flags = .Flags Or FileTaskRequest.RequestFlags.DeleteFiles
                    End If
                    ' No data travels with a close request, so buffers left over from the last
                    ' write are dropped.
                    .Buffer = Nothing
                    .FileBuffers = Nothing

                    PrepDestinationRequest(ReqDest)
                    .RequestId = Guid.NewGuid
                    ar = AsyncCloseToRemotes.BeginInvoke(ReqDest, .ex, m_ParentSourceId, m_ParentSourceAgent, False, Nothing, ReqDest)
                    DestCloseRequests.Add(ar)
                    CloseArs.Add(ar.AsyncWaitHandle)
                End With
            Next

            If m_CopyLocalDest IsNot Nothing Then
                ' Only non-source local paths still marked SuccessfullyCompleted are closed, and
                ' failed paths are left as they are.
                For Each Pth As ActionPath In m_CopyLocalDest.ActionPaths.Where(Function(ap) (ap IsNot Nothing))
                    If Pth.IsSourcePath = False Then
                        If Pth.ActionResult = ActionPath.ActionResults.SuccessfullyCompleted Then
                            'File should find if only the Source and Destination were included in the request.
                            'May not be found if write on Destination failed.
                            Dim FIOItem As FileIOItem = Nothing
                            SyncLock m_LocalFileIOItemsLock
                                ' The FileIOItem is looked up under m_LocalFileIOItemsLock. A
                                ' missing item counts as an error and the path is skipped.
                                If m_CopyLocalFileIOItems.TryGetValue(Pth.FileIOGuid, FIOItem) = False Then
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileIOItem {0} not found for path {1}", Pth.FileIOGuid.ToString, FullPath(Pth)))
                                    End If
                                    'This should happen when source fails or file source open fails
                                    bError = True
                                    Continue For
                                End If
                            End SyncLock

                            If CloseFile(FIOItem, Pth, DeleteFiles, CloseSuccess) = False Then
                                If CloseSuccess Then
                                    ' With CloseSuccess a failed close is classified by its event
                                    ' category before the path is stored. A failed close during
                                    ' cancellation is only counted as an error.
                                    Select Case Pth.ResultEx.EventCategory
                                        Case EventCategory.ServiceShutdown
                                            ' A service shutdown skips both the store into
                                            ' m_TaskRequest and the error flag, so it does not
                                            ' make the method return False.
                                            Continue For
                                        Case EventCategory.FileVerificationFailure
                                            ' The extra error text is appended only for these
                                            ' three error numbers.
                                            If cMELRADEX.MELRADEXErr_Number = -5 OrElse _
                                                        cMELRADEX.MELRADEXErr_Number = -32 OrElse _
                                                        cMELRADEX.MELRADEXErr_Number = -33 Then
                                                Pth.ResultEx.AddMessage(cMELRADEX.MELRADEXErr_Description() & Environment.NewLine & MELRADEX_Msg(3479))
                                            End If
                                            Pth.ResultEx.AddMessagePrefix(MELRADEX_Msg(486, m_TaskRequest.FullPath(Pth.IdxPath)))
                                            ' ChecksumFailure is set unless the error number is
                                            ' -183 and PrimaryFileName is 8 to 12 characters long
                                            ' with a tilde at index 6, as in REPORT~1.TXT. The
                                            ' length tests come first, so Substring never runs on
                                            ' a name that is too short.
                                            If cMELRADEX.MELRADEXErr_Number <> -183 OrElse Len(m_TaskRequest.PrimaryFileName) > 12 OrElse Len(m_TaskRequest.PrimaryFileName) < 8 OrElse m_TaskRequest.PrimaryFileName.Substring(6, 1) <> "~" Then
                                                Pth.ActionResult = ActionPath.ActionResults.ChecksumFailure
                                            End If
                                        Case EventCategory.Cancellation, EventCategory.ConnectionFailure
                                            Pth.ResultEx.AddMessagePrefix(MELRADEX_Msg(515))

                                        Case EventCategory.FileOpenFails
                                            Pth.ResultEx.AddMessagePrefix(MELRADEX_Msg(456))

                                        Case EventCategory.DeleteFailure
                                            Pth.ResultEx.AddMessagePrefix(MELRADEX_Msg(3480))

                                        Case Else
                                            ' Any other category is recast as FileServerFailure
                                            ' before the prefix is added.
                                            Pth.ResultEx.EventCategory = EventCategory.FileServerFailure
                                            Pth.ResultEx.AddMessagePrefix(MELRADEX_Msg(431))

                                    End Select

                                    m_TaskRequest.ActionPaths(Pth.IdxPath) = Pth.Clone
                                End If

                                bError = True
                            Else
                                ' After a successful close the path takes the task path's
                                ' CopyStats object and adds one to NumFiles on it. The count
                                ' therefore lands on the stats that m_TaskRequest's path refers
                                ' to.
                                If CloseSuccess Then
                                    'Lookup and use stats only.
                                    Pth.CopyStats = m_TaskRequest.ActionPaths(Pth.IdxPath).CopyStats
                                    With Pth.CopyStats
                                        .NumFiles += 1
                                    End With

                                    ' An exception already on the task path takes priority. The
                                    ' local path's own exception is first logged as an event
                                    ' against the task path, and is then replaced.
                                    If m_TaskRequest.ActionPaths(Pth.IdxPath).ResultEx IsNot Nothing Then
                                        If Pth.ResultEx IsNot Nothing Then
                                            CreatePathEvent(m_TaskRequest.ActionPaths(Pth.IdxPath), Pth.ResultEx.EventSeverity, Pth.ResultEx.EventCategory, , Pth.ResultEx)
                                        End If
                                        Pth.ResultEx = m_TaskRequest.ActionPaths(Pth.IdxPath).ResultEx
                                    End If

                                    m_TaskRequest.ActionPaths(Pth.IdxPath) = Pth.Clone
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' Without remote requests the wait is skipped. The Finally block still releases the
            ' mutex and the close handles.
            If DestCloseRequests.Count = 0 Then Exit Try

            Dim RemoteWaitTime As TimeSpan = TimeSpan.FromMinutes(5.0)
            ' The result of the five-minute wait is ignored, and each close is judged by
            ' IsCompleted. The timeout message here is given in minutes, not seconds.
            WaitHandle.WaitAll(CloseArs.ToArray, RemoteWaitTime)

            For Each ar In DestCloseRequests
                Dim requestToWaitFor As FileTaskRequest = CType(ar.AsyncState, FileTaskRequest)
                Dim CompletedRequest As FileTaskRequest

                ' Closes that have not completed fail their still-successful destination paths
                ' with CopyFailed, and EndInvoke is not called for them.
                If ar.IsCompleted = False Then
                    For Each URPth As ActionPath In requestToWaitFor.ActionPaths.Where(Function(ap) (ap IsNot Nothing))
                        If URPth.IsSourcePath = False Then
                            If URPth.ActionResult = ActionPath.ActionResults.SuccessfullyCompleted Then
                                CreatePathEvent(URPth, EventSeverity.Error, EventCategory.WriteFails, String.Format(MELRADEX_Msg(5818), RemoteWaitTime.TotalMinutes, URPth.ComServerName))

                                URPth.ActionResult = ActionPath.ActionResults.CopyFailed
                                m_TaskRequest.ActionPaths(URPth.IdxPath) = URPth.Clone
                                bError = True
                            End If
                        End If
                    Next
                    Continue For
                Else
                    CompletedRequest = Nothing
                    ' EndInvoke hands back the completed request through its first argument. On
                    ' False the request that was sent is used instead.
                    If AsyncCloseToRemotes.EndInvoke(CompletedRequest, requestToWaitFor.ex, ar) = False Then
                        CompletedRequest = requestToWaitFor
                    End If

                    For Each URPth As ActionPath In CompletedRequest.ActionPaths _
                                    .Where(Function(ap) (ap IsNot Nothing) AndAlso (ap.ActionResult <> ActionPath.ActionResults.NoAction AndAlso ap.IsSourcePath = False))
                        ' Paths still Pending after the close are taken as completed. A
                        ' TransferFailed path gets the request exception if it has none, and makes
                        ' the method return False.
                        If URPth.ActionResult = ActionPath.ActionResults.Pending Then
                            URPth.ActionResult = ActionPath.ActionResults.SuccessfullyCompleted
                        ElseIf URPth.ActionResult = ActionPath.ActionResults.TransferFailed Then
                            If URPth.ResultEx Is Nothing Then
                                If CompletedRequest.ex IsNot Nothing Then
                                    URPth.ResultEx = CompletedRequest.ex
                                End If
                            End If
                            bError = True
                        End If

                        ' With CloseSuccess, remote paths merge the same way as local ones. They
                        ' take the task path's stats and any task-level exception, are stored as
                        ' clones, and then have ResultEx cleared.
                        If CloseSuccess Then
                            URPth.CopyStats = m_TaskRequest.ActionPaths(URPth.IdxPath).CopyStats

                            If m_TaskRequest.ActionPaths(URPth.IdxPath).ResultEx IsNot Nothing Then
                                If URPth.ResultEx IsNot Nothing Then
                                    CreatePathEvent(m_TaskRequest.ActionPaths(URPth.IdxPath), URPth.ResultEx.EventSeverity, URPth.ResultEx.EventCategory, , URPth.ResultEx)
                                End If
                                URPth.ResultEx = m_TaskRequest.ActionPaths(URPth.IdxPath).ResultEx
                            End If

                            m_TaskRequest.ActionPaths(URPth.IdxPath) = URPth.Clone
                            URPth.ResultEx = Nothing
                        End If

                    Next
                End If
            Next

        Catch ex1 As Exception
            CreateTaskException(ex1)
            bError = True
        Finally
            m_LockCopyDests.ReleaseMutex()
            ReleaseWaitHandles(CloseArs)
            bRet = Not (bError)
            cMELRADEX.MELRADEX_RoutinePop(Idx)
        End Try
        Return bRet
    End Function


End Class
