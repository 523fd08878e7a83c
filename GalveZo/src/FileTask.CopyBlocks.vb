' Reads a source file in buffer-sized pieces and sends them to every copy destination, optionally
' encrypting each buffer with a symmetric key and deflating it on the way. CopyFileBlocks first
' positions the source, then runs a cycle. It fills one buffer without crossing a stream boundary,
' waits for the destinations to finish the previous send, and tags end-of-stream and end-of-change
' flags. It then encrypts the data and either splits or compresses it into send buffers, which are
' numbered through the caller's BufferSequence and passed to WriteToDestinations. Because the next
' read happens before that wait, reading overlaps the destinations' writes, and failing
' destinations are split off until none remain.
Imports System.IO
Imports System.Threading
Imports ZendaTec
Imports DorleTra
Imports DorleTra.BufferManager
Imports DorleTra.MELRADEXCommon
Imports MELRADEXLicenseLib4.MELRADEXCrypto

Partial Friend Class FileTask
  Implements IDisposable

  ''' <summary>
  ''' Created on the first copy that encrypts and reused by later calls; CopyFileBlocks reassigns
  ''' its key on every call that encrypts.
  ''' </summary>
  Private m_SymCrypto As Symmetric
  '#######   THIS IS THE LOCK CONTROLLING ANY CHANGES TO destination request, copy local/remote stuff   ######
  Private m_LockCopyDests As Mutex
  ''' <summary>
  ''' CopyFileBlocks bumps the ActivityCounter of its DeltaRequest at each step of every read and
  ''' send loop, when both are set.
  ''' </summary>
  Private m_DeltaProgress As FileTaskRequest                'The instance of the main thread delta request for the purpose of delta progress
  Private m_DeltaProgressLock As Object                     'A common lock shared with all instances of the same delta request in all destinations, threads

