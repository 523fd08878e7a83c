Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Ionic.Zlib
Imports Rebex.Net
Imports System.IO
Imports ZendaTec
Imports DorleTra
Imports MELRADEXVssLibInterface
Imports RalveTec
Imports FenraLia
Imports MELRADEXThrottleLib

Partial Friend Class FileTask
    Implements IDisposable

#Region " Private Methods "

    ''' <summary>
    ''' Copy the source file to all the destinations, applying the delta when necessary
    ''' </summary>
    ''' <param name="SourceFileIO">FileIOItem for the source file.  May be nothing in the case of a ToDelta copy</param>
    ''' <param name="HeaderBuffer">File buffer containing the signature headers</param>
    ''' <remarks></remarks>
    Private Sub ProcessDeltaCopy(ByVal SourceFileIO As FileIOItem, ByVal HeaderBuffer As FileBuffer,
                                 Optional ByVal DestinationOnSource As Boolean = False)
        Dim MELRADEXRetry As Int32
        Dim TempDeltaBuffer As FileBuffer = Nothing
        Dim SeedTask As Task = Nothing
        Dim TempFileTaskRequest As FileTaskRequest = Nothing
        Try
            cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
            ' The value returned here must be handed back to MELRADEX_RoutinePop in the Finally
            ' block.
            MELRADEXRetry = cMELRADEX.MELRADEX_RoutinePush(ModuleName + ".ProcessDeltaCopy", -2)
            ' The header buffer must carry the SignatureHeaderBuffer flag. Without it no pass can
            ' start, so every busy path is failed and the method returns.
            If (HeaderBuffer.BlockType And FileBuffer.sectDescFlags.SignatureHeaderBuffer) = 0 Then
                CreateTaskException(New MELRADEXException(cMELRADEX, Nothing, 0, "FileBuffer does not contain signature headers.",
                                                     MELRADEXCommon.EventSeverity.DebugError, MELRADEXCommon.EventCategory.General, ""))
                'Mark any busy paths as failed and return
                MarkAllBusyPathsAction(ActionPath.ActionResults.GeneralException)
                Return
            Else
                If m_FileCopyStatus IsNot Nothing Then
                    m_FileCopyStatus.Flags = m_FileCopyStatus.Flags Or FileActionStatus.FileActionFlags.SignatureCalculated
                End If
                ' m_DeltaProgress is the progress request reported during the copy. It is rebuilt
                ' under m_DeltaProgressLock because every later update and the teardown in Finally
                ' take the same lock.
                SyncLock m_DeltaProgressLock
                    m_DeltaProgress = New FileTaskRequest(0)
                    With m_DeltaProgress
                        .FileAction = FileTaskRequest.ActionRequests.ReportDeltaProgress
                        .DeltaRequest = New DeltaRequest
                        .DestinationFileTaskId = m_TaskRequest.OriginFileTaskId
                        ' An empty OriginFileTaskId means no other task started this copy, so
                        ' progress is routed back to this task. The same fallback is used for
                        ' every request built below.
                        If (.DestinationFileTaskId = Guid.Empty) Then
                            .DestinationFileTaskId = TaskId
                        End If
                        .ParentRequestId = m_TaskRequest.ParentRequestId
                        ' With no parent request, this request's own id becomes the parent, so all
                        ' replies for the job share one id.
                        If (.ParentRequestId = Guid.Empty) Then
                            .ParentRequestId = m_TaskRequest.RequestId
                        End If
                        .OriginFileTaskId = m_TaskId
                        .ComServiceAccessName = m_ParentAccessName
                        .ComServerName = m_ParentServerName
                        .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
                        .OriginComServerName = m_TaskRequest.ComServerName
                        .JobDisplayId = m_TaskRequest.JobDisplayId
                        .JobId = m_TaskRequest.JobId
                        .SourceId = m_ParentSourceId
                        .ServiceItem = m_ParentSourceAgent
                    End With
                    With m_DeltaProgress.DeltaRequest
                        .RequestType = DeltaRequest.RequestTypes.CalculatingNeeds
                        .BytesCopied = 0
                        .ActivityCounter = 1
                        .StartDeltaReqId = m_TaskRequest.RequestId
                    End With
                End SyncLock
                m_ProgressTimer = New Timers.Timer
                ' AutoReset is False, so the timer fires only once, 2000 ms after this point,
                ' unless it is enabled again.
                m_ProgressTimer.Interval = 2000
                m_ProgressTimer.AutoReset = False
                m_ProgressTimer.Enabled = True
                'Start with this signature level is the source file that of a previous pass
                SyncLock m_LocalFileIOItemsLock
                    ' Picks the seed among the local FileIOItems, skipping the source itself. The
                    ' first item on a local drive (neither UNC nor URL) is taken at once and ends
                    ' the search.
                    For Each lfio In m_CopyLocalFileIOItems.Values
                        If Not SourceFileIO Is lfio Then
                            'If the FileIOItem is a local drive, just take it
                            If Not lfio.DeltaPath.IsUNC AndAlso Not lfio.DeltaPath.IsURL Then
                                m_CopyDeltaSeed = lfio
                                Exit For
                            ElseIf lfio.DeltaPath.IsUNC Then
                                'Don't override a local drive with a UNC path or
                                'a UNC path that is not local to the service that holds the source file.
                                If m_CopyDeltaSeed Is Nothing Then
                                    m_CopyDeltaSeed = lfio
                                End If
                            ElseIf m_CopyDeltaSeed Is Nothing Then
                                'Don't override a local drive with a url path.
                                m_CopyDeltaSeed = lfio
                            End If
                        End If
                    Next
                End SyncLock 'm_LocalFileIOItemsLock
                'Queue signatures to SourceFileCache and get signature level
                SyncLock m_DeltaProgressLock
                    ' ActivityCounter is bumped after each step, including steps that move no
                    ' bytes, so the reported counter keeps changing through the whole copy.
                    m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                End SyncLock
                Dim LastSigLevel As Int32
                ' SetSourceSignatures returns the starting signature level. Each pass of the needs
                ' loop below lowers it by one until level 0, where file data rather than
                ' signatures is copied.
                LastSigLevel = m_CopyDeltaSeed.DeltaClass.SetSourceSignatures(HeaderBuffer, Me)
                SyncLock m_DeltaProgressLock
                    m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                End SyncLock
                If CancelAction Then
                    Return
                End If
                'Send Copy Block request to get first Needs list
                'if any of the source file pieces are compressed, let the Calculate Needs code find that out and disable the check box
                Dim ActivityCounter As Int32 = 1
                TempFileTaskRequest = New FileTaskRequest(0)
                With TempFileTaskRequest
                    .DestinationFileTaskId = m_TaskRequest.OriginFileTaskId
                    If .DestinationFileTaskId = Guid.Empty Then
                        .DestinationFileTaskId = TaskId
                    End If
                    .FileAction = FileTaskRequest.ActionRequests.ReportDeltaProgress
                    .DeltaRequest = New DeltaRequest
                    .ParentRequestId = m_TaskRequest.ParentRequestId
                    If .ParentRequestId = Guid.Empty Then
                        .ParentRequestId = m_TaskRequest.RequestId
                    End If
                    .OriginFileTaskId = m_TaskId
                    .ComServiceAccessName = m_ParentAccessName
                    .ComServerName = m_ParentServerName
                    .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
                    .OriginComServerName = m_TaskRequest.ComServerName
                    .JobDisplayId = m_TaskRequest.JobDisplayId
                    .JobId = m_TaskRequest.JobId
                    .SourceId = m_ParentSourceId
                    .ServiceItem = m_ParentSourceAgent

                    ' A request bound for another task needs a server name to be sent remotely.
                    ' Without one the copy is failed with message 3476 before anything is sent.
                    If String.IsNullOrEmpty(.ComServerName) AndAlso .DestinationFileTaskId <> TaskId Then
                        CreateTaskException(New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(3476),
                                                             MELRADEXCommon.EventSeverity.Major, MELRADEXCommon.EventCategory.ROBOCOPY, ""))
                        Return
                    End If
                    With .DeltaRequest
                        .ActivityCounter = ActivityCounter
                        ActivityCounter += 1
                        .SignatureLevel = LastSigLevel
                        .RequestType = DeltaRequest.RequestTypes.DeltaGetSeed
                        .Flags = DeltaRequest.DeltaRequestFlags.CheckCompressed Or
                                       DeltaRequest.DeltaRequestFlags.GetSeedQueueFull
                        ' set Seed Queue full to speed entire seed... queue sequentially, if going across the network.
                        ReDim .Needs(0 To 15)
                        ' The Needs buffer holds 16 bytes per need: an Int64 offset followed by an
                        ' Int64 length. This first request carries a single zeroed need, and
                        ' NeedsCount says so.
                        BitConverter.GetBytes(0L).CopyTo(.Needs, 0)
                        BitConverter.GetBytes(0L).CopyTo(.Needs, 7)
                        .NeedsCount = 1
                    End With
                End With
                ' A request addressed to this task goes on the local inter-task queue. Anything
                ' else goes through the service to the remote holder. The same split is used for
                ' each needs batch below.
                If TempFileTaskRequest.DestinationFileTaskId = TaskId Then
                    EnqueInterTaskRequest(TempFileTaskRequest)
                    SyncLock m_DeltaProgressLock
                        m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                    End SyncLock
                Else
                    Dim SendEx As MELRADEXException = Nothing
                    ' A send failure is reported as a Major ROBOCOPY exception and ends the copy.
                    ' Nothing further is sent.
                    FileIOService.cFileIOService.SendRequestToRemotes(
                        TempFileTaskRequest, SendEx, m_ParentSourceId, m_ParentSourceAgent, False)
                    If Not SendEx Is Nothing Then
                        SendEx.EventSeverity = MELRADEXCommon.EventSeverity.Major
                        SendEx.EventCategory = MELRADEXCommon.EventCategory.ROBOCOPY
                        CreateTaskException(SendEx)
                        Return
                    End If
                    SyncLock m_DeltaProgressLock
                        m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                    End SyncLock
                End If
                'The first Copy Block request has been sent.
                Dim BlockNumber As Int32 = 1
                ' Reads signature blocks for the starting level until one carries
                ' LastSignatureHeaderBuffer. Each pooled buffer is released before the next is
                ' fetched, so at most one is held at a time.
                Do
                    If TempDeltaBuffer IsNot Nothing Then
                        With TempDeltaBuffer
                            BufferManager.ReleaseBuffer(.Buffer)
                        End With
                        TempDeltaBuffer = Nothing
                    End If
                    'Obtain next Needs List
                    If Not GetNextDeltaBlock(LastSigLevel, -1, BlockNumber, TempDeltaBuffer) Then
                        ' GetNextDeltaBlock has already recorded the error, so returning is enough
                        ' here.
                        Return 'there was a read error allocate buffer.  GetNextDeltaBlock has already recorded the error.
                    End If
                    SyncLock m_DeltaProgressLock
                        m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                    End SyncLock
                    'If destination file is shared drive map across to this service, send the
                    'file signature directly to the destination
                    'Otherwise send the signature buffer to the origin service that holds the destination file.
                    'That service will send the signature to the service holding the seed file
                    Dim BytesReceived As Int32 = m_CopyDeltaSeed.DeltaClass.ReceiveSourceSignatures(TempDeltaBuffer)
                    BlockNumber += 1

                    IncrementDeltaBytesReceived(BytesReceived)
                Loop Until (TempDeltaBuffer.BlockType And FileBuffer.sectDescFlags.LastSignatureHeaderBuffer) <>
                      FileBuffer.sectDescFlags.NoFlags
                If SourceFileIO IsNot Nothing Then
                    SourceFileIO.CalculateCRC = False
                End If
                Dim NeedsQueue As Queue(Of RdcNeed)
                ' One iteration per signature level. The loop ends after the pass run at level 0,
                ' or as soon as a level produces no needs.
                Do 'Read Calculate Needs Until it returns true
                    If CancelAction Then
                        Return
                    End If
                    SyncLock m_DeltaProgressLock
                        m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                    End SyncLock
                    NeedsQueue = Nothing
                    Dim RequestNumber As Int32 = 1
                    m_GeneratingNeeds = True
                    BlockNumber = 1
                    ' If the needs list fails, every path still in progress is failed with the
                    ' DeltaClass error. m_GeneratingNeeds is cleared on both the failure and the
                    ' success path.
                    If Not m_CopyDeltaSeed.DeltaClass.GenerateNeedsList(LastSigLevel, NeedsQueue) Then
                        'Error calculating Needs
                        For Each ap In m_TaskRequest.ActionPaths.Where(Function(fp) fp IsNot Nothing)
                            If ap.ActionResult = ActionPath.ActionResults.InProgress Then
                                ap.ActionResult = ActionPath.ActionResults.GeneralException
                                ap.ResultEx = m_CopyDeltaSeed.DeltaClass.GenerateSignatureError
                            End If
                        Next
                        m_GeneratingNeeds = False
                        Return
                    End If
                    m_GeneratingNeeds = False
                    SyncLock m_DeltaProgressLock
                        m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                    End SyncLock
                    ' Bytes copied restart at zero for each pass, and SignatureCalculated is
                    ' cleared once the needs for this level exist.
                    If m_FileCopyStatus IsNot Nothing Then
                        m_FileCopyStatus.BytesCopied = 0
                        m_FileCopyStatus.Flags = m_FileCopyStatus.Flags And Not FileActionStatus.FileActionFlags.
                                                                                       SignatureCalculated
                    End If
                    ' No needs left means nothing more can be matched. The level is forced to 0 so
                    ' the outer loop ends, and the remainder is copied straight from the seed
                    ' file.
                    If NeedsQueue.Count = 0 Then
                        'No Needs remaining.
                        'Copy the rest of the file here on this pass
                        LastSigLevel = 0
                        If Not CopyFileBlocks(m_CopyDeltaSeed.DeltaClass.SeedFile, RequestNumber, 0, 0, False,
                                              m_CopyDeltaSeed.UsingBackupRead, True) Then
                            Return
                        End If
                        Exit Do
                    End If
                    ' Lowered before the batches are built, so requests from this pass carry the
                    ' next level. Reaching 0 makes this the final data pass.
                    LastSigLevel -= 1
                    'If Last signature Level, check to see if the first need is a Seed, If so, Start the CopyBlockTask
                    'Before sending the first Copy Block request.  However, we have already done that in the case of Delta copy
                    Dim FirstNeedIsSeed As Boolean = False
                    ' On the final pass, FirstNeedIsSeed is set when at least one in-progress,
                    ' writable, non-source destination exists and the needs queue is either empty
                    ' or starts with a Seed need. It is not set when the first need is a Source
                    ' need.
                    If LastSigLevel = 0 Then
                        If m_OpensCopyBlockTask IsNot Nothing Then
                            m_OpensCopyBlockTask.SkipInactivityCheck = False
                        End If
                        For Each ActPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                            If Not ActPath.IsSourcePath AndAlso ActPath.ActionResult = ActionPath.ActionResults.InProgress AndAlso
                               (ActPath.OpenFlags And FileAccess.Write) <> 0 Then
                                If NeedsQueue.Count <> 0 Then
                                    If NeedsQueue.First.blockType <> RdcNeedType.Seed Then
                                        Continue For
                                    Else
                                        FirstNeedIsSeed = True
                                        Exit For
                                    End If
                                Else
                                    FirstNeedIsSeed = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    'Process Needs from the seed file
                    Dim SourceNeeds = (From ANeed In NeedsQueue Where ANeed.blockType = RdcNeedType.Source _
                                      Select ANeed).ToList
                    Dim SourceNeedsCount As Int32 = SourceNeeds.Count
                    Dim TotalBytesForCopy As Int64 = SourceNeeds.Sum(Function(u) u.blockLength)
                    ' The extra slot is for the zero offset, zero length header need written at
                    ' the front of the first batch.
                    If FirstNeedIsSeed Then
                        'The Seed file was not included in the Calculate Needs results for seed offset=0.
                        'Need to add that to the Source Needs of the first request
                        SourceNeedsCount += 1
                    End If
                    'We send a get Needs request to the seed file destination if there are Needs data blocks to send
                    If SourceNeedsCount <> 0 Then
                        ' Each need takes 16 bytes of a data block. For example, with a
                        ' DataBlockSize of 65536, NeedsPerRequest is 4096. Then 10000 source needs
                        ' give RequestCount 2 with RequestRemainder 1808, so 3 requests, the last
                        ' one carrying 1808 needs.
                        Dim NeedsPerRequest As Int32 = DataBlockSize \ 16
                        Dim RequestCount = SourceNeedsCount \ NeedsPerRequest
                        Dim RequestRemainder = SourceNeedsCount Mod NeedsPerRequest
                        If RequestRemainder > 0 Then
                            RequestCount += 1
                        End If
                        SyncLock m_DeltaProgressLock
                            m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                        End SyncLock
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("Processing {0:n0} Needs. {1:n0} are Source Needs, " &
                                              "representing {2:n0} bytes to come from the source.",
                                              NeedsQueue.Count, SourceNeedsCount, TotalBytesForCopy) & Environment.NewLine &
                                String.Format("CurrentSignatureLevel={0}",
                                              LastSigLevel), True, True)
                        End If
                        Dim SeedNeedsOffset As Int32 = 0
                        For RequestIndex = 1 To RequestCount
                            Dim NumberOfNeedsInRequest As Int32 = NeedsPerRequest
                            ' Only the last request is shortened to the remainder. When the count
                            ' divides evenly, every request is full.
                            If RequestIndex = RequestCount AndAlso RequestRemainder > 0 Then
                                NumberOfNeedsInRequest = RequestRemainder
                            End If
                            Dim NeedsLength As Int32 = NumberOfNeedsInRequest * 16
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                ' When the header need is in this batch, one fewer real need is
                                ' present, so the last real need sits at index
                                ' NumberOfNeedsInRequest - 2. A batch of 1 or 2 with the header
                                ' need is not logged.
                                If (NumberOfNeedsInRequest > 2 OrElse FirstNeedIsSeed = False) Then
                                    Dim NeedFirst = SourceNeeds(SeedNeedsOffset)
                                    Dim NeedLast As RdcNeed
                                    If FirstNeedIsSeed Then
                                        NeedLast = SourceNeeds(SeedNeedsOffset + NumberOfNeedsInRequest - 2)
                                    Else
                                        NeedLast = SourceNeeds(SeedNeedsOffset + NumberOfNeedsInRequest - 1)
                                    End If
                                    cMELRADEX.cMELRADEXLog.InsertMsg(
                                        String.Format("Batch First Need Offset={0:n0}, Length={1:n0}, " &
                                                      "Last Need Offset={2:n0}, Length={3:n0}, NeedsAlreadyProcessed={4:n0}, NeedsInBatch={5:n0}, " &
                                                      "NeedForHeaderRequired={6}", NeedFirst.fileOffset,
                                                      NeedFirst.blockLength, NeedLast.fileOffset, NeedLast.blockLength,
                                                      SeedNeedsOffset, NumberOfNeedsInRequest, FirstNeedIsSeed), True,
                                        True)
                                End If
                            End If
                            Dim NeedsRequest = New DeltaRequest
                            With NeedsRequest
                                .Flags = DeltaRequest.DeltaRequestFlags.GetDataBuffers
                                ReDim .Needs(0 To NeedsLength - 1)
                                .NeedsCount = NumberOfNeedsInRequest
                                .RequestType = DeltaRequest.RequestTypes.DeltaCopy
                                If LastSigLevel <> 0 Then
                                    .RequestType = DeltaRequest.RequestTypes.DeltaGetSeed
                                Else
                                    .RequestType = DeltaRequest.RequestTypes.LastPassGetSeed
                                End If
                                .SignatureLevel = LastSigLevel
                                .ActivityCounter = ActivityCounter
                                ActivityCounter += 1
                            End With
                            Dim SeedNeedsLoc = 0
                            'We building a need list in its order in NeedsQueue.  If the first need is a seed, the Needs
                            'List will select it in first sequence.  Since the EntireSeed is not in the list and it can
                            'read that itself.  We need to add a SourceNeed for Offset 0 and length 0 to get it to read the header
                            'from the file and verify that first need.
                            If FirstNeedIsSeed Then
                                BitConverter.GetBytes(CType(0, Int64)).CopyTo(NeedsRequest.Needs, SeedNeedsLoc)
                                BitConverter.GetBytes(CType(0, Int64)).CopyTo(NeedsRequest.Needs, SeedNeedsLoc + 8)
                                SeedNeedsLoc += 16
                                FirstNeedIsSeed = False 'We have taken care of the first Need now.
                                'Reduce the need count so we don't send it twice
                                NumberOfNeedsInRequest -= 1
                            End If

                            If NumberOfNeedsInRequest > 0 Then
                                For SourceNeedIndex = SeedNeedsOffset To SeedNeedsOffset + NumberOfNeedsInRequest - 1
                                    With SourceNeeds(SourceNeedIndex)
                                        BitConverter.GetBytes(.fileOffset).CopyTo(
                                            NeedsRequest.Needs, SeedNeedsLoc)
                                        BitConverter.GetBytes(.blockLength).CopyTo(
                                            NeedsRequest.Needs, SeedNeedsLoc + 8)
                                    End With
                                    SeedNeedsLoc += 16
                                Next
                            End If
                            ' Advances by the real source needs only. The header need takes no
                            ' slot in SourceNeeds.
                            SeedNeedsOffset += NumberOfNeedsInRequest
                            TempFileTaskRequest = New FileTaskRequest(0)
                            With TempFileTaskRequest
                                .DestinationFileTaskId = m_TaskRequest.OriginFileTaskId
                                If .DestinationFileTaskId = Guid.Empty Then
                                    .DestinationFileTaskId = TaskId
                                End If
                                .FileAction = FileTaskRequest.ActionRequests.ReportDeltaProgress
                                .DeltaRequest = NeedsRequest
                                .OriginFileTaskId = m_TaskId
                                .ParentRequestId = m_TaskRequest.ParentRequestId
                                If .ParentRequestId = Guid.Empty Then
                                    .ParentRequestId = m_TaskRequest.RequestId
                                End If
                                .ComServiceAccessName = m_ParentAccessName
                                .ComServerName = m_ParentServerName
                                .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
                                .OriginComServerName = m_TaskRequest.ComServerName
                                .JobDisplayId = m_TaskRequest.JobDisplayId
                                .JobId = m_TaskRequest.JobId
                                .SourceId = m_ParentSourceId
                                .ServiceItem = m_ParentSourceAgent
                            End With
                            If TempFileTaskRequest.DestinationFileTaskId = TaskId Then
                                EnqueInterTaskRequest(TempFileTaskRequest)
                            Else
                                Dim SendEx As MELRADEXException = Nothing
                                FileIOService.cFileIOService.SendRequestToRemotes(
                                    TempFileTaskRequest, SendEx, m_ParentSourceId, m_ParentSourceAgent, False)
                                If Not SendEx Is Nothing Then
                                    SendEx.EventSeverity = MELRADEXCommon.EventSeverity.Major
                                    SendEx.EventCategory = MELRADEXCommon.EventCategory.ROBOCOPY
                                    CreateTaskException(SendEx)
                                    Return
                                End If
                            End If
                            SyncLock m_DeltaProgressLock
                                m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                            End SyncLock
                        Next
                    End If 'SourceNeedsCount <> 0
                    'Send CopyBlock requests containing either the seed data directly or Get Data requests for Needs coming from the Seed file
                    Dim RdcNextNeed As RdcNeed = Nothing
                    Dim NeedIndex As Int32 = 0
                    Dim NeedsCount As Int32 = NeedsQueue.Count
                    ' Only the final pass reads seed data. A background task collects the
                    ' Seed-type needs into m_SeedBufferQueue. Available starts unset because the
                    ' queue is empty, and CanAdd starts set so the collector can fill it at once.
                    If LastSigLevel = 0 Then
                        '+++ Editable Code Block
                        Dim SourceSeedNeeds = (From ANeed In NeedsQueue Where ANeed.blockType = RdcNeedType.Seed _
                                  Select ANeed).ToList
                        m_SeedBufferQueue = New Queue(Of FileBuffer)
                        m_SeedBufferAvailable = New ManualResetEvent(False)
                        m_SeedBufferCanAdd = New ManualResetEvent(True)
                        SeedTask = Task.Factory.StartNew(Sub() ReadDeltaSeedData(SourceSeedNeeds),
                                                         TaskCreationOptions.LongRunning Or
                                                         TaskCreationOptions.AttachedToParent)
                        '--- End of Editable Code Block
                    End If
                    While NeedsQueue.Count <> 0
                        If CancelAction Then
                            Return
                        End If
                        ' A job-level cancel exception is thrown on purpose, so the Catch block
                        ' records it as this task's exception and the Finally cleanup runs.
                        If JobState.CancelException IsNot Nothing Then
                            Throw JobState.CancelException
                        End If
                        SyncLock m_DeltaProgressLock
                            m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                        End SyncLock
                        RdcNextNeed = NeedsQueue.Dequeue
                        NeedIndex += 1
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("Processing need for level={0:n0}, NeedNumber={1:n0} of {2:n0}, type={3}, " &
                                              "offset={4:n0}, length={5:n0}",
                                              LastSigLevel, NeedIndex, NeedsCount, RdcNextNeed.blockType,
                                              RdcNextNeed.fileOffset,
                                              RdcNextNeed.blockLength), True, True)
                        End If
                        ' DeltaPos tracks the source file position reached for this need. It
                        ' starts at the need's offset and moves forward by the data each buffer
                        ' carries.
                        Dim DeltaPos As Int64 = RdcNextNeed.fileOffset
                        If RdcNextNeed.blockType = RdcNeedType.Seed Then
                            'This need is fetched from the seed file
                            'Fetch data from SeedFileBufferQueue
                            'Forward the full buffer that contains this offset
                            'until the buffer contains that offset
                            'This is a random access need. Touch all the ranges in the source file until we reach a BufferSeed
                            If LastSigLevel > 0 Then
                                If Not m_CopyDeltaSeed.DeltaClass.CopySeedSignaturesForNeed(
                                    LastSigLevel, RdcNextNeed.fileOffset,
                                    RdcNextNeed.blockLength, (NeedsQueue.Count = 0)) Then
                                    CreateTaskException(m_CopyDeltaSeed.DeltaClass.GenerateSignatureError)
                                    MarkAllBusyPathsAction(ActionPath.ActionResults.GeneralException)
                                    Return
                                End If
                            Else
                                While True
                                    PauseReads() 'Pauses if Exception in progress
                                    Dim SeedDataBuffer = GetNextSeedDataBuffer(RdcNextNeed.fileOffset)
                                    If CancelAction Then
                                        Return
                                    End If
                                    ' Nothing means the seed buffer queue was emptied by a Fast
                                    ' Copy request. The need is left unfinished and the loop moves
                                    ' on without counting it.
                                    If SeedDataBuffer Is Nothing Then
                                        Exit While 'A Fast Copy request was issued, which empty the seed buffer queue
                                        'Don't complete the seed need queue.  We are told to rebuild the need queue for additional
                                        'copy requests.
                                    Else
                                        With SeedDataBuffer
                                            .BlockOffset = 0
                                            'the seed queue code did not add .DataInBuffers - .HeaderBytesInBuffer
                                            'to DeltaPos.  It waits for the block after adding all the blocks
                                            .SequenceNumber = RequestNumber
                                            'Add this block's data in buffer - header bytes in buffer to DeltaPos
                                            DeltaPos += .DataInBuffer - .HeaderBytesInBuffer
                                            ' EntireSeed is cleared on every buffer and set again
                                            ' only on a ForwardToSeed buffer when no needs remain.
                                            ' That way only the buffer ending the pass's final
                                            ' need reaches the destinations with it.
                                            .BlockType = (.BlockType And Not FileBuffer.sectDescFlags.EntireSeed)
                                            If ((.BlockType And FileBuffer.sectDescFlags.ForwardToSeed) <>
                                                FileBuffer.sectDescFlags.NoFlags) AndAlso
                                               NeedsQueue.Count = 0 Then
                                                .BlockType = .BlockType Or FileBuffer.sectDescFlags.EntireSeed
                                            End If

                                            RequestBufferReply(SeedDataBuffer)
                                            ' If the task already holds an exception, all
                                            ' destinations are dropped under m_LockCopyDests and
                                            ' the copy stops. Otherwise the failing destination is
                                            ' split off, and copying continues while any
                                            ' destination remains.
                                            If Not WriteToDestinations(SeedDataBuffer, False) Then
                                                If Not (m_TaskRequest.ex Is Nothing) Then
                                                    m_LockCopyDests.WaitOne()
                                                    m_CopyRemoteDests.Clear()
                                                    m_CopyLocalDest = Nothing
                                                    m_LockCopyDests.ReleaseMutex()
                                                    Return
                                                Else
                                                    'Write failed.  Remove the bad client.
                                                    SplitCopyRequest(m_SplitForStreams)
                                                    If NumberOfCopyDestinations = 0 Then
                                                        Return 'All copy destinations terminated
                                                    End If
                                                End If
                                            End If

                                            If Not WaitForDestWrites(SeedDataBuffer) Then
                                                'Write Failed.  The SplitCopyRequest was already called
                                                If CancelAction Then
                                                    Return
                                                Else
                                                    SplitCopyRequest(m_SplitForStreams)
                                                    If NumberOfCopyDestinations = 0 Then
                                                        Return 'All copy destinations terminated
                                                    End If
                                                End If
                                            End If
                                            If CancelAction Then
                                                Return
                                            End If
                                            SyncLock m_DeltaProgressLock
                                                If Not m_DeltaProgress Is Nothing AndAlso
                                                   Not m_DeltaProgress.DeltaRequest Is Nothing Then
                                                    m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                                                End If
                                            End SyncLock
                                            RequestNumber += 1

                                            ' ForwardToSeed marks the buffer that completes this
                                            ' need. Until one arrives, further buffers are fetched
                                            ' for the same need.
                                            If (.BlockType And FileBuffer.sectDescFlags.ForwardToSeed) <>
                                                FileBuffer.sectDescFlags.NoFlags Then
                                                Exit While 'Full buffer seed forwarded to the destinations
                                            End If
                                        End With
                                    End If 'End of SeedDataBuffer If
                                End While 'Keep looking until GetSeedDataBuffer has returned true.
                                IncrementLocalBytesCopied(RdcNextNeed.blockLength)
                            End If 'End of FirstSigLevel Test to process differently
                        Else 'Need that requires a Get Data request
                            'Requests were issued for all the Needs in the need list before sending the CopyBlock requests
                            'If LastSigLevel > 0, just queue the data from the seed file to DeltaCopyBlock.
                            'Otherwise, Fetch data from DeltaBufferQueue and send to the destination files
                            If LastSigLevel > 0 Then
                                Dim BytesWritten As Int32
                                Dim LastBlockForRequest As Boolean = False
                                ' Above level 0, a source need is answered with signature blocks.
                                ' Each block is passed to DeltaClass until the one flagged
                                ' ForwardToSeed ends this need.
                                Do 'Keep looping until TempDeltaBuffer returns -1 from the function, indicating an error
                                    'or true, which indicates a LastBuffer for the request.
                                    If TempDeltaBuffer IsNot Nothing Then
                                        With TempDeltaBuffer
                                            BufferManager.ReleaseBuffer(.Buffer)
                                        End With
                                        TempDeltaBuffer = Nothing
                                    End If
                                    If Not GetNextDeltaBlock(LastSigLevel, -1, BlockNumber, TempDeltaBuffer) Then
                                        Return
                                    End If
                                    If CancelAction Then
                                        Return
                                    End If
                                    SyncLock m_DeltaProgressLock
                                        m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                                    End SyncLock
                                    LastBlockForRequest =
                                        ((TempDeltaBuffer.BlockType And FileBuffer.sectDescFlags.ForwardToSeed) <>
                                         FileBuffer.sectDescFlags.NoFlags)
                                    ' An EntireSeed block restarts block numbering both here and
                                    ' in ResetDeltaBlockNumbers. Any other block moves to the next
                                    ' number.
                                    If ((TempDeltaBuffer.BlockType And FileBuffer.sectDescFlags.EntireSeed) <>
                                        FileBuffer.sectDescFlags.NoFlags) Then
                                        ResetDeltaBlockNumbers()
                                        BlockNumber = 1
                                    Else
                                        BlockNumber += 1
                                    End If
                                    TempDeltaBuffer.BlockType =
                                        (TempDeltaBuffer.BlockType And Not FileBuffer.sectDescFlags.EntireSeed)
                                    If LastBlockForRequest AndAlso NeedsQueue.Count = 0 Then
                                        TempDeltaBuffer.BlockType = TempDeltaBuffer.BlockType Or
                                                                          FileBuffer.sectDescFlags.EntireSeed
                                    End If
                                    'BytesWritten is return as -1 for an error or a delta request for the next level was sent
                                    'to the seed file.
                                    BytesWritten = m_CopyDeltaSeed.DeltaClass.ReceiveSourceSignatures(TempDeltaBuffer)

                                    IncrementDeltaBytesReceived(BytesWritten)
                                    DeltaPos += BytesWritten
                                Loop Until LastBlockForRequest
                            Else 'Last Sig Level, copying entire need of data blocks to the destination
                                Dim LastBlockForRequest As Boolean = False
                                Do 'Fetch buffers from read queue and write it to each of the destinations
                                    'we don't return data buffers until they have been consumed by all of the destinations
                                    'There are no signatures for the Last signature copy pass.  Data is fetched from the Needs
                                    'queue by fetching buffers from the delta buffer queue and sending those to the destinations
                                    PauseReads() 'Pauses if exception in progress
                                    If CancelAction Then
                                        Return
                                    End If
                                    If TempDeltaBuffer IsNot Nothing Then
                                        BufferManager.ReleaseBuffer(TempDeltaBuffer.Buffer)
                                        TempDeltaBuffer = Nothing
                                    End If
                                    ' On the final pass DeltaPos is passed in, so the block
                                    ' returned is the one at the position reached within this
                                    ' need.
                                    If Not GetNextDeltaBlock(LastSigLevel, DeltaPos, BlockNumber, TempDeltaBuffer) Then
                                        Return
                                    End If
                                    TempDeltaBuffer.BlockOffset = 0
                                    TempDeltaBuffer.SequenceNumber = RequestNumber
                                    LastBlockForRequest =
                                        ((TempDeltaBuffer.BlockType And FileBuffer.sectDescFlags.ForwardToSeed) <>
                                         FileBuffer.sectDescFlags.NoFlags)
                                    ' A reduced buffer holds less data than DataInBuffer suggests,
                                    ' so BytesProcessed is used to advance instead. For example,
                                    ' with DataInBuffer 65536 and HeaderBytesInBuffer 64, DeltaPos
                                    ' moves by 65472.
                                    If (TempDeltaBuffer.BlockType And FileBuffer.sectDescFlags.ReducedDataBuffer) <>
                                       FileBuffer.sectDescFlags.NoFlags Then
                                        DeltaPos += TempDeltaBuffer.BytesProcessed - TempDeltaBuffer.HeaderBytesInBuffer
                                    Else
                                        DeltaPos += TempDeltaBuffer.DataInBuffer - TempDeltaBuffer.HeaderBytesInBuffer
                                    End If
                                    If ((TempDeltaBuffer.BlockType And FileBuffer.sectDescFlags.EntireSeed) <>
                                        FileBuffer.sectDescFlags.NoFlags) Then
                                        ResetDeltaBlockNumbers()
                                        BlockNumber = 1
                                    Else
                                        BlockNumber += 1
                                    End If
                                    TempDeltaBuffer.BlockType =
                                        (TempDeltaBuffer.BlockType And Not FileBuffer.sectDescFlags.EntireSeed)
                                    If LastBlockForRequest AndAlso NeedsQueue.Count = 0 Then
                                        TempDeltaBuffer.BlockType = TempDeltaBuffer.BlockType Or
                                                                          FileBuffer.sectDescFlags.EntireSeed
                                    End If
                                    RequestBufferReply(TempDeltaBuffer)
                                    If Not WriteToDestinations(TempDeltaBuffer, True) Then
                                        If m_TaskRequest.ex IsNot Nothing Then
                                            m_LockCopyDests.WaitOne()
                                            m_CopyRemoteDests.Clear()
                                            m_CopyLocalDest = Nothing
                                            m_LockCopyDests.ReleaseMutex()
                                            Return
                                        Else
                                            'Write failed.  Remove the bad client.
                                            SplitCopyRequest(m_SplitForStreams)
                                            If NumberOfCopyDestinations = 0 Then
                                                Return 'All copy destinations terminated
                                            End If
                                        End If
                                    End If

                                    ' Unlike the seed path, a failed wait for destination writes
                                    ' on this path ends the copy without splitting off the
                                    ' destination.
                                    If Not WaitForDestWrites(TempDeltaBuffer) Then
                                        Return
                                    End If
                                    If CancelAction Then
                                        Return
                                    End If
                                    RequestNumber += 1
                                Loop Until LastBlockForRequest 'For the later case, this is FastCopyRequest done when the LastBuffer is set
                            End If 'LastSigLevel test
                            IncrementDeltaDataBytesReceived(RdcNextNeed.blockLength)
                        End If
                        'Handle next need in NeedsQueue
                        FirstNeedIsSeed = False
                    End While 'processing a RDC Need from the calculate needs list
                    'Check to see if another level will be processed, Reread Needs
                Loop While LastSigLevel <> 0
                'Last signature level
                If m_CopyDeltaSeed.DeltaClass.SeedFile.UsingBackupRead AndAlso Not m_CopyDeltaSeed.DeltaClass.SeedFile.EndOfStream Then
                    DirectCast(m_CopyDeltaSeed.DeltaClass.SeedFile.FileStream, MELRADEXBackupStream).SkipToNextStream()
                End If
                Return
            End If
        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            ' Shutdown order matters here. First raise the stop flag, then wake the inter-task
            ' queue thread so it sees the flag, and only then join it. Joining first could leave
            ' the thread blocked on the empty queue for the whole 5 second timeout.
            m_CancelThreads = True 'Stop all Read and Write Queue threads
            If Not m_InterTaskQueueThread Is Nothing Then
                If Not m_InterTaskRequestQueueAvailable Is Nothing Then
                    m_InterTaskRequestQueueAvailable.Set()
                End If
                m_InterTaskQueueThread.Join(5000)
                m_InterTaskQueueThread = Nothing
            End If
            If SeedTask IsNot Nothing Then
                ' Set before waiting so a seed collector blocked on a full queue can wake, see
                ' m_CancelThreads and finish. Otherwise the wait could time out while the task is
                ' still inside an event that is about to be disposed.
                m_SeedBufferCanAdd.Set()
                If Not SeedTask.IsCompleted Then
                    SeedTask.Wait(5000)
                End If
            End If
            ' The seed events are disposed only after the seed task has been released and waited
            ' on, because it uses both events.
            If m_SeedBufferCanAdd IsNot Nothing Then
                m_SeedBufferCanAdd.Dispose()
                m_SeedBufferCanAdd = Nothing
            End If
            If m_SeedBufferAvailable IsNot Nothing Then
                m_SeedBufferAvailable.Dispose()
                m_SeedBufferAvailable = Nothing
            End If
            ' The timer and m_DeltaProgress are cleared inside m_DeltaProgressLock, the same lock
            ' used for every other access to m_DeltaProgress in this method, so nothing sees a
            ' half-torn-down progress request.
            SyncLock m_DeltaProgressLock
                If m_ProgressTimer IsNot Nothing Then
                    m_ProgressTimer.Enabled = False
                    m_ProgressTimer.Dispose()
                    m_ProgressTimer = Nothing
                End If
                m_DeltaProgress = Nothing
            End SyncLock
            ' TempDeltaBuffer is owned by this method until it is released. Every early Return
            ' leaves through here, so a buffer still held is given back to the BufferManager pool.
            If Not TempDeltaBuffer Is Nothing Then
                With TempDeltaBuffer
                    BufferManager.ReleaseBuffer(.Buffer)
                End With
                TempDeltaBuffer = Nothing
            End If
            'Release any acquired local CopyBlock DeltaTask
            If Not m_LocalCopyBlockTask Is Nothing Then
                ' A copy block task opened through m_OpensCopyBlockTask only has its local
                ' references dropped, and its inactivity check is turned back on. Otherwise the
                ' copy block task is terminated through the service by its OriginFileTaskId.
                If Not m_OpensCopyBlockTask Is Nothing Then
                    m_OpensCopyBlockTask.DropLocalReferences()
                    m_OpensCopyBlockTask.SkipInactivityCheck = False 'Disable check in copy service after delta complete
                    m_OpensCopyBlockTask = Nothing
                    m_LocalCopyBlockTask = Nothing
                Else
                    FileIOService.cFileIOService.TerminateCopyBlockTask(m_LocalCopyBlockTask.OriginFileTaskId)
                    m_LocalCopyBlockTask = Nothing
                End If
            End If
            ' Pairs with the RoutinePush at the start of the method. It runs on every exit path,
            ' including the early Returns and exceptions.
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXRetry)
        End Try
    End Sub
#End Region ' Private Methods

End Class
