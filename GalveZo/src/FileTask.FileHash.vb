Imports System.Threading
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXMsgManager
Imports MELRADEXComServiceSetLib
Imports MELRADEXEnumLib
Imports ZendaTec
Imports MELRADEXLicenseLib4.MELRADEXCrypto.Hash
Imports FenraLia

Partial Friend Class FileTask
    Implements IDisposable

#Region "Private Declarations"

    ' a local fileIO item is created for each Local Copy as they can run on a different thread
    Private m_ThreadIdForRequest As Integer
    Private m_ProcessingArchive As Boolean
    Private disposedValue As Boolean

#End Region

#Region "Copy File Hash Calculation"

    ''' <summary>
    ''' Hashes the copy on every pending destination. Remote destinations go through
    ''' asynchronous SendRequestToRemotes calls, and local ones through
    ''' FileIOItem.CalculateFileHash delegates. Returns True only if no path recorded an error.
    ''' A cancel leaves early, so the result then reflects only the errors recorded up to that
    ''' point.
    ''' </summary>
    Private Function CalculateFileHash() As Boolean

        Dim RoutineReturnVal As Boolean
        Dim MethodTrace As Integer

        Dim RemoteAsyncResults As New List(Of IAsyncResult)
        Dim RemoteWaitHandles As New List(Of WaitHandle)
        Dim LocalAsyncResults As New List(Of IAsyncResult)
        Dim LocalWaitHandles As New List(Of WaitHandle)
        Dim FileCopyAsync As FileIOService.AsyncSendRequestToRemotes = Nothing
        Dim ListCopyAsync As New List(Of FileIOItem.AsyncFileUtility)
        Dim CompletedFileTaskRequest As FileTaskRequest = Nothing
        Dim FileUtilities As New Dictionary(Of Guid, MELRADEXFileUtility)
        Dim HasErrors As Boolean = False

        Try
            cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
            MethodTrace = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CalculateFileHash")

            ' The status object is shared with progress readers, so it is built only once and
            ' under FileCopyProgressLock. Only pending non-source paths are listed as
            ' destinations, in the form "[server]root".
            SyncLock FileIOService.FileCopyProgressLock
                If m_FileCopyStatus Is Nothing Then
                    m_FileCopyStatus = New FileActionStatus
                    With m_FileCopyStatus
                        .BytesCopied = 0
                        ' add all destinations
                        Dim DestinationsCol As New List(Of String)
                        For Each CurPath As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                            ' skip source and failed paths
                            If CurPath.IsSourcePath OrElse CurPath.ActionResult <> ActionPath.ActionResults.Pending Then Continue For
                            DestinationsCol.Add($"[{CurPath.ComServerName}]{CurPath.RootPath}")
                        Next

                        .DestRoots = DestinationsCol.ToArray()
                        .FileAction = m_TaskRequest.FileAction
                        .FileName = m_TaskRequest.PrimaryFileName
                        .FileSize = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).SuperOpenParams.CurFileSize
                        With m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                            m_FileCopyStatus.SourceRoot = $"[{ .ComServerName}]{ .RootPath}"
                        End With
                        .StartTime = DateTime.UtcNow
                        .SubFolder = m_TaskRequest.Subfolder
                    End With
                End If
            End SyncLock ' finished setting filecopy status items

            ' This single utility object is shared by all remote requests. Each local path
            ' gets its own utility below, because its HashValue and ErrorCode are read back
            ' per path.
            Dim FileUtility As New MELRADEXFileUtility
            ' hash this item on the remote paths
            FileUtility.Request = MELRADEXFileUtility.MELRADEX_File_Utility_Req.DigestProcess Or
                                  MELRADEXFileUtility.MELRADEX_File_Utility_Req.ReadData
            FileUtility.Flags = MELRADEXFileUtility.MELRADEX_File_Utility_Flags.WriteData
            FileCopyAsync =
                    AddressOf FileIOService.cFileIOService.SendRequestToRemotes
            ' hash on remote destinations
            For Each FileTaskReq As FileTaskRequest In m_CopyRemoteDests.Values
                With FileTaskReq
                    .FileAction = FileTaskRequest.ActionRequests.HashPaths
                    .FileUtility = FileUtility
                    PrepDestinationRequest(FileTaskReq)
                    ' A fresh RequestId is assigned after PrepDestinationRequest.
                    ' CancelActions uses this id to drop a request that is still queued.
                    .RequestId = Guid.NewGuid

                    ' The request is passed as AsyncState so the completion loop can cast it
                    ' back and merge its results.
                    Dim copyCombinedAsync As IAsyncResult = FileCopyAsync.BeginInvoke(FileTaskReq, .ex, m_ParentSourceId,
                                                                                      m_ParentSourceAgent, False,
                                                                                      Nothing, FileTaskReq)
                    RemoteAsyncResults.Add(copyCombinedAsync)
                    RemoteWaitHandles.Add(copyCombinedAsync.AsyncWaitHandle)
                End With
            Next

            ' now initiate async calcs on local paths
            If m_CopyLocalDest IsNot Nothing Then
                For Each tgtPath As ActionPath In m_CopyLocalDest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                    If tgtPath.ActionResult <> ActionPath.ActionResults.Pending Then
                        Continue For
                    End If
                    ' get the copy async object from all the ones created to copy the 
                    '   source file to all the different types of destinations
                    Dim CopyFileIOItem As FileIOItem = Nothing
                    ' m_CopyLocalFileIOItems can be filled from other threads, so the lookup
                    ' happens under its lock. A missing item invalidates only that path; the
                    ' others continue.
                    SyncLock m_LocalFileIOItemsLock
                        If Not m_CopyLocalFileIOItems.TryGetValue(tgtPath.FileIOGuid, CopyFileIOItem) Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"FileIOItem {tgtPath.FileIOGuid} not found for path {FullPath(tgtPath)}")
                            InvalidateFileCopy(tgtPath, "", New MELRADEXException(cMELRADEX, Nothing, 0, "FileIOItem not found.",
                                                                             EventSeverity.Critical, EventCategory.CorruptFile))
                            HasErrors = True
                            Continue For
                        End If
                    End SyncLock
                    ' start calculation on this item
                    Dim CopyAsyncDelegate As New FileIOItem.AsyncFileUtility(AddressOf CopyFileIOItem.CalculateFileHash)
                    CopyFileIOItem.TraceLogId = m_CopyLocalDest.JobDisplayId
                    Dim localFileUtil As New MELRADEXFileUtility With {.Request = MELRADEXFileUtility.MELRADEX_File_Utility_Req.DigestProcess Or MELRADEXFileUtility.MELRADEX_File_Utility_Req.ReadData,
                                                                  .Flags = MELRADEXFileUtility.MELRADEX_File_Utility_Flags.WriteData}
                    FileUtilities.Add(CopyFileIOItem.FileIOGuid, localFileUtil)
                    ' The ActionPath is passed as AsyncState so the result can be mapped back
                    ' to its FileIOGuid. ListCopyAsync, LocalAsyncResults and LocalWaitHandles
                    ' are appended together and must stay index-parallel.
                    Dim LocalAsync As IAsyncResult = CopyAsyncDelegate.BeginInvoke(localFileUtil, tgtPath.CopyStats, m_HashProvider, FileCopyStatus, Nothing, tgtPath, Nothing, Nothing)
                    ListCopyAsync.Add(CopyAsyncDelegate)
                    LocalAsyncResults.Add(LocalAsync)
                    LocalWaitHandles.Add(LocalAsync.AsyncWaitHandle)
                Next
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Remote handle count = {0:n0}, Local handle count = {1:n0}",
                                                     RemoteWaitHandles.Count,
                                                     LocalWaitHandles.Count))

            ' WaitHandle.WaitAll accepts at most 64 handles, which limits how many local paths
            ' can be hashed in one call.
            If LocalAsyncResults.Count <> 0 Then
                ' now wait until all are finished and complete each path
                Dim TaskBytesTotal(LocalWaitHandles.Count - 1) As Long
                ' Polls every 5 s to refresh progress. BytesCopied is the sum of each item's
                ' current position; for example, items at 100 MB and 60 MB report 160 MB.
                Do
                    ' wait five seconds for bytes to be copied
                    ' or if we are waiting on any completes
                    Dim WaitTimeSt As TimeSpan = TimeSpan.FromSeconds(5)
                    If WaitHandle.WaitAll(LocalWaitHandles.ToArray, WaitTimeSt) Then
                        ' finished
                        Exit Do
                    End If
                    SyncLock FileIOService.FileCopyProgressLock
                        If m_FileCopyStatus IsNot Nothing Then
                            For indx As Integer = 0 To ListCopyAsync.Count - 1
                                Dim TgtPath As ActionPath = CType(LocalAsyncResults(indx).AsyncState, ActionPath)
                                Dim AsyncFileIOItem As FileIOItem = m_CopyLocalFileIOItems.Item(TgtPath.FileIOGuid)
                                Dim LclFileUtil As MELRADEXFileUtility = FileUtilities(TgtPath.FileIOGuid)
                                TaskBytesTotal(indx) = AsyncFileIOItem.CurrentFilePosition
                            Next
                            ' The total is reset before summing, so each pass reports the
                            ' current total rather than adding to the previous one.
                            m_FileCopyStatus.BytesCopied = 0
                            For BytesIndx As Integer = 0 To TaskBytesTotal.Length - 1
                                m_FileCopyStatus.BytesCopied += TaskBytesTotal(BytesIndx)
                            Next
                        End If
                    End SyncLock
                    ' Leaving the Try skips result handling for the local paths. The Finally
                    ' block still releases every wait handle.
                    If CancelAction Then Exit Try
                Loop

                For indx As Integer = 0 To ListCopyAsync.Count - 1
                    Dim LocalAsync As IAsyncResult = LocalAsyncResults(indx)
                    Dim AsyncDelegate As FileIOItem.AsyncFileUtility = ListCopyAsync(indx)
                    Dim TgtPath As ActionPath = CType(LocalAsync.AsyncState, ActionPath)
                    Dim AsyncFileIOItem As FileIOItem
                    SyncLock m_LocalFileIOItemsLock
                        AsyncFileIOItem = m_CopyLocalFileIOItems.Item(TgtPath.FileIOGuid)
                    End SyncLock
                    Dim LclFileUtil As MELRADEXFileUtility = FileUtilities(TgtPath.FileIOGuid)
                    If Not LocalAsync.IsCompleted Then
                        ' thread court did not respond
                        InvalidateFileCopy(TgtPath, "",
                                           New MELRADEXException(cMELRADEX, Nothing, 0,
                                                            String.Format(
                                                                MELRADEX_Msg(4964),
                                                                TgtPath.ComServerName),
                                                            EventSeverity.Critical, EventCategory.CorruptFile))
                        m_TaskRequest.ActionPaths(TgtPath.IdxPath) = TgtPath
                        HasErrors = True
                    Else
                        Dim CpySuccess As Boolean = AsyncDelegate.EndInvoke(LocalAsync)
                        If Not CpySuccess Then
                            ' Error codes 0 and 38 fail the path without writing a history
                            ' event.
                            If LclFileUtil.ErrorCode <> 0 AndAlso LclFileUtil.ErrorCode <> 38 Then
                                cMELRADEX.MELRADEX_ErrAttach(, , , , LclFileUtil.ErrorCode)
                                ' record the error on the file history if error
                                CreatePathEvent(TgtPath, EventSeverity.Critical, EventCategory.CorruptFile, "",
                                                cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                            End If
                            TgtPath.ActionResult = ActionPath.ActionResults.Failed
                            m_TaskRequest.ActionPaths(TgtPath.IdxPath) = TgtPath
                            HasErrors = True
                        Else
                            ' The completed hash and provider are stored on the task request's
                            ' entry. The local request's path receives a clone of those stats
                            ' rather than a shared reference.
                            Dim CopyTaskPath As ActionPath = m_TaskRequest.ActionPaths(TgtPath.IdxPath)
                            CopyTaskPath.ActionResult = ActionPath.ActionResults.Complete
                            If CopyTaskPath.CopyStats Is Nothing Then CopyTaskPath.CopyStats = New CopyStats
                            CopyTaskPath.CopyStats.HashValue = LclFileUtil.HashValue
                            CopyTaskPath.CopyStats.HashProvider = CType(m_HashProvider, Integer)

                            ' Prepare the copy stats for remote sources based on local source results
                            TgtPath.CopyStats = CopyTaskPath.CopyStats.Clone
                            CopyTaskPath = Nothing
                        End If
                    End If
                Next
            End If

            If RemoteAsyncResults.Count = 0 Then Exit Try

            ' Waits in 5-minute slices and checks CancelAction between slices. There is no
            ' overall limit, so only completion or a cancel ends the wait.
            While True ' Main loop of routine.
                If CancelAction Then Exit While
                Dim CompleteTimeSt As TimeSpan = TimeSpan.FromMinutes(5)
                If WaitHandle.WaitAll(RemoteWaitHandles.ToArray, CompleteTimeSt) Then
                    ' if we have finished waiting continue to handle any remote requests
                    For Each CopyComb As IAsyncResult In RemoteAsyncResults
                        Dim CopyComplete As FileTaskRequest = CType(CopyComb.AsyncState, FileTaskRequest)
                        If Not CopyComb.IsCompleted Then
                            ' got a problem mark all entries in the remote task
                            '  as errors
                            For Each TskPath As ActionPath In CopyComplete.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                                ' Only pending non-source paths are set to Timeout, so results
                                ' already recorded are kept.
                                If TskPath.IsSourcePath OrElse
                                        TskPath.ActionResult <> ActionPath.ActionResults.Pending Then _
                                        Continue For
                                CreatePathEvent(TskPath, EventSeverity.Critical, EventCategory.DataTransmissionError,
                                                String.Format(MELRADEX_Msg(4998), TskPath.ComServerName), Nothing, Integer.MinValue)
                                TskPath.ActionResult = ActionPath.ActionResults.Timeout

                                m_TaskRequest.ActionPaths(TskPath.IdxPath) = TskPath
                                HasErrors = True
                            Next

                            Continue For
                        End If

                        Dim CopyCombSuccess As Boolean = FileCopyAsync.EndInvoke(CompletedFileTaskRequest,
                                                                                 CopyComplete.ex,
                                                                                 CopyComb)
                        ' When the remote call reports failure, the original request is merged
                        ' instead of the returned one.
                        If Not CopyCombSuccess Then
                            ' fall back to the original request when the remote call failed
                            CompletedFileTaskRequest = CopyComplete
                        End If
                        MergeCompletitionIntoOriginalRequest(CompletedFileTaskRequest, False)
                    Next
                    Exit While
                End If
                ' task didn't complete within the 5 minutes
                '     loop up and check to see if we are to either exit
                '     or continue waiting for the next period
            End While
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            HasErrors = True
            CreatePathEvent(m_CurActionPath, EventSeverity.Critical, EventCategory.CorruptFile, "", ex, Integer.MinValue)
        Finally
            ' release all remote sync resources
            ReleaseWaitHandles(RemoteWaitHandles)
            ReleaseWaitHandles(LocalWaitHandles)
            RoutineReturnVal = Not HasErrors
            cMELRADEX.MELRADEX_RoutinePop(MethodTrace)
        End Try

        Return RoutineReturnVal
    End Function

#End Region

#Region "File Attribute Validation"

    ''' <summary>
    ''' Returns True only when the target's write time, size and masked attributes match the
    ''' stored open parameters. A nonzero ArchiveVersion returns True without any checks. On a
    ''' mismatch the path is marked UpToDateSource and False is returned. If the find-data
    ''' lookup fails or an exception occurs, False is returned and the path is not marked.
    ''' </summary>
    Private Function ValidateFileAttributes(ActionPath As ActionPath) As Boolean
        Dim RoutineRetVal As Boolean
        Dim MethodTrace As Integer
        Dim SavActionPath As ActionPath = Nothing
        ' default to an error condition
        RoutineRetVal = False
        Try
            MethodTrace = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ValidateFileAttributes")
            SavActionPath = m_CurActionPath
            ' m_CurActionPath is swapped to the argument only for this call. The Finally block
            ' restores it only when a previous path existed; otherwise the argument stays
            ' current afterwards.
            m_CurActionPath = ActionPath
            ' if compressed we cannot validate the size of the file as compression may change file size
            If m_CurActionPath.ArchiveVersion <> 0 Then
                RoutineRetVal = True
                Exit Try
            End If
            ' get latest attributes of target file
            Dim FileData As MELRADEXFindDataMember = Nothing
            If Not GetFileFindData(FileData) Then Exit Try
            ' check if the file modified date is equal
            '   to the file copy date
            If CompareFileTimes(FileData.ftLastWriteTime, m_CurActionPath.SuperOpenParams.CurLastWriteTime, True) = 0 Then
                ' modification times were equal check that the file size
                '   and attributes are the same, done so in case the date was
                '   fiddled with
                ' if we are processing archive files then do not compare
                '  file sizes as we have unzipped the file and the unzipped
                '  file may not be the same size
                If Not m_ProcessingArchive AndAlso FileData.FileSize <> m_CurActionPath.SuperOpenParams.CurFileSize _
                    Then
                    ' skip to track action as file modification date changed the attributes
                ElseIf CompareAttr(FileData.dwFileAttributes, m_CurActionPath.SuperOpenParams.CurAttributes) = 0 _
                    Then
                    ' all elements are equal
                    RoutineRetVal = True
                    Exit Try
                End If
            End If
            ' different so track up for a file copy
            m_CurActionPath.ActionResult = ActionPath.ActionResults.UpToDateSource
        Catch ex As Exception
            CreatePathEvent(m_CurActionPath, EventSeverity.Critical, EventCategory.CorruptFile, "", ex, Integer.MinValue)
        Finally
            If SavActionPath IsNot Nothing Then m_CurActionPath = SavActionPath
            cMELRADEX.MELRADEX_RoutinePop(MethodTrace)
        End Try
        Return RoutineRetVal
    End Function

    ''' <summary>
    ''' compare the SPI_FIND_DATA File attributes to the ones loaded from the db
    '''  if the file was a zip file and we are uncompressing the file we cannot
    '''  compare the compression flag
    ''' </summary>
    Private Function CompareAttr(Attr1 As WinAPIs.FileAttributes, Attr2 As WinAPIs.FileAttributes,
                                 Optional ByRef CompareArchive As Boolean = False,
                                 Optional ByRef CompareCompression As Boolean = False) As Integer
        ' Returns the XOR of the two attribute sets masked to the compared bits, so 0 means
        ' equal on those bits. CompareArchive adds bit &H20 to the base mask &H17, and
        ' CompareCompression adds &H800. Example: &H21 vs &H01 gives 0 with the defaults but
        ' &H20 with CompareArchive.
        Dim RoutineRetVal As Integer

        If CompareArchive Then
            If CompareCompression Then
                RoutineRetVal = (Attr1 Xor Attr2) And &H837
            Else
                ' compare compress attr on receipt side
                RoutineRetVal = (Attr1 Xor Attr2) And &H37
            End If
        ElseIf CompareCompression Then
            RoutineRetVal = (Attr1 Xor Attr2) And &H817
        Else
            RoutineRetVal = (Attr1 Xor Attr2) And &H17
        End If

        Return RoutineRetVal
    End Function

    ''' <summary>
    ''' Both values are in 100-ns ticks, the unit the TimeSpan constants assume. Returns 0 for
    ''' equal, otherwise the sign of Date1.CompareTo(Date2). Within 2 s counts as equal, e.g. a
    ''' 1.5 s gap (15,000,000 ticks) gives 0. With OneHourIsEqual, any gap from 3,598 s to 3,602
    ''' s also gives 0; a 3,603 s gap is compared normally.
    ''' </summary>
    Private Function CompareFileTimes(ByRef Date1 As Long,
                                      ByRef Date2 As Long,
                                      Optional ByRef OneHourIsEqual As Boolean = False) As Integer
        Dim RoutineRetVal As Integer
        ' VB integer arithmetic is checked by default, so a difference that does not fit in a
        ' Long raises OverflowException here.
        Dim dateDelta As Long = Math.Abs(Date1 - Date2)
        ' give a 2 second window due to precision

        If dateDelta >= 0 AndAlso dateDelta <= TimeSpan.TicksPerSecond * 2 Then
            ' identical time
            RoutineRetVal = 0
        ElseIf (dateDelta >= TimeSpan.TicksPerHour - TimeSpan.TicksPerSecond * 2) AndAlso
               (dateDelta <= TimeSpan.TicksPerHour) Then
            ' treat times that are an hour shy of being equal as equal
            If OneHourIsEqual Then
                RoutineRetVal = 0
            Else
                RoutineRetVal = Date1.CompareTo(Date2)
            End If
        ElseIf (dateDelta >= TimeSpan.TicksPerHour) AndAlso
               (dateDelta <= TimeSpan.TicksPerHour + TimeSpan.TicksPerSecond * 2) Then
            ' treat times that are an hour shy of being equal as equal
            If OneHourIsEqual Then
                RoutineRetVal = 0
            Else
                RoutineRetVal = Date1.CompareTo(Date2)
            End If
        Else
            ' non trivial date adjustment
            RoutineRetVal = Date1.CompareTo(Date2)
        End If
        Return RoutineRetVal
    End Function

