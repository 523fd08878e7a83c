Imports System.Threading
Imports ZendaTec
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXComServiceSetLib

''' <summary>The parts of a copy that run between its tasks: the inter-task queue, delta blocks and needs, pauses of the destination writers.</summary>
Partial Friend Class FileTask

    ''' <summary>
    ''' Runs the requests other tasks of the copy hand this one: a delta request of a destination becomes a need to
    ''' answer (DeltaNeedsThread), delta data blocks go to the delta block queue, any other reply is merged into the request.
    ''' </summary>
    Private Sub InterTaskQueueThread()
        Do While Not m_CancelThreads AndAlso Not CancelAction
            m_InterTaskRequestQueueAvailable.WaitOne(1000)
            Dim Request As FileTaskRequest = Nothing
            SyncLock m_InterTaskRequestsQueue
                If m_InterTaskRequestsQueue.Count > 0 Then Request = m_InterTaskRequestsQueue.Dequeue() Else m_InterTaskRequestQueueAvailable.Reset()
            End SyncLock
            If Request Is Nothing Then Continue Do
            Try
                If Request.DeltaRequest IsNot Nothing AndAlso Request.DeltaRequest.RequestType = DeltaRequest.RequestTypes.DeltaCopy Then
                    SyncLock m_DeltaNeedsQueue
                        m_DeltaNeedsQueue(Request.RequestId) = New DeltaRequestState With {.DeltaRequestNowProcessing = Request.DeltaRequest,
                            .DestComServerName = Request.OriginComServerName, .DestServiceAccessName = Request.OriginServiceAccessName,
                            .DestTaskId = Request.OriginFileTaskId, .CurrentNeed = New NeedCopyState}
                    End SyncLock
                ElseIf Request.Buffer IsNot Nothing OrElse (Request.FileBuffers IsNot Nothing AndAlso Request.FileBuffers.Count > 0) Then
                    SyncLock m_DeltaBufferQueue
                        m_DeltaBufferQueue.Enqueue(Request)
                        m_DeltaBufferAvailable.Set()
                    End SyncLock
                Else
                    MergeCompletitionIntoOriginalRequest(Request)
                End If
            Catch ex As Exception
                CreateTaskException(ex)
            End Try
        Loop
    End Sub

    ''' <summary>The next request carrying delta blocks; Nothing when none came within TimeoutSecs or the task was cancelled.</summary>
    Private Function DequeueDeltaBlockRequest(ByVal TimeoutSecs As Integer) As FileTaskRequest
        Dim Deadline As Date = Date.UtcNow.AddSeconds(TimeoutSecs)
        Do While Not CancelAction
            SyncLock m_DeltaBufferQueue
                Dim Request As FileTaskRequest = m_DeltaBufferQueue.Dequeue()
                If Request IsNot Nothing Then Return Request
                m_DeltaBufferAvailable.Reset()
            End SyncLock
            Dim Left As TimeSpan = Deadline - Date.UtcNow
            If Left <= TimeSpan.Zero OrElse Not m_DeltaBufferAvailable.WaitOne(Left) Then Return Nothing
        Loop
        Return Nothing
    End Function

    ''' <summary>Answers the destinations' delta requests, one need at a time, until the task ends.</summary>
    Private Sub DeltaNeedsThread()
        Do While Not m_CancelThreads AndAlso Not CancelAction
            Dim States As List(Of KeyValuePair(Of Guid, DeltaRequestState))
            SyncLock m_DeltaNeedsQueue
                States = m_DeltaNeedsQueue.ToList()
            End SyncLock
            If States.Count = 0 Then
                Thread.Sleep(100)
                Continue Do
            End If
            For Each State As KeyValuePair(Of Guid, DeltaRequestState) In States
                If State.Value.WaitingForBufferReply Then Continue For
                If ReturnDeltaFileData(State.Value, State.Key = States.Last().Key) Then
                    SyncLock m_DeltaNeedsQueue
                        m_DeltaNeedsQueue.Remove(State.Key)
                    End SyncLock
                End If
            Next
        Loop
    End Sub

    ''' <summary>The local copy block task finished a request of this task's copy.</summary>
    Private Sub LocalCopyBlockTaskComplete(ByVal Request As FileTaskRequest)
        EnqueInterTaskRequest(Request)
    End Sub

    ''' <summary>Waits while a destination has asked the copy to pause its writes (or until the task is cancelled).</summary>
    Private Sub PauseReads()
        Do While Not CancelAction
            SyncLock m_BackgroundDestWriterPauseRequesters
                If Not m_BackgroundDestWriterPauseRequesters.Values.Any(Function(p) p.LastRequestWasPause) Then Return
            End SyncLock
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>Asks the destination to acknowledge this block, so the sender knows how far it got.</summary>
    Private Sub RequestBufferReply(ByVal Buffer As FileBuffer)
        Buffer.BlockType = Buffer.BlockType And Not FileBuffer.sectDescFlags.NoReply
    End Sub

    ''' <summary>A destination asks the copy to pause (PauseWriter) or resume (ResumeWriter) its writes.</summary>
    Friend Sub PauseOrResumeDestWriter(ByVal Request As FileTaskRequest, ByVal bPause As Boolean)
        Dim Pause As Boolean = bPause OrElse Request.FileAction = FileTaskRequest.ActionRequests.PauseWriter
        SyncLock m_BackgroundDestWriterPauseRequesters
            Dim State As PauseResumeState = Nothing
            If Not m_BackgroundDestWriterPauseRequesters.TryGetValue(Request.ComServerNameUpper, State) Then
                State = New PauseResumeState With {.DestMachineName = Request.ComServerNameUpper}
                m_BackgroundDestWriterPauseRequesters.Add(Request.ComServerNameUpper, State)
            End If
            State.LastRequestWasPause = Pause
            State.LastPauseResumeTime = Date.UtcNow
            If Request.Buffer IsNot Nothing Then State.LastBlockSequenceReplyReceived = CInt(Request.Buffer.SequenceNumber)
        End SyncLock
    End Sub

    ''' <summary>A destination could not write a block: its paths take the error and the copy stops.</summary>
    Friend Sub CopyBlockErrorReturned(ByVal Request As FileTaskRequest)
        MergeCompletitionIntoOriginalRequest(Request)
        CancelAction = True
    End Sub

    ''' <summary>The connection to an agent the copy writes to was lost: the copy stops when one of its destinations is there.</summary>
    Friend Sub CopyBlockServiceConnectionLost(ByVal ServiceItem As ComServiceItem, ByVal exMELRADEX As MELRADEXException)
        If m_TaskRequest Is Nothing OrElse m_TaskRequest.ActionPaths Is Nothing Then Return
        For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso Not p.IsSourcePath AndAlso p.ComServerNameUpper = ServiceItem.ComServerNameUpper)
            If ap.ActionResult = ActionPath.ActionResults.Busy Then CreatePathEvent(ap, EventSeverity.Error, EventCategory.Connectivity, "", exMELRADEX)
            CancelAction = True
        Next
    End Sub

    ''' <summary>Sets the attributes of a file or folder, its NTFS compression too when that changes; False with the event on the path when they can't be set.</summary>
    Private Function AlterFileAttributes(ByVal FilePath As MELRADEXPathInfo, ByVal Attributes As Integer, ByVal ActnPath As ActionPath, Optional ByVal Recursive As Boolean = False) As Boolean
        If ActnPath.IsFTP Then Return True
        Dim FileIO As FileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, ThreadPoolClass)
        Try
            Dim Block As New MELRADEXAttributes With {.FilePath = FilePath, .Attributes = CType(Attributes, MELRADEXEnumLib.WinAPIs.FileAttributes),
                                                       .Flags = If((Attributes And MELRADEXEnumLib.WinAPIs.FileAttributes.Compressed) <> (ActnPath.SuperOpenParams.CurAttributes And MELRADEXEnumLib.WinAPIs.FileAttributes.Compressed),
                                                                   MELRADEXAttributes.MELRADEX_Attrib_Flags.SetCompress, MELRADEXAttributes.MELRADEX_Attrib_Flags.None)}
            If FileIO.SetFileAttributes(Block) Then Return True
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, Block.ErrorCode)
            CreatePathEvent(ActnPath, EventSeverity.Warning, EventCategory.FileUpdate, "", cMELRADEX.MELRADEXErr_LastException)
            Return False
        Catch ex As Exception
            CreatePathEvent(ActnPath, EventSeverity.Warning, EventCategory.FileUpdate, "", ex)
            Return False
        Finally
            FileIOItem.DisposeFileIOClass(FileIO)
        End Try
    End Function

End Class
