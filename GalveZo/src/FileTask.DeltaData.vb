' Turns requested regions of a source file (needs) into delta blocks and delivers them to a
' destination task, which is either this same task or a remote one. ReturnDeltaFileData positions
' m_CopyDeltaSource at a need's offset and reads at most one DataBlockSize chunk. It can deflate
' that chunk, and it hands each finished block to ReturnDeltaBlock. ReturnDeltaBlock sends each
' block in its own RcrdDeltaRcvFlush request, or, when m_CanSendMultipleDeltaBuffers is set,
' queues blocks on the DeltaRequestState until a size estimate passes DataBlockSize or a flush is
' asked for. RequestDeltaBufferReply counts the blocks sent and periodically flags one with
' EndOfJournalBlock, marking the state as waiting for a reply. Everything carried between calls
' lives in the DeltaRequestState and its current NeedCopyState.
Imports ZendaTec.FileBuffer.sectDescFlags
Imports System.IO
Imports System.ServiceModel
Imports System.Diagnostics.EventLog
Imports System.Data.SqlClient

Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports DorleTra
Imports ZendaTec

Partial Friend Class FileTask : Implements IDisposable

    ''' <summary>
    ''' Selects the delivery mode in ReturnDeltaBlock. When True, blocks accumulate in one request's
    ''' FileBuffers list. When False, each block goes out at once in its own request's Buffer field.
    ''' </summary>
    Private m_CanSendMultipleDeltaBuffers As Boolean
    ''' <summary>
    ''' Keyed by the destination server name in upper invariant case. RequestDeltaBufferReply adds
    ''' an entry the first time a destination is asked for a buffer reply, and it stamps
    ''' ReplyRequestTime on each later request.
    ''' </summary>
    Private m_BackgroundDestWriterPauseRequesters As Dictionary(Of String, PauseResumeState)

    ''' <summary>
    ''' Processes one step of the current need: it seeks and reads at most one buffer of source
    ''' data, then emits every block that buffer yields. A partly filled compressed buffer and the
    ''' compressor stay on CurrentNeed between calls. Returns True when the step finishes, including
    ''' after a seek or read failure that was reported to the destination. Returns False when
    ''' CancelAction is found set just before a read, or when any exception is caught; in the second
    ''' case CancelAction is set.
    ''' </summary>
    Private Function ReturnDeltaFileData(ByVal DeltaRequestState As DeltaRequestState, ByVal LastNeedInBatch As Boolean) As Boolean

        Dim iStkLvl As Integer
        Dim DestDeltaBufferGen As FileBuffer = Nothing
        Dim DeltaRequest As DeltaRequest = Nothing
        ReturnDeltaFileData = False

        Try
            ' The stack level returned here goes back to MELRADEX_RoutinePop in the Finally block,
            ' so it is unwound on every exit, including the GoTo and the Catch.
            iStkLvl = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".ReturnDeltaFileData " & DeltaRequestState.DestComServerName, -2)
            DeltaRequest = DeltaRequestState.DeltaRequestNowProcessing
            Dim CurrentNeed As NeedCopyState = DeltaRequestState.CurrentNeed
            DestDeltaBufferGen = Nothing
            ' A new ReadBuffer marks the start of reading for this need. Its BlockOffset records
            ' the source file offset the data will come from.
            If CurrentNeed.ReadBuffer Is Nothing Then
                CurrentNeed.ReadBuffer = New FileBuffer
                With CurrentNeed.ReadBuffer
                    .BlockOffset = CurrentNeed.FileOffset
                    .BlockType = 0
                    .BufferOffset = 0
                    .BytesProcessed = 0
                    .DataInBuffer = 0
                End With
                ' NextOutputOffset is reset to the need's offset only when no compressed block is
                ' still open. A compressed buffer left partly filled by an earlier call keeps the
                ' output offset it started with.
                If CurrentNeed.CompressedBuffer Is Nothing Then
                    DeltaRequestState.NextOutputOffset = CurrentNeed.FileOffset
                End If
            End If

            Dim RepositionedToBegining As Boolean = False
            ' Seeking happens only when the source is not already at the need's offset, so
            ' consecutive reads within one need continue without repositioning.
            If CurrentNeed.FileOffset <> m_CopyDeltaSource.CurrentFilePosition Then
                Dim NewPos As Long = CurrentNeed.FileOffset
                Dim SeekOrigin As SeekOrigin = System.IO.SeekOrigin.Begin
                If m_CopyDeltaSource.UsingBackupRead Then
                    'Repositioning into an NTFS backup stream can cause backup read to
                    '  reposition back to the begining of the stream (No API exists to
                    '  force it to reposition backwards, so calls RepositionToStream to
                    '  seek to begining of stream and then seeks forward to the target
                    '  position. If we need to move backwards in the stream then just
                    '  bite the bullet and restart the stream, otherwise, skip the bytes
                    '  form the current position forward to the target position
                    Dim MELRADEXBackupStream As MELRADEXBackupStream = CType(m_CopyDeltaSource.FileStream, MELRADEXBackupStream)
                    ' A backward move restarts the stream. The third argument tells
                    ' RepositionToStream whether the target lies past offset zero.
                    If NewPos < m_CopyDeltaSource.CurrentStreamPosition Then
                        'Restart the stream for the current task, only need to restart stream in loglist helper
                        Try
                            MELRADEXBackupStream.RepositionToStream(MELRADEXBackupStream.StreamId, MELRADEXBackupStream.StreamName,
                                                               CurrentNeed.FileOffset <> 0)
                        Catch ex As Exception
                            ' Any failure is wrapped as a MELRADEXException so the destination
                            ' receives it in the flush request. Processing then goes on to the
                            ' seek below.
                            Dim spiex As MELRADEXException = Nothing
                            If TypeOf (ex) Is DorleTra.MELRADEXException Then
                                spiex = CType(ex, MELRADEXException)
                            Else
                                spiex = New MELRADEXException("Error repositioning to stream", ex)
                            End If
                            Dim SendRequest As New FileTaskRequest(0)
                            With SendRequest
                                .FileAction = FileTaskRequest.ActionRequests.RcrdDeltaRcvFlush
                                .Buffer = Nothing
                                .FileBuffers = Nothing
                                .ex = spiex
                                .DeltaRequest = DeltaRequest
                                .ComServiceAccessName = DeltaRequestState.DestServiceAccessName
                                .ComServerName = DeltaRequestState.DestComServerName
                                .ServiceItem = Nothing
                                .SourceId = Guid.Empty
                                If .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                                    .SourceId = m_ParentSourceId
                                    .ServiceItem = m_ParentSourceAgent
                                End If
                                .DestinationFileTaskId = DeltaRequestState.DestTaskId
                                .ParentRequestId = m_TaskRequest.ParentRequestId 'So new jobs created get grouped with original job
                                If .ParentRequestId = Guid.Empty Then
                                    .ParentRequestId = m_TaskRequest.RequestId '--//  Else in old scheme, if no parent request id, use request id for this request
                                End If
                                .JobDisplayId = m_TaskRequest.JobDisplayId
                                .JobId = m_TaskRequest.JobId
                            End With
                            FileIOService.cFileIOService.SendRequestToRemotes(SendRequest, Nothing,
                                                                              m_ParentSourceId, m_ParentSourceAgent, False)
                        End Try
                    Else
                        'Adjust input required into stream position to account for File header size
                        NewPos -= m_CopyDeltaSource.CurrentStreamPosition
                    End If
                    ' Both backup-read branches use a relative seek. In the forward branch, NewPos
                    ' has already been reduced to the gap.
                    SeekOrigin = System.IO.SeekOrigin.Current
                End If
                ' If the seek fails, the destination gets a RcrdDeltaRcvFlush carrying the
                ' source's last exception. The need is then abandoned by clearing ReadBuffer and
                ' BytesRemaining, which skips the read and emit stages and lets the end-of-need
                ' check at the bottom flush any queued blocks.
                If Not m_CopyDeltaSource.SetFilePosition(NewPos, SeekOrigin) Then
                    Dim SendRequest As New FileTaskRequest(0)
                    With SendRequest
                        .FileAction = FileTaskRequest.ActionRequests.RcrdDeltaRcvFlush
                        .Buffer = Nothing
                        .FileBuffers = Nothing
                        .ex = m_CopyDeltaSource.LastMELRADEXException
                        .DeltaRequest = DeltaRequest
                        .ComServiceAccessName = DeltaRequestState.DestServiceAccessName
                        .ComServerName = DeltaRequestState.DestComServerName
                        .ServiceItem = Nothing
                        .SourceId = Guid.Empty
                        If .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                            .SourceId = m_ParentSourceId
                            .ServiceItem = m_ParentSourceAgent
                        End If
                        .DestinationFileTaskId = DeltaRequestState.DestTaskId
                        .ParentRequestId = m_TaskRequest.ParentRequestId 'So new jobs created get grouped with original job
                        If .ParentRequestId = Guid.Empty Then
                            .ParentRequestId = m_TaskRequest.RequestId '--//  Else in old scheme, if no parent request id, use request id for this request
                        End If
                        .JobDisplayId = m_TaskRequest.JobDisplayId
                        .JobId = m_TaskRequest.JobId
                    End With
                    'Only need to restart stream source fileheaders in loglist helper
                    FileIOService.cFileIOService.SendRequestToRemotes(SendRequest, Nothing, m_ParentSourceId, m_ParentSourceAgent, False)
                    CurrentNeed.ReadBuffer = Nothing
                    CurrentNeed.BytesRemaining = 0
                End If
                ' RepositionedToBegining decides whether the next read carries stream header
                ' bytes. For backup reads it also holds at end of stream.
                RepositionedToBegining = m_CopyDeltaSource.CurrentFilePosition = 0
                If m_CopyDeltaSource.UsingBackupRead Then RepositionedToBegining = m_CopyDeltaSource.CurrentStreamPosition = 0 OrElse
                 m_CopyDeltaSource.EndOfStream

                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Before Read BytesRemaining={0:n0}, RepositionedToBegining={1}",
                                                                    CurrentNeed.BytesRemaining, RepositionedToBegining), True, True)
            End If

            ' Reading proceeds while data remains, or when the request carries
            ' ReturnSourceAllways. That flag is cleared at the read, so it forces only one read
            ' even for a need with nothing remaining.
            If CurrentNeed.BytesRemaining <> 0 OrElse (DeltaRequest.Flags And DeltaRequest.DeltaRequestFlags.ReturnSourceAllways) Then
                Dim BufferSize As Integer = 0
                ' BufferOffset stays zero until the buffer is filled, because the read sets it to
                ' DataInBuffer. A filled buffer is therefore not read into again.
                If Not CurrentNeed.ReadBuffer Is Nothing AndAlso CurrentNeed.ReadBuffer.BufferOffset = 0 Then
                    ' This local copy becomes the count of data bytes passed to ReadBlock, after
                    ' it is capped below.
                    Dim BytesRemaining = CurrentNeed.BytesRemaining
                    DeltaRequest.Flags = DeltaRequest.Flags And Not DeltaRequest.DeltaRequestFlags.ReturnSourceAllways
                    'Read coming from m_CopyDeltaSource
                    BufferSize = Me.DataBlockSize
                    If CurrentNeed.BytesRemaining < BufferSize Then BufferSize = CurrentNeed.BytesRemaining
                    Dim HeaderBytes As Integer = 0
                    ' Header bytes are added only when the stream was repositioned to its start
                    ' and the chunk is smaller than a full block. Example: with a DataBlockSize of
                    ' 65,536 and a 1,000-byte need with 20 header bytes, BufferSize becomes 1,020
                    ' and 1,000 data bytes are requested. With 65,530 bytes remaining, the size is
                    ' capped at 65,536 and only 65,516 data bytes are requested, leaving room for
                    ' the header.
                    If RepositionedToBegining Then
                        HeaderBytes = m_CopyDeltaSource.NextStreamHeaderLength
                        If HeaderBytes > 0 AndAlso BufferSize <> Me.DataBlockSize Then
                            BufferSize += HeaderBytes
                            If BufferSize > Me.DataBlockSize Then
                                BufferSize = Me.DataBlockSize
                            End If
                        End If
                    End If
                    ' A buffer whose length differs from BufferSize is released, and a new one of
                    ' BufferSize is requested. A buffer of matching length is reused.
                    If Not CurrentNeed.ReadBuffer.Buffer Is Nothing AndAlso
                     CurrentNeed.ReadBuffer.Buffer.Length <> BufferSize Then
                        With (CurrentNeed.ReadBuffer)
                            BufferManager.ReleaseBuffer(.Buffer)
                            .Buffer = BufferManager.GetBuffer(BufferSize, False)
                        End With
                    ElseIf CurrentNeed.ReadBuffer.Buffer Is Nothing Then
                        CurrentNeed.ReadBuffer.Buffer = BufferManager.GetBuffer(BufferSize, False)
                    End If
                    If BytesRemaining > BufferSize - HeaderBytes Then BytesRemaining = BufferSize - HeaderBytes
                    ' Stamped before each read, so LastJobReference reflects ongoing work on the
                    ' job.
                    JobState.LastJobReference = DateTime.UtcNow
                    ' A cancel found here jumps to ExitFunction with the result still False. The
                    ' unread ReadBuffer stays on the need.
                    If CancelAction Then
                        GoTo ExitFunction
                    End If
                    ' The read results are taken from the ReadBuffer's DataInBuffer and BlockType
                    ' arguments. On failure the destination is sent the exception and the need is
                    ' abandoned, as for a failed seek, after the buffer goes back to
                    ' BufferManager.
                    If Not m_CopyDeltaSource.ReadBlock(CurrentNeed.ReadBuffer.Buffer, 0,
                                                       BytesRemaining, CurrentNeed.ReadBuffer.DataInBuffer,
                                                       Nothing, CurrentNeed.ReadBuffer.BlockType) Then
                        Dim SendRequest As New FileTaskRequest(0)
                        With SendRequest
                            .FileAction = FileTaskRequest.ActionRequests.RcrdDeltaRcvFlush
                            .Buffer = Nothing
                            .FileBuffers = Nothing
                            .ex = m_CopyDeltaSource.LastMELRADEXException
                            .DeltaRequest = DeltaRequest
                            .ComServiceAccessName = DeltaRequestState.DestServiceAccessName
                            .ComServerName = DeltaRequestState.DestComServerName
                            .ServiceItem = Nothing
                            .SourceId = Guid.Empty
                            If .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                                .SourceId = m_ParentSourceId
                                .ServiceItem = m_ParentSourceAgent
                            End If
                            .DestinationFileTaskId = DeltaRequestState.DestTaskId
                            .ParentRequestId = m_TaskRequest.ParentRequestId 'So new jobs created get grouped with original job
                            If .ParentRequestId = Guid.Empty Then
                                .ParentRequestId = m_TaskRequest.RequestId '--//  Else in old scheme, if no parent request id, use request id for this request
                            End If
                            .JobDisplayId = m_TaskRequest.JobDisplayId
                            .JobId = m_TaskRequest.JobId
                        End With
                        'Only need to restart stream source fileheaders in loglist helper
                        FileIOService.cFileIOService.SendRequestToRemotes(SendRequest, Nothing,
                                                                          m_ParentSourceId, m_ParentSourceAgent, False)
                        BufferManager.ReleaseBuffer(CurrentNeed.ReadBuffer.Buffer)
                        CurrentNeed.ReadBuffer = Nothing
                        CurrentNeed.BytesRemaining = 0
                    Else
                        ' Accounting for returning the filetask requested header bytes
                        With CurrentNeed

                            ' Header bytes count only when the read started at the stream
                            ' beginning.
                            .ReadBuffer.HeaderBytesInBuffer = 0
                            If RepositionedToBegining Then .ReadBuffer.HeaderBytesInBuffer = m_CopyDeltaSource.HeaderBytesInLastBuffer
                            ' Only payload bytes advance the need. For example, a DataInBuffer of
                            ' 1,020 with 20 header bytes lowers BytesRemaining and raises
                            ' FileOffset by 1,000.
                            .BytesRemaining -= (CurrentNeed.ReadBuffer.DataInBuffer - CurrentNeed.ReadBuffer.HeaderBytesInBuffer)
                            .FileOffset += (.ReadBuffer.DataInBuffer - .ReadBuffer.HeaderBytesInBuffer)
                            ' Setting BufferOffset to DataInBuffer marks the buffer as filled,
                            ' which the BufferOffset check above relies on.
                            .ReadBuffer.BufferOffset = .ReadBuffer.DataInBuffer
                        End With
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("After Read BytesRemaining={0:n0}",
                                                                            CurrentNeed.BytesRemaining), True, True)
                        ' With compression on, the compressor and its output buffer are created
                        ' lazily and kept on the need until the need is finished.
                        If Me.m_TaskRequest.AgentCompressLevel <> 0 Then
                            If CurrentNeed.CompressClass Is Nothing Then
                                CurrentNeed.CompressClass = New MELRADEXCompress
                                CurrentNeed.CompressClass.Initialize(Ionic.Zlib.CompressionMode.Compress)
                            End If
                            If CurrentNeed.CompressedBuffer Is Nothing Then
                                ' LogicalBytesInCompressedBlock sums the counts returned by
                                ' DeflateBuffer for the current output buffer. It later becomes
                                ' the block's BytesProcessed and advances NextOutputOffset, so it
                                ' restarts at zero with each new output buffer.
                                DeltaRequestState.LogicalBytesInCompressedBlock = 0
                                CurrentNeed.CompressedBuffer = New FileBuffer
                                CurrentNeed.CompressedBuffer.Buffer = BufferManager.GetBuffer(Me.DataBlockSize, True)
                                ' The header count is copied so that advancing NextOutputOffset at
                                ' emission can exclude those bytes.
                                If RepositionedToBegining Then CurrentNeed.CompressedBuffer.HeaderBytesInBuffer =
                                    CurrentNeed.ReadBuffer.HeaderBytesInBuffer
                                CurrentNeed.CompressClass.SetOutputBuffer(CurrentNeed.CompressedBuffer.Buffer, 0)
                                ' The block records the output offset at which its data begins.
                                CurrentNeed.CompressedBuffer.BlockOffset = DeltaRequestState.NextOutputOffset
                            End If

                            ' The whole read buffer, header bytes included, becomes the deflate
                            ' input.
                            CurrentNeed.CompressClass.SetInputBuffer(CurrentNeed.ReadBuffer.Buffer, 0, CurrentNeed.ReadBuffer.DataInBuffer)
                            ' The BlockType flags of every read fed into this output buffer are
                            ' ORed together with EndOfCompressedDeltaBlock.
                            CurrentNeed.CompressedBuffer.BlockType = CurrentNeed.CompressedBuffer.BlockType Or
                             CurrentNeed.ReadBuffer.BlockType Or EndOfCompressedDeltaBlock
                        End If
                    End If
                End If
            End If


            If Not CurrentNeed.ReadBuffer Is Nothing Then
                Dim InputBufferComplete As Boolean = False
                Dim BlockTypeFlags As FileBuffer.sectDescFlags = 0
                ' Each pass emits at most one block. With compression, a full output buffer is
                ' emitted and the loop continues on the same input until it is consumed. Without
                ' compression, the read buffer is emitted as is in a single pass.
                Do
                    If m_TaskRequest.AgentCompressLevel <> 0 Then
                        'compress the buffer
                        Dim OutOfOutputBuffer As Boolean = False
                        ' FinishDeflate is True when this read held the last bytes of the need, so
                        ' DeflateBuffer is told to complete the stream.
                        Dim FinishDeflate = CurrentNeed.BytesRemaining = 0

                        ' Reached when the previous pass emitted a full output buffer and input
                        ' still remains.
                        If CurrentNeed.CompressedBuffer Is Nothing Then
                            DeltaRequestState.LogicalBytesInCompressedBlock = 0
                            CurrentNeed.CompressedBuffer = New FileBuffer
                            CurrentNeed.CompressedBuffer.Buffer = BufferManager.GetBuffer(Me.DataBlockSize, True)
                            CurrentNeed.CompressClass.SetOutputBuffer(CurrentNeed.CompressedBuffer.Buffer, 0)
                            CurrentNeed.CompressedBuffer.BlockOffset = DeltaRequestState.NextOutputOffset
                            ' Crucial thing to remember is to carryover Flags between CONTIGUOUS compressed buffers, otherwise this
                            ' gets lost on the receive of segmented file without the intermediary kick start of the JobHelper.
                            CurrentNeed.CompressedBuffer.BlockType = CurrentNeed.CompressedBuffer.BlockType Or BlockTypeFlags Or FileBuffer.sectDescFlags.EndOfCompressedDeltaBlock
                            ' Cleared after use, so saved header flags go to the next output
                            ' buffer only.
                            BlockTypeFlags = 0
                        End If

                        'Compress if needed
                        DeltaRequestState.LogicalBytesInCompressedBlock +=
                         CurrentNeed.CompressClass.DeflateBuffer(FinishDeflate, InputBufferComplete,
                                                                CurrentNeed.CompressedBuffer.DataInBuffer,
                                                                OutOfOutputBuffer)

                        ' The message is formatted only when logging is active, which avoids the
                        ' String.Format cost on every pass.
                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive() Then  'Then format the message if the loglist is active
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DeflateBuffer: InputBufferCompete={0}, OutputBufferFull={1}, OutputDataLength={2:n0}" &
                                                                                Environment.NewLine & "FinishDeflate={3}, LogicalBytesInCompressedBlock={4:n0}",
                                                                                InputBufferComplete, OutOfOutputBuffer,
                                                                                CurrentNeed.CompressedBuffer.DataInBuffer,
                                                                                FinishDeflate, DeltaRequestState.LogicalBytesInCompressedBlock),
                                                                 True, True)
                        End If
                        ' The full output buffer is emitted. NextOutputOffset advances by the
                        ' logical bytes minus header bytes, so 40,000 logical bytes with 20 header
                        ' bytes move it by 39,980.
                        If OutOfOutputBuffer Then
                            'Ouput buffer to requested length or end of file
                            DestDeltaBufferGen = CurrentNeed.CompressedBuffer
                            DestDeltaBufferGen.BytesProcessed = DeltaRequestState.LogicalBytesInCompressedBlock
                            DeltaRequestState.NextOutputOffset += (DeltaRequestState.LogicalBytesInCompressedBlock - CurrentNeed.CompressedBuffer.HeaderBytesInBuffer)
                            CurrentNeed.CompressedBuffer = Nothing
                            If Not InputBufferComplete Then
                                'Remember the relevant file header info for the remaining uncompressed bytes in the input buffer,
                                'then clear the remainder of the Flags on the output buffer (the EndOfCompressedDeltaBlock 
                                'should be the only thing possibly still left there), otherwise the receive side EndOfFile flags
                                'will be realready set in the output buffer and when the batch has completed, the FileHandle closure
                                'logic will have been preempted when the softlink is recreated.
                                CurrentNeed.ReadBuffer.BlockType = CurrentNeed.ReadBuffer.BlockType And Not DeflatePartialRead
                                ' The saved FileHeaderBlockTypes flags are ORed into the output
                                ' buffer that is created on the next pass.
                                BlockTypeFlags = DestDeltaBufferGen.BlockType And FileHeaderBlockTypes
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SavedBlockTypeFlags = {0}",
                                                                                    BlockTypeFlags), True, True)
                                DestDeltaBufferGen.BlockType = DestDeltaBufferGen.BlockType And Not FileHeaderBlockTypes
                            End If
                        End If
                        ' Once the input is consumed, the read buffer is released, and the next
                        ' call reads a fresh one.
                        If InputBufferComplete Then
                            With CurrentNeed
                                BufferManager.ReleaseBuffer(.ReadBuffer.Buffer)
                                .ReadBuffer = Nothing
                                ' At the end of the need, an output buffer that is not yet full is
                                ' emitted now, and whichever block is being emitted gets
                                ' EndOfInputFileDeltaBlock. Without FinishDeflate, such a buffer
                                ' stays on the need and collects the next read's output.
                                If FinishDeflate Then
                                    If Not OutOfOutputBuffer Then
                                        'Ouput buffer to requested length or end of file
                                        'Clean up compression buffer and flag as end of file
                                        DestDeltaBufferGen = CurrentNeed.CompressedBuffer
                                        DestDeltaBufferGen.BytesProcessed = DeltaRequestState.LogicalBytesInCompressedBlock
                                        CurrentNeed.CompressedBuffer = Nothing
                                        DeltaRequestState.NextOutputOffset += DeltaRequestState.LogicalBytesInCompressedBlock
                                        ' Set so the check below discards the compressor after
                                        ' this final block.
                                        OutOfOutputBuffer = True
                                    End If
                                    DestDeltaBufferGen.BlockType = DestDeltaBufferGen.BlockType Or
                                     EndOfInputFileDeltaBlock
                                End If
                            End With
                        End If
                        ' The compressor is dropped only after the need's final block is emitted.
                        ' The next need then gets a new deflate stream from the lazy creation
                        ' above.
                        If FinishDeflate Then
                            If InputBufferComplete AndAlso OutOfOutputBuffer Then
                                CurrentNeed.CompressClass = Nothing
                            End If
                        End If
                    Else  'Not compressing
                        ' Reset for local sites, it's done in JobHelper for non-local destinations
                        DestDeltaBufferGen = CurrentNeed.ReadBuffer
                        CurrentNeed.ReadBuffer = Nothing
                        InputBufferComplete = True
                        If CurrentNeed.BytesRemaining = 0 Then
                            DestDeltaBufferGen.BlockType = DestDeltaBufferGen.BlockType Or EndOfInputFileDeltaBlock
                        End If
                    End If


                    If DestDeltaBufferGen IsNot Nothing Then
                        ' Sequence numbers count the blocks of a batch starting from 1.
                        DeltaRequestState.LastDeltaBlockSeq += 1
                        DestDeltaBufferGen.SequenceNumber = DeltaRequestState.LastDeltaBlockSeq
                        ' Blocks with much unused space are copied into a smaller buffer. For
                        ' example, 1,000 data bytes in a 65,536-byte buffer are copied into a
                        ' buffer requested at 1,000 bytes whenever m_MinDataBlksize is below
                        ' 64,536.
                        If DestDeltaBufferGen.Buffer IsNot Nothing AndAlso
                         DestDeltaBufferGen.DataInBuffer < (DestDeltaBufferGen.Buffer.Length - m_MinDataBlksize) Then
                            'Copy the small buffer into a more optimally sized one
                            Dim OptDestDeltaBuffer As FileBuffer = DestDeltaBufferGen.Clone
                            ' An empty block still gets a small non-Nothing array, so later code
                            ' can read its Buffer.
                            If DestDeltaBufferGen.DataInBuffer = 0 Then
                                OptDestDeltaBuffer.Buffer = New Byte(3) {}
                            Else
                                OptDestDeltaBuffer.Buffer = BufferManager.GetBuffer(DestDeltaBufferGen.DataInBuffer, False)
                                Array.Copy(DestDeltaBufferGen.Buffer, 0, OptDestDeltaBuffer.Buffer, 0,
                                           DestDeltaBufferGen.DataInBuffer)
                            End If
                            DestDeltaBufferGen = OptDestDeltaBuffer
                        End If

                        ' The last block of the last need in the batch closes the batch. The
                        ' sequence counter is reset so the next batch starts again at 1.
                        If InputBufferComplete AndAlso LastNeedInBatch AndAlso CurrentNeed.BytesRemaining = 0 Then
                            DestDeltaBufferGen.BlockType = DestDeltaBufferGen.BlockType Or EndOfBatchBlock
                            DeltaRequestState.LastDeltaBlockSeq = 0
                        End If

                        ' ReturnDeltaBlock may queue the block. The local reference is cleared so
                        ' a later pass does not hand over the same block again.
                        ReturnDeltaBlock(DestDeltaBufferGen, DeltaRequestState)
                        DestDeltaBufferGen = Nothing
                    End If
                Loop Until InputBufferComplete

            End If

            ' Passing Nothing forces any queued multi-buffer request out when the batch ends.
            If CurrentNeed.BytesRemaining = 0 Then
                If LastNeedInBatch Then
                    If DeltaRequestState.DeltaFileRequest IsNot Nothing Then
                        ReturnDeltaBlock(Nothing, DeltaRequestState)
                    End If
                End If
            End If
            ReturnDeltaFileData = True

ExitFunction:
        Catch ex As Exception
            ' The error is attached and CancelAction is set. The result stays False because it is
            ' assigned True only on the normal path.
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Me.CancelAction = True
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iStkLvl)
        End Try
    End Function
    ''' <summary>
    ''' Counts every block passed in. Each m_BlocksBeforeAck-th block that does not close a batch is
    ''' flagged EndOfJournalBlock, and the state is set to WaitingForBufferReply; for example, with
    ''' m_BlocksBeforeAck at 8, the 8th, 16th and 24th blocks are flagged. All other blocks have the
    ''' flag cleared. m_BlocksBeforeAck must be nonzero, because Mod by zero throws.
    ''' </summary>
    Private Sub RequestDeltaBufferReply(ByVal DeltaReqState As DeltaRequestState, ByVal DeltaBuffer As FileBuffer)

        With DeltaReqState
            .BufferSentCount += 1
            If (DeltaReqState.BufferSentCount Mod m_BlocksBeforeAck) = 0 AndAlso (DeltaBuffer.BlockType And EndOfBatchBlock) = 0 Then
                Dim iStkLvl As Integer
                Try
                    iStkLvl = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".RequestDeltaBufferReply", -2)
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Sending reply request for delta buffer.  SequenceNumber={0}, RecursionLevel={1}, BufferSentCount={2}", DeltaBuffer.SequenceNumber, DeltaReqState.DeltaRequestNowProcessing.SignatureLevel, DeltaReqState.BufferSentCount), True, True)
                    End If
                    DeltaBuffer.BlockType = DeltaBuffer.BlockType Or EndOfJournalBlock
                    Dim PauseState As PauseResumeState = Nothing
                    ' The entry is created on the first reply request to a destination, with a
                    ' far-past LastPauseResumeTime and LastRequestWasPause False.
                    If Not m_BackgroundDestWriterPauseRequesters.TryGetValue(DeltaReqState.DestComServerName.ToUpperInvariant, PauseState) Then
                        PauseState = New PauseResumeState
                        With PauseState
                            .DestMachineName = DeltaReqState.DestComServerName.ToUpperInvariant
                            .LastPauseResumeTime = #1/1/1900#
                            .LastRequestWasPause = False
                            .IsDeltaStateObject = True
                            m_BackgroundDestWriterPauseRequesters.Add(PauseState.DestMachineName, PauseState)
                        End With
                    End If
                    ' Also marks an entry that existed before this call.
                    PauseState.IsDeltaStateObject = True
                    DeltaReqState.WaitingForBufferReply = True
                    With PauseState
                        ' ReplyRequestTime records when the latest reply was requested from this
                        ' destination.
                        .ReplyRequestTime = Date.UtcNow
                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(.ToString, True, True)
                        End If
                    End With
                Catch ex As Exception
                    MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
                    ' Rethrown after attaching, so ReturnDeltaBlock rethrows in turn, and
                    ' ReturnDeltaFileData's handler turns it into CancelAction.
                    Throw
                Finally
                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iStkLvl)
                End Try
            Else
                ' Reset the flag so it can be filtered before journaling this buffer
                DeltaBuffer.BlockType = DeltaBuffer.BlockType And Not EndOfJournalBlock
            End If
        End With
    End Sub

    ''' <summary>
    ''' Delivers one block toward the destination task, or, with Buffer Nothing, flushes the queued
    ''' request. A request aimed at this task goes through EnqueInterTaskRequest, and any other
    ''' request goes through SendRequestToRemotes.
    ''' </summary>
    Friend Sub ReturnDeltaBlock(ByVal Buffer As FileBuffer, ByVal DeltaReqState As DeltaRequestState)
        Dim iStkLvl As Integer
        Dim BufferSize As Integer
        Try
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
            iStkLvl = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".ReturnDeltaBlock", -2)

            ' There is neither a block to send nor a queued request to flush.
            If Buffer Is Nothing AndAlso DeltaReqState.DeltaFileRequest Is Nothing Then
                Exit Sub
            End If

            ' A queued request exists only in multi-buffer mode, because single-buffer mode clears
            ' DeltaFileRequest right after sending.
            If DeltaReqState.DeltaFileRequest IsNot Nothing Then
                'If this new buffer, plus the previously queued buffers are more than a full buffer in size ......
                ' ..... then flush the pending buffer(s) first, else add this one to the list to be sent.
                If Buffer IsNot Nothing Then
                    For Each QueueDestBuffer As FileBuffer In DeltaReqState.DeltaFileRequest.FileBuffers
                        ' The size estimate is 256 bytes per FileBuffer plus each buffer's length.
                        ' For example, two queued 20,000-byte buffers and an incoming 30,000-byte
                        ' one total 70,768, which is above a 65,536 DataBlockSize. The queue is
                        ' sent first, and the incoming buffer starts a new request.
                        BufferSize += 256 'FileBuffer size, est.
                        If QueueDestBuffer.Buffer IsNot Nothing Then
                            BufferSize += QueueDestBuffer.Buffer.Length 'Buffer
                        End If
                    Next
                    BufferSize += 256 'To account for the incoming buffer
                    If Buffer.Buffer IsNot Nothing Then
                        BufferSize += Buffer.Buffer.Length 'Incoming buffer size
                    End If
                End If
                If Buffer Is Nothing OrElse BufferSize > Me.DataBlockSize Then
                    'Incoming buffer is big enough or NULL, flush waiting buffer(s)
                    If Buffer IsNot Nothing Then
                        ' Only a size-triggered flush asks RequestDeltaBufferReply about a reply,
                        ' judged on the first queued buffer. A flush made with Nothing does not
                        ' count toward BufferSentCount.
                        RequestDeltaBufferReply(DeltaReqState, DeltaReqState.DeltaFileRequest.FileBuffers(0))
                    Else
                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive() Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Flushing queued delta reply. ", True, True)
                        End If
                    End If
                    ' The destination is this task itself, so the request stays in process instead
                    ' of being sent to remotes.
                    If DeltaReqState.DeltaFileRequest.DestinationFileTaskId = Me.TaskId Then
                        Me.EnqueInterTaskRequest(DeltaReqState.DeltaFileRequest)
                    Else
                        FileIOService.cFileIOService.SendRequestToRemotes(DeltaReqState.DeltaFileRequest,
                                                                          Nothing, m_ParentSourceId, m_ParentSourceAgent,
                                                                          False)
                    End If
                    ' Cleared so that a new request is built for the incoming buffer below.
                    DeltaReqState.DeltaFileRequest = Nothing
                End If
            End If

            If Buffer Is Nothing Then Exit Sub
            ' Data stays at the start of the buffer, so the receiver reads it from offset zero.
            Buffer.BufferOffset = 0  'Note data stays at beginning of buffer

            ' A new request names this task as origin and copies the job identifiers. Blocks that
            ' are sent separately can then be grouped with the same job.
            If DeltaReqState.DeltaFileRequest Is Nothing Then
                'Allocate a new dest delta buffer request
                DeltaReqState.DeltaFileRequest = New FileTaskRequest(0)
                With DeltaReqState.DeltaFileRequest
                    .FileAction = FileTaskRequest.ActionRequests.RcrdDeltaRcvFlush
                    .DestinationFileTaskId = DeltaReqState.DestTaskId
                    .ComServiceAccessName = DeltaReqState.DestServiceAccessName
                    .ComServerName = DeltaReqState.DestComServerName
                    .ServiceItem = Nothing
                    .SourceId = Guid.Empty
                    If .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                        .SourceId = m_ParentSourceId
                        .ServiceItem = m_ParentSourceAgent
                    End If
                    .OriginFileTaskId = Me.TaskId
                    .ParentRequestId = m_TaskRequest.ParentRequestId 'So new jobs created get grouped with original job
                    If .ParentRequestId = Guid.Empty Then
                        .ParentRequestId = m_TaskRequest.RequestId '--// Else in old scheme, if no parent request id, use request id for this request
                    End If
                    .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
                    .OriginComServerName = m_TaskRequest.ComServerName
                    .JobDisplayId = m_TaskRequest.JobDisplayId
                    .JobId = m_TaskRequest.JobId
                End With
            End If

            'We need to send a sequential mulitple buffer partially processed
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Enqueuing buffer sequence number={0} for {1}, RequestId={2}", Buffer.SequenceNumber, DeltaReqState.DestComServerName, DeltaReqState.DeltaFileRequest.RequestId), True, True)
            End If

            ' In multi-buffer mode, queued buffers have EndOfJournalBlock cleared. A reply is
            ' decided only when the queue is sent because of its size.
            If m_CanSendMultipleDeltaBuffers Then
                'Add the buffer to the request buffer list
                If DeltaReqState.DeltaFileRequest.FileBuffers Is Nothing Then
                    DeltaReqState.DeltaFileRequest.FileBuffers = New List(Of FileBuffer)
                End If
                Buffer.BlockType = Buffer.BlockType And Not EndOfJournalBlock
                DeltaReqState.DeltaFileRequest.FileBuffers.Add(Buffer)
            Else
                ' In single-buffer mode the reply decision is made per block, before the block is
                ' attached and sent.
                RequestDeltaBufferReply(DeltaReqState, Buffer)
                DeltaReqState.DeltaFileRequest.Buffer = Buffer
                If DeltaReqState.DestTaskId = Me.TaskId Then
                    'Put message to self
                    Me.EnqueInterTaskRequest(DeltaReqState.DeltaFileRequest)
                Else
                    'Send message to destination remote
                    FileIOService.cFileIOService.SendRequestToRemotes(DeltaReqState.DeltaFileRequest,
                                                                      Nothing, m_ParentSourceId,
                                                                      m_ParentSourceAgent, False)
                End If
                ' Cleared so the next block gets a fresh request.
                DeltaReqState.DeltaFileRequest = Nothing
            End If
        Catch ex As Exception
            ' The error is attached to the message manager and rethrown to ReturnDeltaFileData,
            ' whose handler sets CancelAction.
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iStkLvl)
        End Try
    End Sub

End Class