#End Region

#Region "Action Paths"

    ' mark all pending action paths with the given result
    Private Sub MarkAllBusyPathsAction(withAction As ActionPath.ActionResults)
        ' Only Busy paths are changed, so results already recorded are kept. A Nothing
        ' ActionPaths array does nothing.
        Dim MethodTrace As Integer = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MarkAllBusyPathsAction " & withAction.ToString)
        If m_TaskRequest.ActionPaths IsNot Nothing Then
            For Each path As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                If path.ActionResult <> ActionPath.ActionResults.Busy Then Continue For
                path.ActionResult = withAction
            Next
        End If
        cMELRADEX.MELRADEX_RoutinePop(MethodTrace)
    End Sub

    ''' <summary>
    '''  Cancel all actions currently running on this task
    ''' </summary>
    ' ReSharper disable once FunctionTooLong
    Public Sub CancelActions()
        ' Runs at most once, because CancelAction is set straight away. It does nothing if no
        ' request thread was recorded, the mutex is missing, or the task is disposed.
        If (CancelAction) OrElse (m_LockCopyDests Is Nothing) OrElse (m_ThreadIdForRequest = 0) OrElse disposedValue Then Exit Sub
        Dim MethodTrace As Integer
        Dim CancelRequest As FileTaskRequest
        Try
            cMELRADEX.LogTaskId = JobState.JobDisplayId
            MethodTrace = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CancelActions")

            ' set cancel flag so that we get rid of this task
            '  when time calls
            CancelAction = True
            ' cancel any db commands on this task to the server
            If m_MELRADEXSql IsNot Nothing Then
                Dim LastEx As MELRADEXException = Nothing
                m_MELRADEXSql.CancelActiveTask(LastEx)
            End If
            ' disposedValue is rechecked between steps so that a Dispose finishing in the
            ' meantime stops the sequence before disposed members are touched.
            If disposedValue Then Exit Sub
            ' indicate that we want a cancel - this will cause long running searchs to exit out
            m_CancelThreads = True
            ' see if the task uses Threads and if so then stop them
            If m_DeltaNeedsThread IsNot Nothing Then
                ' The event is set so a thread blocked on it wakes and can exit. The Join is
                ' bounded at 5 s, and the reference is cleared even if the thread is still
                ' running.
                m_DeltaNeedsAvailable.Set() ' let the thread run to quit
                m_DeltaNeedsThread.Join(5000)
                m_DeltaNeedsThread = Nothing
            End If
            If disposedValue Then Exit Sub
            ' see if the process activity is defined then wait for it to end
            If m_InterTaskQueueThread IsNot Nothing Then
                If m_InterTaskRequestQueueAvailable IsNot Nothing Then m_InterTaskRequestQueueAvailable.Set()
                m_InterTaskQueueThread.Join(5000)
                m_InterTaskQueueThread = Nothing
            End If
            If disposedValue Then Exit Sub
            ' release any copy dest tasks to waiting service
            '   the cancel on requester will terminate the tasks
            If m_TaskRequest IsNot Nothing Then
                If m_TaskRequest.IsCopyAction Then
                    ' Each pass removes one destination while holding the mutex and releases
                    ' the mutex before the remote call. The network round-trip therefore never
                    ' holds the lock, and each destination is cancelled only once.
                    Do
                        If disposedValue Then Exit Sub
                        Dim CopyItem As FileTaskRequest = Nothing
                        If m_LockCopyDests Is Nothing Then
                            Exit Do
                        End If
                        m_LockCopyDests.WaitOne()
                        If (m_CopyRemoteDests Is Nothing) OrElse (m_CopyRemoteDests.Count = 0) Then
                            m_LockCopyDests.ReleaseMutex()
                            Exit Do
                        Else
                            CopyItem = m_CopyRemoteDests.Values(0)
                            m_CopyRemoteDests.Remove(m_CopyRemoteDests.Keys(0))
                        End If
                        m_LockCopyDests.ReleaseMutex()
                        ' The cancel request carries no action paths and only identifies the
                        ' task to stop.
                        CancelRequest = CopyItem.Clone(False) ' no file utility needed
                        CancelRequest.ActionPaths = Nothing
                        CancelRequest.FileAction = FileTaskRequest.ActionRequests.CancelActions
                        ' convert credential to a blob to forward with the request
                        PrepDestinationRequest(CancelRequest)
                        Dim ex As MELRADEXException = Nothing
                        If Not FileIOService.cFileIOService.SendRequestToRemotes(CancelRequest,
                                                                                 ex, m_ParentSourceId,
                                                                                 m_ParentSourceAgent, False) Then
                            ' the request did not complete and thus it was not removed from the queue
                            FileIOService.cFileIOService.CancelQueuedRemoteRequest(CopyItem.RequestId)
                        End If
                    Loop
                End If
                ' The request thread is given up to 3 s, polled every 250 ms, to clear its id.
                ' This is skipped on that same thread, because it could never see its own id
                ' clear while waiting.
                If m_ThreadIdForRequest <> 0 AndAlso Thread.CurrentThread.ManagedThreadId <> m_ThreadIdForRequest Then
                    ' if the thread is not the same then wait for the thread finish
                    Dim timeOut As Date = Date.UtcNow.AddSeconds(3)
                    Do While m_ThreadIdForRequest <> 0
                        If Date.Compare(Date.UtcNow, timeOut) >= 0 Then Exit Do
                        cMELRADEX.MELRADEX_Sleep(250)
                    Loop
                End If
            End If
            ' signal any events to release threads
            If disposedValue Then Exit Sub
            ' A final signal on every event releases any thread still waiting on one.
            If m_InterTaskRequestQueueAvailable IsNot Nothing Then
                m_InterTaskRequestQueueAvailable.Set()
            End If
            If m_DeltaBufferAvailable IsNot Nothing Then
                m_DeltaBufferAvailable.Set()
            End If
            If m_DeltaNeedsAvailable IsNot Nothing Then
                m_DeltaNeedsAvailable.Set()
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown. CancelAction stays True, so the cancel is
            ' never repeated.
            cMELRADEX.MELRADEX_ErrAttach(, , , , -1, , , , ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MethodTrace)
        End Try
    End Sub

#End Region

#Region "Archive Methods"

    ''' <summary>
    ''' Archive methods
    ''' </summary>
    Private Function ArchiveBuildUniqueName(ActnPath As ActionPath, SourcePath As String,
                                            ArchiveType As MELRADEXEnums.ArchInternalTypes, ByRef NewVersionNum As Int32) As String
        Dim RoutineRetVal As String = ""
        ' files are stored as return values of integers
        Dim maxArchiveNum As Int32 = 9999
        ' These product categories raise the version cap from 9999 to Int32.MaxValue.
        If (cMELRADEX.ProductCategory = ProductCategories.GlobalControl) _
            OrElse cMELRADEX.ProductCategory = ProductCategories.ControlCenter _
            OrElse cMELRADEX.ProductCategory = ProductCategories.MELRADEXEnterprise Then _
            maxArchiveNum = Int32.MaxValue
        Do
            ' get new version of file
            If NewVersionNum >= maxArchiveNum Then
                NewVersionNum = 1
            Else
                NewVersionNum += 1
            End If
            If ActnPath.ArchiveVersion = NewVersionNum Then
                ' all done would mean we have cycled through every version
                ' create an event indicating what happened - something broke
                CreatePathEvent(m_CurActionPath, EventSeverity.Critical, EventCategory.IntegrityViolation,
                                MELRADEX_Msg(2473, {CShort(9999).ToString()}), Nothing, Integer.MinValue)
                Exit Do
            End If
            ' Create the file name with a value.
            RoutineRetVal = ArchiveBuildName(SourcePath, NewVersionNum, ArchiveType)
            ' see if the file name exists
            Dim tgtFileIOItem As FileIOItem = Nothing
            ' If an exception is raised here, it is logged, the item is disposed and the
            ' exception goes on to the caller, so no unchecked name is returned.
            Try
                tgtFileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, Nothing)
                If tgtFileIOItem.FileExists(New MELRADEXPathInfo(RoutineRetVal)) Then
                    ' path is valid so loop back and try the next version
                    Continue Do
                End If
                Exit Do
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            Finally
                FileIOItem.DisposeFileIOClass(tgtFileIOItem)
            End Try
        Loop
        Return RoutineRetVal
    End Function

    Private Function ArchiveBuildName(FileName As String, Version As Integer,
                                      ArchiveCode As MELRADEXEnums.ArchInternalTypes) As String
        Dim RoutineRetVal As String

        Dim ArchiveChar As String = ""
        Select Case ArchiveCode
            Case MELRADEXEnums.ArchInternalTypes.Moved
                ArchiveChar = "F"
            Case MELRADEXEnums.ArchInternalTypes.Deleted
                ArchiveChar = "A"
            Case MELRADEXEnums.ArchInternalTypes.Opened
                ArchiveChar = "D"
            Case MELRADEXEnums.ArchInternalTypes.Closed
                ArchiveChar = "C"
            Case MELRADEXEnums.ArchInternalTypes.RefreshPrior
                ArchiveChar = "B"
            Case MELRADEXEnums.ArchInternalTypes.Renamed
                ArchiveChar = "R"
            Case MELRADEXEnums.ArchInternalTypes.Added
                ArchiveChar = "P"
        End Select
        ' Example: "C:\d\a.txt", version 12, Deleted gives "C:\d\a.txt~0012A.~~A". D4 pads to
        ' at least four digits, so 12345 gives "~12345". An ArchiveCode not listed above gives
        ' no letter.
        RoutineRetVal = String.Format("{0}~{1:D4}{2}.~~A", FileName, Version, ArchiveChar)
        Return RoutineRetVal
    End Function

#End Region

End Class