#Region "File Read/Write"
#Region "Asymetrical Copy"

  ''' <summary>
  ''' Returns True only when the requested range (LengthToCopy bytes from FileOffset, or to EOF when
  ''' LengthToCopy is 0) was read, sent and acknowledged. BufferSequence is ByRef so the caller's
  ''' numbering continues across calls. Every failure path returns False after marking the source
  ''' path, the task or the destinations.
  ''' </summary>
  Private Function CopyFileBlocks(
                           ByVal SourceFileIO As FileIOItem,
                           ByRef BufferSequence As Integer,
                           Optional ByVal FileOffset As Long = 0,
                           Optional ByVal LengthToCopy As Long = 0,
                           Optional ByVal ForceEOFOnCompletion As Boolean = False,
                           Optional ByVal StopAtEndOfStream As Boolean = False,
                           Optional ByVal SourceFileIOIsDeltaSeed As Boolean = False
                           ) As Boolean
    ' Static, so its value survives between calls on this instance; it is zeroed when a new
    ' compression send buffer is made and otherwise sums DeflateBuffer's return values.
    Static bytesWritten As Long

    Const RoutineName As String = "CopyFileBlocks"

    ' Stays False on every early Exit Function and in the Catch path; only the line after the
    ' final wait sets True.
    CopyFileBlocks = False
    Dim RoutineHandle As Integer
    Dim RemainingFileData As Long
    Dim TotalRemainingCopyLength As Long
    Dim TotalBytesRead As Long
    Dim TotalBytesWritten As Long
    Dim ReadToEOF As Boolean
    Dim fsb As FileBuffer = Nothing
    Dim encfsb As FileBuffer = Nothing
    Dim destfsb As FileBuffer = Nothing
    Dim Compressor As MELRADEXCompress = Nothing
    Dim sendfsb As FileBuffer = Nothing
    Dim bytesToRead As Integer
    Dim CompressOutputBuffer As FileBuffer = Nothing

    Try
      RoutineHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName, LogLevels.DataFlow)
      ' Expected data size is the larger of the next stream (with its header) and the current
      ' stream; FTP sources use the whole file size instead.
      RemainingFileData = SourceFileIO.NextStreamLength + SourceFileIO.NextStreamHeaderLength
      If SourceFileIO.CurrentStreamSize > RemainingFileData Then RemainingFileData = SourceFileIO.CurrentStreamSize

      If SourceFileIO.IsFtp Then
        RemainingFileData = SourceFileIO.SourceTotalFileSize
      End If

      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("BufferSequence={0:n0}, FileOffset={1:n0}, LengthToCopy={2}, ForceEOFOnCompletion={3}" + Environment.NewLine +
                                             "StopAtEndOfStream={4}, SourceFileIOIsDeltaSeed={5}, TotalStreamSize={6:n0}",
                                             BufferSequence, FileOffset, If(LengthToCopy = 0, "To EOF", LengthToCopy.ToString("n0")), ForceEOFOnCompletion,
                                             StopAtEndOfStream, SourceFileIOIsDeltaSeed, RemainingFileData), True)
      End If

      ' FTP sources are never repositioned; other sources seek only when the requested offset
      ' differs from where the file already is.
      If Not SourceFileIO.IsFtp AndAlso FileOffset <> SourceFileIO.CurrentFilePosition Then
        'Set position to the file offset requested
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Requesting to reposition from {0:n0} to {1:n0}", SourceFileIO.CurrentFilePosition, FileOffset), True)
        End If
        Dim newOffset As Long = FileOffset, origin As SeekOrigin = SeekOrigin.Begin
        ' Backup reads seek relative to the current position. When the target lies before the
        ' current stream position, the current stream is reopened and the full FileOffset is then
        ' sought from there. Otherwise only the gap is sought, e.g. FileOffset 1,000 with
        ' CurrentStreamPosition 400 seeks 600 forward.
        If SourceFileIO.UsingBackupRead Then
          Dim bs = DirectCast(SourceFileIO.FileStream, MELRADEXBackupStream)
          If newOffset < SourceFileIO.CurrentStreamPosition Then
            bs.RepositionToStream(bs.StreamId, bs.StreamName, SourceFileIOIsDeltaSeed)
          Else
            newOffset -= SourceFileIO.CurrentStreamPosition
          End If
          origin = SeekOrigin.Current
        End If
        If Not SourceFileIO.SetFilePosition(newOffset, origin) Then
          ' A seek failure invalidates the source path when one exists. Without a source path, it
          ' raises a task exception and fails all busy paths.
          If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx) IsNot Nothing Then
            cMELRADEX.MELRADEX_ErrAttach(, , True, , 1)
            InvalidateFileCopy(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx), String.Format("Error repositioning source file.  ErrorCode={0}", SourceFileIO.LastError), SourceFileIO.LastMELRADEXException)
          Else
            'During open we are past the point of positioning to the delta signature.  No need to mark file invalid here
            CreateTaskException(New MELRADEXException(cMELRADEX, , , String.Format("Error repositioning source file.  ErrorCode={0}", SourceFileIO.LastError)))
            MarkAllBusyPathsAction(ActionPath.ActionResults.Failed)
          End If
          Exit Function
        End If
      End If

      ' A LengthToCopy of 0 means copy to EOF. Otherwise TotalRemainingCopyLength counts down to 0
      ' as data is read.
      ReadToEOF = (LengthToCopy = 0)
      TotalRemainingCopyLength = LengthToCopy

      If m_TaskRequest.AgentCompressLevel <> CompressLevel.None Then
        Compressor = New MELRADEXCompress
        Compressor.Initialize(Ionic.Zlib.CompressionMode.Compress)
      End If

      ' EFS sources always use DataBlockSize. Data that fits in one block gets a buffer of exactly
      ' that size, with at least 4 bytes, so 2 bytes gets 4 and 10,000 gets 10,000. Larger data
      ' gets at least 262,144 bytes, or DataBlockSize when that is bigger.
      fsb = New FileBuffer
      If SourceFileIO.IsEFS Then
        fsb.Buffer = GetBuffer(DataBlockSize)
      ElseIf RemainingFileData <= DataBlockSize Then
        If RemainingFileData < 4 Then
          fsb.Buffer = GetBuffer(4)
        Else
          fsb.Buffer = GetBuffer(CInt(RemainingFileData))
        End If
      Else
        If DataBlockSize < 262144 Then
          fsb.Buffer = GetBuffer(262144)
        Else
          fsb.Buffer = GetBuffer(DataBlockSize)
        End If
      End If
      ' fsb and encfsb are the same object unless encryption is active; later code and the Finally
      ' block test for this to avoid encrypting or releasing twice.
      encfsb = fsb

      ' Encryption needs a non-empty SymKey and a clear NoDataBlockEncrypt flag.
      If Len(m_TaskRequest.SymKey) > 0 AndAlso (m_TaskRequest.Flags And FileJobFlags.NoDataBlockEncrypt) = 0 Then
        encfsb = New FileBuffer()
        If m_SymCrypto Is Nothing Then
          m_SymCrypto = New MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric(m_TaskRequest.SymKeyType, True)
        End If
        m_SymCrypto.Key = cFileIOService.GetSymKey(m_TaskRequest.SymKey)
      End If

      ' Each pass of this loop fills fsb once, sends its contents and exits when the requested
      ' range, EOF or (with StopAtEndOfStream) the stream end is reached.
      While 1
        If CancelAction Then Exit Function
        ' Incremented under the shared lock so increments from other threads on the same delta
        ' request are not lost.
        SyncLock m_DeltaProgressLock
          If Not m_DeltaProgress Is Nothing AndAlso Not m_DeltaProgress.DeltaRequest Is Nothing Then
            m_DeltaProgress.DeltaRequest.ActivityCounter += 1
          End If
        End SyncLock

        ' Destinations drop out through SplitCopyRequest; with none left the copy is cancelled and
        ' returns False.
        If NumberOfCopyDestinations = 0 Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("All destinations have been marked invalid.  Copy aborted.")
          CancelActions()
          Exit Function
        End If

        'Read a whole file or buffer into the memory stream
        bytesToRead = fsb.Buffer.Length
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CurrentStreamPosition={0:n0}, EndOfStream={1}, CurrentStreamSize={2:n0}, UsingBackupRead={3}",
                                               SourceFileIO.CurrentFilePosition, SourceFileIO.EndOfStream, SourceFileIO.CurrentStreamSize, SourceFileIO.UsingBackupRead))
        End If
        ' Caps a non-EFS read so one buffer never crosses a stream boundary. At a stream end, or
        ' at position 0 of a backup read, the cap is the expected data size. Otherwise it is what
        ' is left of the current stream, e.g. size 1,000,000 at position 900,000 caps a 262,144
        ' buffer at 100,000.
        If Not SourceFileIO.IsEFS Then
          If SourceFileIO.EndOfStream OrElse (SourceFileIO.UsingBackupRead AndAlso SourceFileIO.CurrentFilePosition = 0) Then
            'If we aren't on a stream boundary yet, just read to big of the end of file.
            If bytesToRead > RemainingFileData Then bytesToRead = CInt(RemainingFileData)
          ElseIf Not SourceFileIO.IsFtp AndAlso bytesToRead > (SourceFileIO.CurrentStreamSize - SourceFileIO.CurrentStreamPosition) Then
            bytesToRead = CInt(SourceFileIO.CurrentStreamSize - SourceFileIO.CurrentStreamPosition)
          End If
        End If

        fsb.BlockType = 0
        ' BlockOffset records where this buffer starts in the source file; the encrypted and send
        ' buffers derive their offsets from it.
        fsb.BlockOffset = SourceFileIO.CurrentFilePosition
        fsb.BufferOffset = 0
        fsb.BytesProcessed = 0
        fsb.DataInBuffer = 0
        Dim firstLoop As Boolean = True

        ' Repeats reads into the same buffer until it is full, the requested length is done, EOF
        ' is hit or a stream ends.
        While 1
          If CancelAction Then Exit Function
          SyncLock m_DeltaProgressLock
            If Not m_DeltaProgress Is Nothing AndAlso Not m_DeltaProgress.DeltaRequest Is Nothing Then
              m_DeltaProgress.DeltaRequest.ActivityCounter += 1
            End If
          End SyncLock

          ' Space left in the buffer, cut down to what remains of LengthToCopy when a length was
          ' given.
          Dim bytesToReadIntoBuffer = bytesToRead - fsb.BufferOffset
          If Not ReadToEOF AndAlso TotalRemainingCopyLength < bytesToReadIntoBuffer Then bytesToReadIntoBuffer = CInt(TotalRemainingCopyLength)
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("BytesToRead={0:n0}, MaxBytesToReadIntoBuffer={1:n0}, TotalBytesToRead={2:n0}, BufferOffset={3:n0}, ReadToEOF={4}",
            bytesToReadIntoBuffer, bytesToRead, TotalRemainingCopyLength, fsb.BufferOffset, ReadToEOF), True)

          ' The job timestamp is refreshed on both sides of PauseReads so it reflects the read
          ' itself rather than the start of the pause.
          JobState.LastJobReference = DateTime.UtcNow
          Call PauseReads()
          If CancelAction Then Exit Function
          JobState.LastJobReference = DateTime.UtcNow
          ' On failure, error -33 on a DFS-opened source marks the source path Ignored and the
          ' others Failed. Any other error invalidates the copy. Both cases then cancel and return
          ' False.
          If SourceFileIO.ReadBlock(fsb.Buffer, fsb.BufferOffset, bytesToReadIntoBuffer, fsb.BytesProcessed, fsb.BlockOffset, fsb.BlockType) = False Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
              cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Read failed.  LastError={0}, LastEx={1}", SourceFileIO.LastError, SourceFileIO.LastMELRADEXException))
            End If
            Dim ap As ActionPath = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
            If ap IsNot Nothing Then
              Dim Handled As Boolean = False
              If SourceFileIO.LastMELRADEXException IsNot Nothing Then        'This happens for a DFS FCS
                If SourceFileIO.LastMELRADEXException.ErrNumber = -33 AndAlso ap.SuperOpenParams IsNot Nothing AndAlso (ap.SuperOpenParams.Flags And FileOpenFlags.DFS) <> 0 Then
                  CreatePathEvent(ap, , , , SourceFileIO.LastMELRADEXException)
                  ap.ActionResult = ActionPath.ActionResults.Ignored
                  MarkAllBusyPathsAction(ActionPath.ActionResults.Failed)
                  Handled = True
                End If
              End If
              If Not Handled Then
                cMELRADEX.MELRADEX_ErrAttach(, , True, , SourceFileIO.LastError)
                InvalidateFileCopy(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx), "", SourceFileIO.LastMELRADEXException)
              End If
            Else
              CreateTaskException(New MELRADEXException(cMELRADEX, , , String.Format("Error reading file.  ErrorCode={0}", SourceFileIO.LastError)))
              MarkAllBusyPathsAction(ActionPath.ActionResults.Failed)
            End If
            CancelActions()
            Exit Function
          End If

          If CancelAction Then Exit Function

          ' Header bytes are taken from the first read of each buffer. A first read that returns
          ' nothing when data was asked for means a premature EOF. For FTP this applies only
          ' before any data has been read in this call.
          If firstLoop Then
            fsb.HeaderBytesInBuffer = SourceFileIO.HeaderBytesInLastBuffer
            If fsb.BytesProcessed = 0 AndAlso bytesToReadIntoBuffer <> 0 Then
              If (SourceFileIO.IsFtp AndAlso TotalBytesRead = 0) OrElse Not SourceFileIO.IsFtp Then
                cMELRADEX.MELRADEX_ErrAttach(, , True, , 1)
                InvalidateFileCopy(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx), "Reached EOF before reading required data.")
                Exit Function
              End If
            End If
          End If

          ' Header bytes are not counted against LengthToCopy, e.g. a 4,096-byte read holding 20
          ' header bytes lowers the remainder by 4,076.
          If Not ReadToEOF Then
            TotalRemainingCopyLength -= (fsb.BytesProcessed - fsb.HeaderBytesInBuffer)
          End If

          fsb.BufferOffset += fsb.BytesProcessed
          fsb.DataInBuffer += fsb.BytesProcessed
          TotalBytesRead += fsb.BytesProcessed

          ' Progress counts each byte once per destination, e.g. 65,536 bytes read with 3
          ' destinations adds 196,608.
          SyncLock FileIOService.FileCopyProgressLock
            If m_FileCopyStatus IsNot Nothing Then
              m_FileCopyStatus.BytesCopied += (fsb.BytesProcessed * NumberOfCopyDestinations)
              If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("TotalBytesRead={0:n0}, m_FileCopyStatus.BytesCopied={1:n0}, NumberOfCopyDestinations={2:n0}", TotalBytesRead, m_FileCopyStatus.BytesCopied, NumberOfCopyDestinations))
              End If
            End If
          End SyncLock

          If (Not ReadToEOF AndAlso TotalRemainingCopyLength = 0) OrElse (ReadToEOF AndAlso SourceFileIO.EOF) Then
            Exit While
          End If

          ' EOF with requested bytes still outstanding fails the copy rather than sending a short
          ' range.
          If SourceFileIO.EOF AndAlso Not ReadToEOF Then
            If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx) IsNot Nothing Then
              cMELRADEX.MELRADEX_ErrAttach(, , True, , 1)
              InvalidateFileCopy(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx), "Reached EOF before reading required data.")
            Else
              CreateTaskException(New MELRADEXException(cMELRADEX, , , "Reached EOF before reading required data."))
              MarkAllBusyPathsAction(ActionPath.ActionResults.Failed)
            End If

            Exit Function
          End If

          ' A stream end closes the buffer early and marks it as both the end of the stream and
          ' the end of the change, so the delta block numbering restarts for the next stream.
          If SourceFileIO.EndOfStream Then
            'We can perform the delta comparison at the end of the file
            fsb.BlockType = fsb.BlockType Or FileBuffer.sectDescFlags.EndOfStream Or FileBuffer.sectDescFlags.EndOfChange
            ResetDeltaBlockNumbers()
            Exit While
          End If

          firstLoop = False
          If fsb.BufferOffset >= bytesToRead Then Exit While
        End While

        'Cycle through destinations and check result
        If destfsb IsNot Nothing Then
          If Not WaitForDestWrites(destfsb) Then
            If CancelAction Then Exit Function
            SplitCopyRequest(m_SplitForStreams)
            If NumberOfCopyDestinations = 0 Then Exit Function
          End If
          destfsb = Nothing
          If Compressor IsNot Nothing Then Compressor.SetOutputBuffer(sendfsb.Buffer, 0)
        End If

        SyncLock m_DeltaProgressLock
          If Not m_DeltaProgress Is Nothing AndAlso Not m_DeltaProgress.DeltaRequest Is Nothing Then
            m_DeltaProgress.DeltaRequest.ActivityCounter += 1
          End If
        End SyncLock

        ' The final buffer of the copy is flagged as the end of both stream and change when
        ' reading to EOF, or when ForceEOFOnCompletion is set and the given length is finished.
        If (SourceFileIO.EOF AndAlso ReadToEOF) OrElse (Not ReadToEOF AndAlso ForceEOFOnCompletion AndAlso TotalRemainingCopyLength = 0) Then
          fsb.BlockType = fsb.BlockType Or FileBuffer.sectDescFlags.EndOfChange Or FileBuffer.sectDescFlags.EndOfStream
          ResetDeltaBlockNumbers()
        End If

        If Not ReadToEOF AndAlso TotalRemainingCopyLength = 0 Then
          fsb.BlockType = fsb.BlockType Or FileBuffer.sectDescFlags.EndOfStream
        End If

        Dim destSendComplete As Boolean = False
        Dim destEncryptComplete As Boolean = False
        ' Flags are snapshot before encryption and compression, because the send buffers start
        ' with these end flags cleared and add them back only once this buffer's data is fully
        ' sent.
        Dim sbIsDeltaEOS As Boolean = ((fsb.BlockType And FileBuffer.sectDescFlags.EndOfStream) <> 0)
        Dim sbIsDeltaEOC As Boolean = ((fsb.BlockType And FileBuffer.sectDescFlags.EndOfChange) <> 0)
        Dim sbIsEOB As Boolean = ((fsb.BlockType And FileBuffer.sectDescFlags.EndOfStream) <> 0)
        ' Cleared first so a buffer that is not encrypted this pass never carries a stale
        ' SourceEncrypted flag.
        encfsb.BlockType = encfsb.BlockType And Not FileBuffer.sectDescFlags.SourceEncrypted
        ' Encryption runs only for a separate encrypt buffer holding data; it copies fsb's block
        ' metadata so the encrypted block describes the same source range.
        If encfsb IsNot fsb AndAlso fsb.DataInBuffer > 0 Then
          'Encrypt into the encrypt block
          encfsb.BlockOffset = fsb.BlockOffset
          encfsb.BlockType = fsb.BlockType
          encfsb.BufferOffset = 0
          encfsb.BytesProcessed = fsb.BytesProcessed
          encfsb.DataInBuffer = fsb.DataInBuffer
          encfsb.HeaderBytesInBuffer = fsb.HeaderBytesInBuffer
          encfsb.SequenceNumber = fsb.SequenceNumber
          encfsb.SignatureRecursionLevel = fsb.SignatureRecursionLevel
          encfsb.StreamId = fsb.StreamId
          encfsb.StreamName = fsb.StreamName
          Dim fsbDataStart As Byte() = Nothing

          Dim Data As MELRADEXLicenseLib4.MELRADEXCrypto.Data
          ' A completely full buffer is encrypted in place; otherwise the filled part is copied
          ' into a temporary pooled buffer first, which is released after encryption.
          If fsb.Buffer.Length = fsb.DataInBuffer Then
            Data = New MELRADEXLicenseLib4.MELRADEXCrypto.Data(fsb.Buffer)
          Else
            fsbDataStart = GetBuffer(fsb.DataInBuffer - 1)
            Array.Copy(fsb.Buffer, 0, fsbDataStart, 0, fsb.DataInBuffer)
            Data = New MELRADEXLicenseLib4.MELRADEXCrypto.Data(fsbDataStart)
          End If

          Dim encData As MELRADEXLicenseLib4.MELRADEXCrypto.Data = m_SymCrypto.Encrypt(Data)
          encfsb.Buffer = encData.Bytes
          encfsb.BlockType = encfsb.BlockType Or FileBuffer.sectDescFlags.SourceEncrypted
          If fsbDataStart IsNot Nothing Then ReleaseBuffer(fsbDataStart)
        End If

        ' The compressor reads its input from encfsb, which is fsb itself when encryption is off.
        If Compressor IsNot Nothing Then Compressor.SetInputBuffer(encfsb.Buffer, 0, encfsb.DataInBuffer)

        Dim destBytesRead As Integer = 0
        ' Turns the buffer into one or more send buffers; the loop ends once destEncryptComplete
        ' shows all input has been used.
        While 1
          If CancelAction Then Exit Function
          SyncLock m_DeltaProgressLock
            If Not m_DeltaProgress Is Nothing AndAlso Not m_DeltaProgress.DeltaRequest Is Nothing Then
              m_DeltaProgress.DeltaRequest.ActivityCounter += 1
            End If
          End SyncLock

          If Compressor IsNot Nothing Then
            ' One send buffer of DataBlockSize is created for compressed output and reused across
            ' passes. Header bytes are carried only when this is the first buffer of the sequence.
            If sendfsb Is Nothing Then
              bytesWritten = 0
              sendfsb = New FileBuffer
              'It makes comressing faster if we use a larger destination buffer
              sendfsb.Buffer = GetBuffer(DataBlockSize, True)
              Compressor.SetOutputBuffer(sendfsb.Buffer, 0)
              sendfsb.BlockType = encfsb.BlockType Or FileBuffer.sectDescFlags.IsData
              sendfsb.BlockType = sendfsb.BlockType And Not (FileBuffer.sectDescFlags.EndOfStream Or FileBuffer.sectDescFlags.EndOfChange)

              If BufferSequence = 1 Then sendfsb.HeaderBytesInBuffer = encfsb.HeaderBytesInBuffer 'Header bytes should "always" be acessed in the first block read
            End If

            ' The loop relies on DeflateBuffer setting destEncryptComplete and destSendComplete;
            ' sbIsDeltaEOS is passed so the last block of a stream can be flushed.
            bytesWritten += Compressor.DeflateBuffer(sbIsDeltaEOS, destEncryptComplete, sendfsb.DataInBuffer, destSendComplete)

            ' At a stream end, once the input is used up, the send buffer gets the end flags back
            ' and is forced out so the last partial compressed output is sent.
            If sbIsDeltaEOS Then
              If destEncryptComplete Then
                If sbIsEOB Then sendfsb.BlockType = sendfsb.BlockType Or FileBuffer.sectDescFlags.EndOfStream
                If sbIsDeltaEOC Then
                  sendfsb.BlockType = sendfsb.BlockType Or FileBuffer.sectDescFlags.EndOfChange
                  ResetDeltaBlockNumbers()
                End If
                destSendComplete = True
              End If
            End If
          Else
            'No compression

            Dim lenToEncrypt As Integer = encfsb.DataInBuffer - destBytesRead
            If lenToEncrypt > DataBlockSize Then lenToEncrypt = DataBlockSize

            If sendfsb Is Nothing Then
              'There is no compression, just use our encrypt block as destination
              sendfsb = New FileBuffer
              sendfsb.Buffer = GetBuffer(lenToEncrypt, True)
              With sendfsb
                .SignatureRecursionLevel = encfsb.SignatureRecursionLevel
                .StreamId = encfsb.StreamId
                .StreamName = encfsb.StreamName
                .BlockType = encfsb.BlockType
                .BufferOffset = 0
                .BlockType = .BlockType And Not (FileBuffer.sectDescFlags.EndOfStream Or FileBuffer.sectDescFlags.EndOfChange)
                If BufferSequence = 1 Then sendfsb.HeaderBytesInBuffer = encfsb.HeaderBytesInBuffer Else sendfsb.HeaderBytesInBuffer = 0 'Header bytes should "always" be acessed in the first block read
              End With
            Else
              ' A reused send buffer never carries header bytes; only the first chunk of sequence
              ' 1 does.
              sendfsb.HeaderBytesInBuffer = 0 'Header bytes should "always" be acessed in the first block read
            End If
            With sendfsb
              .BlockOffset = encfsb.BlockOffset + destBytesRead
              .BytesProcessed = lenToEncrypt
              .DataInBuffer = lenToEncrypt
              ' An empty chunk still goes out, with its pooled buffer swapped for a 4-byte array,
              ' so end flags can be delivered without data.
              If .DataInBuffer = 0 Then
                ReleaseBuffer(.Buffer)
                .Buffer = New Byte(3) {}
              Else
                If .Buffer Is Nothing OrElse .Buffer.Length < .DataInBuffer OrElse .Buffer.Length > (.DataInBuffer - 16384) Then
                  'If our buffer is too small or way too big, get a more appropriately sized buffer
                  ReleaseBuffer(.Buffer)
                  .Buffer = GetBuffer(.DataInBuffer)
                End If
                ' Copies the chunk starting at destBytesRead in the encrypted data to the start of
                ' the send buffer.
                Array.Copy(encfsb.Buffer, destBytesRead, .Buffer, 0, .DataInBuffer)
              End If
            End With
            destBytesRead += lenToEncrypt
            If destBytesRead >= encfsb.DataInBuffer Then destEncryptComplete = True
            If destEncryptComplete Then
              If sbIsEOB Then sendfsb.BlockType = sendfsb.BlockType Or FileBuffer.sectDescFlags.EndOfStream
              If sbIsDeltaEOC Then
                sendfsb.BlockType = sendfsb.BlockType Or FileBuffer.sectDescFlags.EndOfChange
                ResetDeltaBlockNumbers()
              End If
            End If
            ' Each uncompressed chunk is sent as soon as it is built.
            destSendComplete = True
          End If
          If destSendComplete Then
            ' Sequence numbers are given in send order, and the ByRef counter carries on into the
            ' next call.
            sendfsb.SequenceNumber = BufferSequence
            BufferSequence += 1
            Call RequestBufferReply(sendfsb)
            If CancelAction Then Exit Function
            ' A failed write with no task exception splits off the failing destinations and
            ' continues if any remain. With a task exception, all destinations are cleared under
            ' the mutex and the copy returns False.
            If Not WriteToDestinations(sendfsb, True) Then
              If m_TaskRequest.ex Is Nothing Then
                SplitCopyRequest(m_SplitForStreams)
                If NumberOfCopyDestinations = 0 Then Exit Function
                SetUdpInRemoteCopyRequest()
              Else
                m_LockCopyDests.WaitOne()
                m_CopyRemoteDests.Clear()
                m_CopyLocalDest = Nothing
                m_LockCopyDests.ReleaseMutex()
                Exit Function
              End If
            End If
            ' The sent buffer becomes the outstanding write that is waited on before its buffer is
            ' reused.
            destfsb = sendfsb
            TotalBytesWritten += sendfsb.BytesProcessed
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(($"TotalBytesWritten={TotalBytesWritten:n0}"))

            ' A NoReply buffer that is not a stream end is dropped from both references, so it is
            ' never waited on and the next chunk gets a new buffer.
            If (destfsb.BlockType And FileBuffer.sectDescFlags.NoReply) Then
              If (destfsb.BlockType And FileBuffer.sectDescFlags.EndOfStream) = 0 Then
                sendfsb = Nothing
                destfsb = Nothing
              Else
                'Must never pass the memory stream above unless it is the end of a file 
                '(the destfsb contains an internal block of the file which will never reply to)
              End If
            End If

            ' When more chunks of this buffer remain, the send is waited on now, because the same
            ' send buffer is about to be overwritten.
            If Not destEncryptComplete AndAlso destfsb IsNot Nothing Then
              If Not WaitForDestWrites(destfsb) Then
                If CancelAction Then Exit Function
                SplitCopyRequest(m_SplitForStreams)
                If NumberOfCopyDestinations = 0 Then Exit Function
                SetUdpInRemoteCopyRequest()
              End If
              destfsb = Nothing
              If Compressor IsNot Nothing Then Compressor.SetOutputBuffer(sendfsb.Buffer, 0)
            End If
          End If

          If destEncryptComplete Then Exit While
        End While

        ' Outer exit: EOF when reading to EOF, a stream end with StopAtEndOfStream, or the given
        ' length fully read.
        If (SourceFileIO.EOF AndAlso ReadToEOF) OrElse (StopAtEndOfStream AndAlso SourceFileIO.EndOfStream) Then Exit While
        If Not ReadToEOF AndAlso TotalRemainingCopyLength = 0 Then Exit While
      End While

      'If the length to copy was zero, we must wait for the last task to post its response
      'If length to copy was specified, streaming is disabled and all requests are sequential
      If destfsb IsNot Nothing Then
        ' The last outstanding send must be acknowledged before True is returned; a failed wait
        ' still succeeds if SplitCopyRequest leaves any destination.
        If Not WaitForDestWrites(destfsb) Then
          SplitCopyRequest(m_SplitForStreams)
          If NumberOfCopyDestinations = 0 Then
            Exit Function
          Else
            SetUdpInRemoteCopyRequest()
          End If
        End If
      End If

      CopyFileBlocks = True

    Catch ex As Exception
      ' Any exception becomes a task exception and the function returns False.
      CreateTaskException(ex)
    Finally
      If Compressor IsNot Nothing Then
        Compressor.Dispose()
        Compressor = Nothing
      End If
      ' encfsb is released only when it is a separate buffer, since otherwise its buffer is fsb's
      ' and would be released twice.
      If encfsb IsNot Nothing AndAlso encfsb IsNot fsb Then
        ReleaseBuffer(encfsb.Buffer) : encfsb = Nothing
      End If
      If fsb IsNot Nothing Then
        ReleaseBuffer(fsb.Buffer) : fsb = Nothing
      End If
      destfsb = Nothing
      ' A send buffer flagged NoReply is not returned to the pool here.
      If sendfsb IsNot Nothing AndAlso (sendfsb.BlockType And FileBuffer.sectDescFlags.NoReply) = 0 Then
        ReleaseBuffer(sendfsb.Buffer) : sendfsb = Nothing
      End If

      ' Pairs with the RoutinePush at entry and runs on every exit path, including the early Exit
      ' Function returns.
      Call cMELRADEX.MELRADEX_RoutinePop(RoutineHandle)

    End Try


  End Function

#End Region
#End Region

End Class
