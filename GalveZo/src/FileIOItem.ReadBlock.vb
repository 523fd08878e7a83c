' Reads and writes blocks through the item's current stream, prepares an FTP stream for copying,
' repositions the stream, and builds a .NET security descriptor for a path. ReadBlock and
' WriteBlockInternal both call IOStart, fill a StreamState and pass it to WaitOnIo after the
' synchronous Read or Write, so that step decides success. SetFilePosition clears the shared EOF
' flag when it moves elsewhere, and ReadBlock honours that flag. PrepareFtpForCopy must run before
' reads on an FTP item, because it supplies m_FileStream. GetSecurityDescriptor reports its Win32
' status through m_LastError, which is copied into the caller's descriptor object on every exit.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.WinAPIs
Imports ZendaTec
Imports DorleTra
Imports System.ServiceModel
Imports ValriRiaLib.cComConfigNW
Imports ValriRiaLib

Partial Friend Class FileIOItem
Implements IDisposable


  ''' <summary>
  ''' Count of ReadBlock calls on this item, including those that hit EOF or fail.
  ''' </summary>
  Dim m_TotalReads As Long
  ''' <summary>
  ''' Count of SetFilePosition calls that reached an actual seek attempt; calls that matched the
  ''' current position do not count.
  ''' </summary>
  Dim m_TotalRepositions As Integer

  ''' <summary>
  ''' Returns True on a successful read and also at EOF, where NumberOfBytesRead stays 0. Callers
  ''' must therefore test the byte count, not just the result, to detect the end. Failures return
  ''' False with m_LastException set. BlockOffset receives the stream position before the read, and
  ''' BlockType is adjusted on every call, even at EOF.
  ''' </summary>
  Friend Function ReadBlock(ByVal Buffer() As Byte,
                            ByVal BufferOffset As Integer,
                            ByVal NumberOfBytesToRead As Integer,
                            ByRef NumberOfBytesRead As Integer,
                            Optional ByRef BlockOffset As Long = 0,
                            Optional ByRef BlockType As FileBuffer.sectDescFlags = 0
                            ) As Boolean
    Dim Fxn As String = ModuleName & ".ReadBlock"
    Dim LoopCount As Integer
    ReadBlock = False
    Try
      ' The value returned here must be handed back to MELRADEX_RoutinePop in Finally; GoTo
      ' ExitFunction still passes through Finally, so the pop happens on every path.
      LoopCount = cMELRADEX.MELRADEX_RoutinePush(Fxn, -2)


      ' Error state is reset per call so a stale exception from an earlier block cannot be
      ' reported for this one.
      m_LastError = 0
      m_LastException = Nothing
      NumberOfBytesRead = 0
      m_NumIOs += 1
      m_TotalReads += 1
      ' The block is always tagged as versioned file data and never as third-party. For example,
      ' an incoming SECT_THIRDPTY bit is removed, and SECT_BACKUPREAD is added only when backup
      ' reading is active.
      BlockType = BlockType Or FileBuffer.sectDescFlags.SECT_VER Or FileBuffer.sectDescFlags.SECT_FILEDATA
      BlockType = BlockType And Not FileBuffer.sectDescFlags.SECT_THIRDPTY
      If m_UseBackupRead Then BlockType = BlockType Or FileBuffer.sectDescFlags.SECT_BACKUPREAD

      ' EOF is checked after the counters and flags are updated, so an EOF call still counts as a
      ' read and still returns a rewritten BlockType.
      If EOF Then
        ReadBlock = True
        GoTo ExitFunction
      End If
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_DeltaSupport={0}, CurrentFilePosition={1:n0}, BlockType={2}", m_DeltaSupport, CurrentFilePosition, BlockType), True, True)
      ' The position is captured before Read advances the stream, so BlockOffset is where this
      ' block starts in the file.
      BlockOffset = CurrentFilePosition
      IOStart()
      ' While a snapshot path is set, SnapshotInUse is called at most once per minute of reads;
      ' the next allowed time is pushed forward before the call.
      If Not String.IsNullOrEmpty(m_VSSSnapshotPath) AndAlso DateTime.UtcNow >= m_VSSNextNotifyTime Then
        m_VSSNextNotifyTime = DateTime.UtcNow.AddMinutes(1)
        FileIOService.cVssFunctions.SnapshotInUse(m_VSSSnapshotPath)
      End If


      ' StreamState passes the caller's buffer, offset and requested length to WaitOnIo, which
      ' completes the operation and judges it.
      Dim CurState As New StreamState
      CurState.Buffer = Buffer
      CurState.BytesToProcess = NumberOfBytesToRead
      CurState.Offset = BufferOffset


      'Start Read
      NumberOfBytesRead = m_FileStream.Read(Buffer, BufferOffset, NumberOfBytesToRead)
      ' A False from WaitOnIo without an exception gets a new MELRADEXException. Its code is
      ' forced negative: a LastError of 5 becomes -5, and -5 stays -5.
      If Not WaitOnIo(True, CurState, NumberOfBytesRead) Then
        If m_LastException Is Nothing Then
          m_LastException = New MELRADEXException(cMELRADEX, Nothing, (If(LastError < 0, LastError, -LastError)), MELRADEX_Msg(4939), EventSeverity.Severe, EventCategory.IOError, "")
        End If
        GoTo ExitFunction
      End If


      ReadBlock = True


    Catch ex As MELRADEXException
      m_LastException = ex
    Catch ex As Exception
      ' Exceptions are stored rather than thrown, so the caller sees only a False result and reads
      ' m_LastException.
      m_LastException = New MELRADEXException("Unexpected error.", ex)
    Finally
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error code={0}, DeltaSupport={1}", m_LastError, m_DeltaSupport), True, True)
      cMELRADEX.MELRADEX_RoutinePop(LoopCount)
    End Try


ExitFunction:
  End Function


  ''' <summary>
  ''' Write counterpart of ReadBlock. LastBlockForFile travels to WaitOnIo in the StreamState.
  ''' Returns False when WaitOnIo rejects the write. Exceptions are rethrown after being attached,
  ''' unless the item is already disposed, in which case they are swallowed and False is returned.
  ''' </summary>
  Private Function WriteBlockInternal(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal NumBytesToWrite As Integer, ByVal LastBlockForFile As Boolean) As Boolean
    Dim Fxn As String = ModuleName & ".WriteBlockInternal"
    Dim LoopCount As Integer


    WriteBlockInternal = False
    Try
      LoopCount = cMELRADEX.MELRADEX_RoutinePush(Fxn, -2)
      m_LastError = APIErrors.NoError
      IOStart()
      Dim CurState As New StreamState
      CurState.Buffer = Buffer
      CurState.Offset = Offset
      CurState.BytesToProcess = NumBytesToWrite
      CurState.LastBlock = LastBlockForFile

      ' The write is issued directly on the stream; success depends on the WaitOnIo check that
      ' follows, not only on Write returning.
      m_FileStream.Write(Buffer, Offset, NumBytesToWrite)
      If Not WaitOnIo(False, CurState, 0) Then Exit Try
      WriteBlockInternal = True


    Catch ex As Exception
      ' The colon-joined statements all sit under the If, so the attach, the m_LastException
      ' update and the rethrow happen only when the item is not disposed.
      If Not disposedValue Then MELRADEX_AssertErrAttach(ex, "", "") : m_LastException = cMELRADEX.MELRADEXErr_LastException : Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(LoopCount)
    End Try


  End Function

  ''' <summary>
  ''' Installs the stream that ReadBlock will use for an FTP source. It must only be called on FTP
  ''' items, otherwise it throws. With an empty source, a MemoryStream is used and EOF is set, so
  ''' the first ReadBlock returns True with zero bytes without ever contacting the server. Otherwise
  ''' the FTP helper supplies a stream starting at ResumeOffset.
  ''' </summary>
  Sub PrepareFtpForCopy(ByVal ResumeOffset As Long, ByVal EmptySourceStream As Boolean)
    Dim Fxn As String = ModuleName & ".PrepareFtpForCopy"
    Dim LoopCount As Integer

    Try
      LoopCount = cMELRADEX.MELRADEX_RoutinePush(Fxn, -2)
      If m_IsFtp = False Then Throw New Exception(MELRADEX_Msg(4940))

      If EmptySourceStream Then
        m_FileStream = New MemoryStream
        EOF = True
      Else
        m_FileStream = m_FtpClass.PrepareForCopy(ResumeOffset)
      End If


      ' The concrete stream type is logged unconditionally, since the FTP helper may return
      ' different stream kinds.
      cMELRADEX.cMELRADEXLog.InsertMsg($"Stream Type={m_FileStream.GetType().ToString()}", True, True)

    Catch ex As Exception
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(LoopCount)
    End Try

  End Sub

  ''' <summary>
  ''' Returns True when the position already matches or the seek succeeds. It returns False when
  ''' there is no stream, the stream cannot seek, or an exception occurs; the last two cases leave
  ''' m_LastException set. Only SeekOrigin.Begin can use the no-op shortcuts, because Current and
  ''' End offsets are relative.
  ''' </summary>
  Public Function SetFilePosition(ByVal FileOffset As Long, ByVal MoveMethod As SeekOrigin) As Boolean
    Dim Fxn As String = ModuleName & ".SetFilePosition"
    Dim LoopCount As Integer

    ' This first shortcut runs before the Try and the routine push, so an unchanged position costs
    ' no logging or bookkeeping.
    If MoveMethod = SeekOrigin.Begin AndAlso FileOffset = CurrentFilePosition Then
      Return True
    Else
      SetFilePosition = False
    End If


    Try
      If Not String.IsNullOrEmpty(TraceLogId) Then cMELRADEX.LogTaskId = TraceLogId
      LoopCount = cMELRADEX.MELRADEX_RoutinePush(Fxn, -2)
      If m_FileStream Is Nothing Then
        m_LastError = APIErrors.ERROR_INVALID_FUNCTION
        Exit Try
      ElseIf MoveMethod = SeekOrigin.Begin AndAlso FileOffset = m_FileStream.Position Then
        Return True
      End If
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Changing FileOffset from {0:n0} to {1:n0}, MoveMethod={2}",
                                                                            CurrentFilePosition,
                                                                            FileOffset,
                                                                            MoveMethod.ToString),
                                                             True, True)

      m_TotalRepositions += 1
      If m_FileStream.CanSeek Then
        ' EOF is cleared when seeking away from the current position, so a rewind after hitting
        ' the end lets ReadBlock read again. For example, at EOF with Position 1000, seeking to 0
        ' clears the flag. The comparison uses FileOffset as given, even for relative origins.
        If Me.EOF AndAlso (FileOffset <> m_FileStream.Position) Then EOF = False
        m_FileStream.Seek(FileOffset, MoveMethod)
      Else
        ' Non-seekable streams, such as a forward-only network stream, report
        ' ERROR_INVALID_FUNCTION with an immediate-severity exception instead of attempting the
        ' seek.
        m_LastError = APIErrors.ERROR_INVALID_FUNCTION
        m_LastException = New MELRADEXException(cMELRADEX, Nothing, 0, "Stream does not support repositioning.",
                                           EventSeverity.ErrorImmediate, EventCategory.IOError, "")
        Exit Try
      End If

      Return True
    Catch ex As MELRADEXException
      m_LastException = ex
    Catch outerEx As Exception
      MELRADEX_AssertErrAttach(outerEx, "", "")
      m_LastException = New MELRADEXException("Unexpected error.", outerEx)

    Finally
      cMELRADEX.MELRADEX_RoutinePop(LoopCount)
    End Try

  End Function

  ''' <summary>
  ''' Fills MelradexSecDesc.SecurityDescriptor from a stored security stream or from the object
  ''' itself. Returns True only when a descriptor was built. MelradexSecDesc.ErrorCode always
  ''' receives m_LastError.
  ''' </summary>
  Public Function GetSecurityDescriptor(ByVal MelradexSecDesc As MELRADEXSecurityDescriptor, ByVal IsFolder As Boolean) As Boolean
    Dim Fxn As String = ModuleName & ".GetSecurityDescriptor"
    Dim LoopCount As Integer
    Dim Retry As Boolean
    Dim RetryCount As Integer
    Dim SecurityHeader As MELRADEX_SimStream

    Dim SafeFileHandle As Microsoft.Win32.SafeHandles.SafeFileHandle = Nothing
    Dim pHdr As IntPtr = IntPtr.Zero
    Dim pExtntBuf As IntPtr = IntPtr.Zero
    Dim SecResult As APIErrors
    Dim pSecurityDescriptor As IntPtr = IntPtr.Zero
    Dim SecurityBuffer() As Byte
    Dim BuffSize As Integer
    Dim CurSourcePath As MELRADEXPathInfo
    Dim NewPos As Long


    GetSecurityDescriptor = False
    Try
      LoopCount = cMELRADEX.MELRADEX_RoutinePush(Fxn, -2)

      ' Both the thread's Win32 last-error and m_LastError are cleared, so later GetLastWin32Error
      ' reads reflect only calls made here.
      SetLastError(0) : m_LastError = APIErrors.NoError
      CurSourcePath = MelradexSecDesc.FilePath
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Reading security values from {0}, Flags={1}",
                                                                            MelradexSecDesc.FilePath.FullPath,
                                                                            MelradexSecDesc.Flags.ToString), True, True)

      If (MelradexSecDesc.Flags And (MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEXSecurityDescriptor_FromQwic Or
                                MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEXSecurityDescriptor_SimName)
         ) Then
        Dim BytesReadFromStreamHeader As Integer = 0
        Dim StreamNameLength As Long = 0

        Dim FullStreamName As String
        FullStreamName = CurSourcePath.InternalPath(False)

        'Source is from userdata provided by a full backup
        'Check for an SimName Stream on the file
        If (MelradexSecDesc.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEXSecurityDescriptor_SimName) Then
          ' With SimName the descriptor comes from the ~MELRADEXSecur alternate data stream of the
          ' file. Otherwise the path itself is opened.
          FullStreamName = FullStreamName & ":~MELRADEXSecur"
        End If
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Security stream read from SimStream on {0}", FullStreamName), True, True)
        ' Backup semantics allow opening folders and reading under backup privilege. Sharing read
        ' and write avoids blocking other users of the file.
        SafeFileHandle = CreateFile(FullStreamName, AccessFlags.GENERIC_READ, ShareFlags.FILE_SHARE_READ Or ShareFlags.FILE_SHARE_WRITE, IntPtr.Zero, CreationFlags.OPEN_EXISTING, CInt(CreateFileFlags.FILE_FLAG_BACKUP_SEMANTICS Or CreateFileFlags.FILE_FLAG_SEQUENTIAL_SCAN), IntPtr.Zero)
        If SafeFileHandle.IsInvalid Then
          SafeFileHandle = Nothing
          m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
          ' A missing stream is not an error: m_LastError is reset so the caller sees NoError with
          ' a False result, meaning no stored security exists.
          If m_LastError = APIErrors.ERROR_FILE_NOT_FOUND Then
            m_LastError = APIErrors.NoError
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("No Security stream was found.", True, True)
          End If
          GoTo ExitFunction

        End If
' Target of the jump that skips an unwanted stream. Each pass frees the previous header buffer
' before allocating a new one.
ReadStreamHeader:

        'Read stream header
        If (MelradexSecDesc.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEXSecurityDescriptor_FromQwic) = 0 Then GoTo SkipReadOfStreamHeader
        If pHdr <> IntPtr.Zero Then cMELRADEX.MELRADEX_MemoryFree(pHdr)
        pHdr = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(SecurityHeader))
        If Not ReadFile(SafeFileHandle, pHdr, Marshal.SizeOf(SecurityHeader), BytesReadFromStreamHeader, IntPtr.Zero) Then
          m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
          GoTo ExitFunction

        End If
        ' Zero bytes means the stored data ended before a usable security stream was found. The
        ' function leaves with whatever m_LastError holds, normally NoError.
        If BytesReadFromStreamHeader = 0 Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("EOF encountered while reading stream header", True, True)
          GoTo ExitFunction
        ElseIf BytesReadFromStreamHeader <> Marshal.SizeOf(SecurityHeader) Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Length error encountered while reading stream header: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}",
                                                                                BytesReadFromStreamHeader, Marshal.SizeOf(SecurityHeader)) _
                                                                  , True, True)
          m_LastError = APIErrors.ERROR_INVALID_DATA : GoTo ExitFunction
        End If

        SecurityHeader = CType(Marshal.PtrToStructure(pHdr, GetType(MELRADEX_SimStream)), MELRADEX_SimStream)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("StreamHdr: Type={0} , DataLength={1:n0} , Flags={2} , NameLength={3:n0} ",
                                                                              SecurityHeader.Type, SecurityHeader.DataLength, SecurityHeader.Flags, SecurityHeader.NameLength
                                                                              ), True, True)

        'Validate the security data in the stream
        If (SecurityHeader.Type <> MELRADEX_SimStreamTypes.MELRADEX_SimStream_Security) OrElse
           (SecurityHeader.DataLength < 0) OrElse
           (SecurityHeader.DataLength > 32 * 1024) OrElse
           (SecurityHeader.NameLength < 0) Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring invalid security stream. ", True, True)
          GoTo ExitFunction
        End If
        ' The header's data and name lengths together give the bytes of this stream that follow
        ' the header; this sets both the read size and the skip distance below.
        StreamNameLength = SecurityHeader.DataLength + SecurityHeader.NameLength
SkipReadOfStreamHeader:
        'Read security data
        BuffSize = CInt(StreamNameLength)
        ' Without FromQwic there is no header, StreamNameLength stays 0, and up to 32 KiB is read
        ' from the stream until EOF or until the buffer is full.
        If BuffSize = 0 Then BuffSize = 32 * 1024
        If pExtntBuf <> IntPtr.Zero Then cMELRADEX.MELRADEX_MemoryFree(pExtntBuf)
        pExtntBuf = cMELRADEX.MELRADEX_MemoryAllocate(CInt(BuffSize))
        Dim NumBytesUnread As Integer = BuffSize
        Dim pCurBuf As IntPtr = pExtntBuf
        ' In FromQwic mode only one ReadFile happens per stream before the loop either exits or
        ' skips. In SimName-only mode, reads continue until the 32 KiB buffer is filled or EOF
        ' returns 0.
        Do While NumBytesUnread > 0
          If Not ReadFile(SafeFileHandle, pCurBuf, NumBytesUnread, BytesReadFromStreamHeader, IntPtr.Zero) Then
            m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
            GoTo ExitFunction
          ElseIf BytesReadFromStreamHeader = 0 Then
            'EOF is expected to be encountered in this loop
            Exit Do
          End If
          If (MelradexSecDesc.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEXSecurityDescriptor_FromQwic) Then

            ' The loop exits to use the bytes just read unless the stream is a security stream
            ' with UseSacl set, or an NWSecur stream with UseSacl clear. In those two cases the
            ' code skips to the next header.
            If (((SecurityHeader.Type <> MELRADEX_SimStreamTypes.MELRADEX_SimStream_Security) OrElse
                  ((MelradexSecDesc.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEXSecurityDescriptor_UseSacl) = 0)) _
               AndAlso
               ((SecurityHeader.Type <> MELRADEX_SimStreamTypes.MELRADEX_SimStream_NWSecur) OrElse
                 ((MelradexSecDesc.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEXSecurityDescriptor_UseSacl) <> 0))) Then Exit Do
            SetLastError(0)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Issuing SetFilePointerEx to read ahead {0:n0} bytes", StreamNameLength - BytesReadFromStreamHeader), True, True)
            ' The move is relative to the current position and covers the rest of this stream, for
            ' example 500 - 300 = 200 bytes when 300 of 500 bytes were read. The next
            ' ReadStreamHeader pass then lands on the following header.
            If Not (SetFilePointerEx(SafeFileHandle, StreamNameLength - BytesReadFromStreamHeader, NewPos, SeekOrigin.Current)) Then
              m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SetFilePointerEx returned error=0x{0:x} {1}", m_LastError, DecodeAPIError(m_LastError)), True, True)
              GoTo ExitFunction

            End If
            GoTo ReadStreamHeader
          Else
            ' The write pointer and the remaining count advance together, so the next read appends
            ' after the bytes already received.
            pCurBuf = IntPtr.Add(pCurBuf, BytesReadFromStreamHeader)
            NumBytesUnread = NumBytesUnread - BytesReadFromStreamHeader
            If BytesReadFromStreamHeader < 0 Then Exit Do
          End If
        Loop

        'Validate the returned stream
        If Not (IsValidSecurityDescriptor(pExtntBuf)) Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("IsValidSecurityDescriptor=False", True, True)
          GoTo ExitFunction

        End If

        'Convert security to .Net format
        BuffSize = GetSecurityDescriptorLength(pExtntBuf)
        ReDim SecurityBuffer(BuffSize)
        Marshal.Copy(pExtntBuf, SecurityBuffer, 0, BuffSize)

        ' The descriptor is converted into a managed CommonSecurityDescriptor, using IsFolder for
        ' both the container and directory-object arguments.
        MelradexSecDesc.SecurityDescriptor = New CommonSecurityDescriptor(IsFolder, IsFolder, SecurityBuffer, 0)

        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          If (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXLog.MELRADEXLogDetailLevel.TraceRoutine) Then
            cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(MelradexSecDesc.SecurityDescriptor), True, True)
          End If
        End If
        GetSecurityDescriptor = True

      Else
        'Source is from file or folder
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Using GetnamedSecurityInfo for {0}", MelradexSecDesc.FilePath.FullPath), True, True)
        RetryCount = 0
' Jump target for the single privilege retry; Retry is reset on each attempt so the loop ends
' unless the privilege branch sets it again.
Retry_GetSec:
        Retry = False
        ' On success the API allocates pSecurityDescriptor, which Finally releases with LocalFree.
        SecResult = GetNamedSecurityInfo(MelradexSecDesc.FilePath.InternalPath(False), SE_OBJECT_TYPE.SE_FILE_OBJECT, MelradexSecDesc.SecInfo, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, pSecurityDescriptor)

        If (SecResult = APIErrors.NoError) AndAlso
           (pSecurityDescriptor <> IntPtr.Zero) Then
          m_LastError = APIErrors.NoError

          'IntPtr to byte array 
          BuffSize = GetSecurityDescriptorLength(pSecurityDescriptor)
          ReDim SecurityBuffer(BuffSize)
          Marshal.Copy(pSecurityDescriptor, SecurityBuffer, 0, BuffSize)

          MelradexSecDesc.SecurityDescriptor = New CommonSecurityDescriptor(IsFolder, IsFolder, SecurityBuffer, 0)

          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            If (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXLog.MELRADEXLogDetailLevel.TraceRoutine) Then
              cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(MelradexSecDesc.SecurityDescriptor), True, True)
            End If
          End If
          GetSecurityDescriptor = True

        ElseIf (SecResult = APIErrors.ERROR_PRIVILEGE_NOT_HELD) AndAlso
               (RetryCount = 0) Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("GetNamedSecurity returned error=1314, will retry after setting privileges.", True, True)
          If (Not CurThreadPoolItem Is Nothing) Then
            If CurThreadPoolItem.ResetPrivileges(PathServerName) Then
              'Sucessfully enabled backup/restore privileges for thread
            Else
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Failed to enable privileges.", True, True)
              m_LastError = SecResult
              Exit Try
            End If
          Else
            m_LastError = SecResult
            Exit Try
          End If
          Retry = True  'Retry call with new privileges
          RetryCount = RetryCount + 1

        Else
          m_LastError = SecResult

        End If

      End If
      ' The retry jump sits after the If block, so it is reached only from the privilege branch
      ' once the counter has moved to 1.
      If Retry Then GoTo Retry_GetSec
    Catch ex As Exception
      ' Exceptions propagate after being attached unless the item is disposed; in that case the
      ' function returns False silently.
      If Not disposedValue Then MELRADEX_AssertErrAttach(ex, "", "") : Throw
    Finally
      If Not (SafeFileHandle Is Nothing) Then SafeFileHandle.Dispose() : SafeFileHandle = Nothing

      ' ErrorCode is filled on every exit, including the early GoTo paths, because Finally always
      ' runs.
      MelradexSecDesc.ErrorCode = m_LastError
      If pSecurityDescriptor <> IntPtr.Zero Then
        LocalFree(pSecurityDescriptor)
      End If
      If pExtntBuf <> IntPtr.Zero Then
        cMELRADEX.MELRADEX_MemoryFree(pExtntBuf)
      End If
      If pHdr <> IntPtr.Zero Then
        cMELRADEX.MELRADEX_MemoryFree(pHdr)
      End If
      cMELRADEX.MELRADEX_RoutinePop(LoopCount)
    End Try

ExitFunction:
  End Function


End Class
