' Writes incoming blocks to a destination file and services follow-up requests on the open file.
' WriteBlock takes either plain data, passed straight to WriteBlockInternal, or blocks in the
' BackupRead stream format. For those it parses the stream headers and decides, per stream,
' whether to write, skip, relabel or open a separate named stream. Per-stream state such as bytes
' left, the stream count and the collected security bytes lives in fields, so one stream can span
' several calls. FileUtility dispatches positioning, close, time-setting, statistics and
' re-read-for-hash requests, and turns failures into an error code on the request.
Imports System.ServiceModel
Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports ZendaTec
Imports ZendaTec.FileBuffer
Imports MELRADEXEnumLib.WinAPIs
Imports System.Text
Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXCommon.s_FileCatalystErrors
Imports DorleTra.MELRADEXCommon.s_XLErrors
Imports System.Security.AccessControl
Imports ZendaTec.MELRADEXFileUtility
Imports Rebex.Common
Imports DorleTra

Partial Friend Class FileIOItem
    Implements IDisposable

    Private ModuleName As String
    Private m_FileHandle As SafeFileHandle
    Private m_FileStream As Stream
    Private m_FileRequest2 As MELRADEXFileRequest2
    Private m_OpenDesiredAccess As AccessFlags
    Private m_OpenShareMode As ShareFlags
    Private m_ptrOpenSecurityAttributes As IntPtr
    Private m_OpenFlagsAndAttributes As Integer
    Private m_CanWriteStreams As Boolean
    Private m_DestinationPathInfo As MELRADEXPathInfo
    Private m_FilePathInfo As MELRADEXPathInfo
    Private m_LastError As APIErrors
    Private m_LastException As MELRADEXException
    Private m_DeltaSupport As Boolean
    ''' <summary>
    ''' True while the current call is handling a BackupRead-format block; it also makes skipped
    ''' payload count against m_BytesLeftInStream.
    ''' </summary>
    Private m_ProcessingBkupReadBuf As Boolean
    Private m_UseBackupWrite As Boolean
    Private m_IsEFSFileFormat As Boolean
    Private m_clsHash As MELRADEXLicenseLib4.MELRADEXCrypto.Hash
    Private m_BackupSecurity As Boolean
    Private m_RestoreSecurity As Boolean
    Private m_CopySecurity As Boolean
    Private m_SecurityStreamWritten As Boolean
    ''' <summary>
    ''' Filled when the relabelled security stream is restored without BackupWrite, so the
    ''' descriptor is built from the payload instead of being written as stream data.
    ''' </summary>
    Private m_RestoreSecurityDescriptor As CommonSecurityDescriptor
    Private m_NumIOs As Integer
    Private m_PrimaryStream As Boolean
    Private m_TotalWrites As Long ' Data.  Does not include file handle create, set pointer, close
    ''' <summary>
    ''' Payload bytes still expected in the current backup stream. Each header sets it from the
    ''' header's size; skipped bytes and the sparse offset reduce it.
    ''' </summary>
    Private m_BytesLeftInStream As Long
    ''' <summary>
    ''' Copy of the security stream collected across calls. m_BytesInSecurityStream is its fill
    ''' level, and -1 means collection is off.
    ''' </summary>
    Private m_SecurityStream As Byte()
    Private m_BytesInSecurityStream As Integer
    ''' <summary>
    ''' Counts the streams chosen for writing. After the first one, a copy made without BackupWrite
    ''' opens a separate handle for each stream.
    ''' </summary>
    Private m_StreamNumber As Integer
    Private m_FtpClass As MELRADEXFtp
    Private m_IsFtp As Boolean
    ''' <summary>
    ''' Once set, the Catch blocks below swallow exceptions instead of rethrowing them.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Writes one block and reports NumBytesWritten and DataBytesWritten. NumBytesWritten is the
    ''' whole block, headers included; DataBytesWritten grows only while the current stream is the
    ''' primary data stream. A BackupRead block starts with a stream header when HdrBytesInBuffer is
    ''' nonzero; the header is parsed from offset 0, and the payload after it is written or skipped.
    ''' Returns False if a new stream cannot be opened or WriteBlockInternal fails. Exceptions are
    ''' rethrown unless the object is disposed.
    ''' </summary>
    Private Function WriteBlock(ByVal Buffer As Byte(), ByVal NumBytesToWrite As Integer, ByRef NumBytesWritten As Integer, ByRef DataBytesWritten As Integer, ByVal BlockType As sectDescFlags, ByVal HdrBytesInBuffer As Integer) As Boolean
        Const CurrProc As String = "WriteBlock"
        Dim ByteCount As Integer, TotalBytes As Integer
        Dim BytesToWrite As Integer, FileStreamName As String
        Dim StreamTypeDescription As String
        Dim OverwriteSecurity As Boolean
        Dim Index As Integer
        Dim StreamId As WIN32_STREAM_ID, TotalHeaderBytes As Integer
        Dim idReset As Boolean

        ' Initialised so the Finally block has a value to pop even if the push itself throws.
        Dim ModuleEntered As Integer = -1
        WriteBlock = False
        Try
            ModuleEntered = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & CurrProc, MELRADEXMsgManager4.DebugLvls.VerboseDebugging)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumBytesToWrite={0:n0}, BlockType={1}, HdrBytesInBuffer={2:n0}", NumBytesToWrite, BlockType, HdrBytesInBuffer))

            NumBytesWritten = 0
            DataBytesWritten = 0
            IOStart()
            SetLastError(0)
            m_LastError = 0
            BytesToWrite = NumBytesToWrite
            m_NumIOs += 1
            m_TotalWrites += 1
            ' Without the BackupRead flag the block is pure file data. Nothing is parsed, both
            ' counters grow by the full size, and the EndOfStream bit is forwarded as a Boolean.
            If (BlockType And sectDescFlags.BackupReadBuf) = 0 Then
                m_ProcessingBkupReadBuf = False
                If WriteBlockInternal(Buffer, 0, NumBytesToWrite, (BlockType And sectDescFlags.EndOfStream) <> 0) Then
                    WriteBlock = True
                End If
                NumBytesWritten += NumBytesToWrite
                DataBytesWritten += NumBytesToWrite
                Exit Try
            End If

            ' Parsing starts at offset 0. Once the header and name are consumed, ByteCount is the
            ' offset of the first payload byte.
            TotalHeaderBytes = 0
            TotalBytes = NumBytesToWrite
            ByteCount = TotalHeaderBytes
            m_ProcessingBkupReadBuf = True
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Processing BackupRead block. Bytes remaining in stream={0:n0}", m_BytesLeftInStream))
            OverwriteSecurity = False
            ' Index keeps the block start, so the first saved security chunk includes its header.
            Index = ByteCount
            ' Any nonzero HdrBytesInBuffer counts as true. Each header turns security collection
            ' off; only the backup-and-copy security branch turns it back on.
            If HdrBytesInBuffer Then
                ' Process Stream Headers
                m_BytesInSecurityStream = -1

                ' The fixed header is read little-endian: the id at +0, attributes at +4, the
                ' 64-bit size at +8 and the name length in bytes at +16, 20 bytes in all. The
                ' UTF-16 name follows.
                StreamId = New WIN32_STREAM_ID() With {
                    .dwStreamId = CType(BitConverter.ToInt32(Buffer, ByteCount), StreamIds),
                    .dwStreamAttributes = CType(BitConverter.ToInt32(Buffer, ByteCount + 4), StreamAttributes),
                    .size = BitConverter.ToInt64(Buffer, ByteCount + 8),
                    .dwStreamNameSize = BitConverter.ToInt32(Buffer, ByteCount + 16)
                }
                ByteCount += 20
                FileStreamName = String.Empty
                If StreamId.dwStreamNameSize Then
                    ' dwStreamNameSize is a byte count. A 10-character name therefore takes 20
                    ' bytes and moves ByteCount from 20 to 40.
                    FileStreamName = Encoding.Unicode.GetString(Buffer, ByteCount, StreamId.dwStreamNameSize)
                    ByteCount += StreamId.dwStreamNameSize
                Else
                    FileStreamName = String.Empty
                End If
                ' Each new header clears the primary flag and replaces the remaining-bytes count.
                ' Only a Data stream sets the flag again, so DataBytesWritten tracks the main data
                ' alone.
                m_PrimaryStream = False
                m_BytesLeftInStream = StreamId.size

                OverwriteSecurity = False
                idReset = False
                TotalHeaderBytes = Marshal.SizeOf(StreamId) + StreamId.dwStreamNameSize
                ' OverwriteSecurity decides whether the stream is written (True) or skipped
                ' (False). idReset marks a header whose id or name was rewritten, which must be
                ' serialised again before a BackupWrite copy.
                Select Case StreamId.dwStreamId
                    Case StreamIds.Data
                        StreamTypeDescription = "Normal Data"
                        OverwriteSecurity = True
                        m_PrimaryStream = True
                    Case StreamIds.SecurityData
                        StreamTypeDescription = "Security Stream"
                        m_SecurityStream = Nothing
                        ' When only copying, the security stream is written as it stands. When
                        ' backing up, it is renamed instead.
                        If m_CopySecurity AndAlso (Not m_BackupSecurity) Then
                            StreamTypeDescription = "Security Stream to Copy"
                            OverwriteSecurity = True
                            m_SecurityStreamWritten = True
                        ElseIf m_BackupSecurity Then
                            ' When backing up security, the security stream is relabelled as the
                            ' named alternate stream ":~MELRADEXSecur:$DATA" so it is stored as
                            ' ordinary stream data. The restore branch below maps it back.
                            Dim saveStreamId As WIN32_STREAM_ID = StreamId
                            StreamId.dwStreamId = StreamIds.AlternateDataStreams
                            FileStreamName = ":~MELRADEXSecur:$DATA"
                            StreamId.dwStreamNameSize = 32
                            idReset = True
                            StreamId.dwStreamAttributes = StreamId.dwStreamAttributes And Not StreamAttributes.SecurityDataAttribute ' repetitive and meaningless
                            If m_CopySecurity Then
                                ' Sized for the whole original stream including its header. For a
                                ' 100-byte descriptor with no name that is 20 + 0 + 100 = 120
                                ' bytes. Collection then starts at 0.
                                m_SecurityStream = New Byte((20 + saveStreamId.dwStreamNameSize + saveStreamId.size) - 1) {}
                                m_BytesInSecurityStream = 0
                            End If
                            StreamTypeDescription = "Backup Security Data"
                            OverwriteSecurity = True
                            m_SecurityStreamWritten = True
                        End If
                    Case StreamIds.AlternateDataStreams
                        StreamTypeDescription = "Alternate Named Data"
                        If m_CanWriteStreams Then
                            OverwriteSecurity = True
                            ' On restore, the private security stream becomes a real security
                            ' stream for BackupWrite, or is parsed into a descriptor when writing
                            ' through a plain file stream. During a further backup, an older copy
                            ' is skipped.
                            If FileStreamName = ":~MELRADEXSecur:$DATA" Then
                                If m_RestoreSecurity Then
                                    If m_UseBackupWrite Then
                                        StreamId.dwStreamId = StreamIds.SecurityData
                                        FileStreamName = String.Empty
                                        StreamId.dwStreamNameSize = 0
                                        StreamId.dwStreamAttributes = StreamId.dwStreamAttributes Or StreamAttributes.SecurityDataAttribute
                                        idReset = True
                                        StreamTypeDescription = "Security Data to Restore"
                                    Else
                                        ' instantiate Security Descriptor to restore it without opening the stream.
                                        OverwriteSecurity = False
                                        ' The descriptor is read from the payload that follows the
                                        ' header, starting at ByteCount.
                                        m_RestoreSecurityDescriptor = New CommonSecurityDescriptor(False, False, Buffer, ByteCount)
                                    End If
                                ElseIf m_BackupSecurity Then
                                    OverwriteSecurity = False
                                    StreamTypeDescription = "Old Security"
                                Else
                                    StreamTypeDescription = "Backed up Security"
                                End If
                            ElseIf FileStreamName = ":~MELRADEXObjId:$DATA" Then
                                ' Mirrors the security case for the object id: restored as a real
                                ' object id stream, skipped during a backup.
                                If m_RestoreSecurity Then
                                    StreamId.dwStreamId = StreamIds.ObjectId
                                    FileStreamName = String.Empty
                                    StreamId.dwStreamNameSize = 0
                                    StreamTypeDescription = "Object Id to Restore"
                                    idReset = True
                                ElseIf m_BackupSecurity Then
                                    OverwriteSecurity = False
                                    StreamTypeDescription = "Old Object Id"
                                Else
                                    StreamTypeDescription = "Backed up Object Id"
                                End If

                            ElseIf FileStreamName = ":KAVICHS" Then
                                ' This stream is created by a Kaspersky Anti Virus program.
                                ' Obviously the old stream does not write but by return of a false from this call 
                                ' a new one is created.
                                OverwriteSecurity = False
                                StreamTypeDescription = "KAVICHS Virus Check stream"
                            ElseIf FileStreamName = ":Zone.Identifier:$DATA" Then
                                ' This stream is created when a file is downloaded from cloud/the internet.
                                OverwriteSecurity = False    ' can skip this stream since it's not generated on the restore side.
                                StreamTypeDescription = "Security Zone"
                            End If
                        End If

                    ' Always skipped.
                    Case StreamIds.TransactedData
                        OverwriteSecurity = False
                        StreamTypeDescription = "BACKUP_EA_DATA"

                    Case StreamIds.SparseBlock
                        ' On a backup we handle sparse records entirely within spifopen.  Except that we skip this stream
                        StreamTypeDescription = "BACKUP_SPARSE_BLOCK"
                        ' Sparse blocks, and the link, property and reparse kinds below, are
                        ' written only through BackupWrite; a plain file stream skips them.
                        If m_UseBackupWrite Then
                            OverwriteSecurity = True
                        Else
                            OverwriteSecurity = False
                        End If
                    ' Always skipped.
                    Case StreamIds.TxfsData
                        StreamTypeDescription = "BACKUP_TXFS_DATA"
                        OverwriteSecurity = False

                    Case 5 ' StreamId.dwStreamId = BACKUP_LINK
                        StreamTypeDescription = "BACKUP_LINK"
                        OverwriteSecurity = m_UseBackupWrite

                    Case 6 ' StreamId.dwStreamId = BACKUP_PROPERTY_DATA:
                        StreamTypeDescription = "BACKUP_PROPERTY_DATA"
                        OverwriteSecurity = m_UseBackupWrite
                    Case StreamIds.ObjectId
                        StreamTypeDescription = "BACKUP_OBJECT_ID"
                        ' During a backup the object id is relabelled as the private named stream
                        ' so it travels as ordinary data; otherwise it is skipped.
                        If m_BackupSecurity Then
                            StreamId.dwStreamId = StreamIds.AlternateDataStreams
                            FileStreamName = ":~MELRADEXObjId:$DATA"
                            StreamId.dwStreamNameSize = 32
                            idReset = True
                            StreamTypeDescription = "Backup Object Id"
                            OverwriteSecurity = m_UseBackupWrite
                        Else
                            OverwriteSecurity = False
                        End If
                    Case 8 ' StreamId.dwStreamId = BACKUP_REPARSE_DATA
                        StreamTypeDescription = "BACKUP_REPARSE_DATA"
                        OverwriteSecurity = m_UseBackupWrite

                    ' Unknown ids are passed through only on a BackupWrite copy.
                    Case Else
                        StreamTypeDescription = String.Format("{0}  stream type unrecognized", StreamId.dwStreamId)
                        If m_UseBackupWrite Then
                            OverwriteSecurity = True
                            StreamTypeDescription &= " and copied anyway"
                        End If
                End Select

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    Dim log As New StringBuilder(2048)
                    If OverwriteSecurity Then
                        log.Append("Writing Stream Type=" & StreamTypeDescription)
                    Else
                        log.Append("Skipping Stream Type=" & StreamTypeDescription)
                    End If

                    log.AppendFormat(", Bytes={0:n0}", StreamId.size)
                    log.AppendFormat(", Attr={0}", StreamId.dwStreamAttributes)
                    log.AppendFormat(", StreamName={0}", FileStreamName)
                    log.AppendFormat(", Path={0}", m_FilePathInfo.InternalPath(False))
                    log.AppendFormat(", DestPath={0}", m_DestinationPathInfo.FileNameAndExt)
                    cMELRADEX.cMELRADEXLog.InsertMsg(log.ToString)
                End If

                ' A selected stream either goes through BackupWrite with its header, or gets its
                ' own handle when it is not the first stream.
                If OverwriteSecurity Then
                    m_StreamNumber += 1
                    Dim SizeToWrite As Integer
                    Dim BufferToWrite As Byte()
                    Dim bytesToCopy As Byte()
                    Dim offset As Integer

                    ' BackupWrite expects headers inside the data, so the header goes out first.
                    ' The payload follows later through WriteBlockInternal from ByteCount.
                    If m_UseBackupWrite Then
                        SizeToWrite = TotalHeaderBytes
                        ' need to fix the size since alternate streams have size 0
                        If StreamId.dwStreamId = StreamIds.SparseBlock Then
                            ' An 8-byte offset follows a sparse header and is written with it.
                            ' ByteCount moves past it, and the remaining count drops by 8.
                            TotalHeaderBytes += 8
                            SizeToWrite += 8
                            ByteCount += 8
                            ' back up because we need to write it all.
                            m_BytesLeftInStream -= 8S
                        End If

                        BufferToWrite = Buffer
                        ' After a relabel, the header bytes in Buffer no longer match the new id
                        ' or name. A fresh header is serialised with the same field order and
                        ' widths used for parsing, followed by the UTF-16 name.
                        If idReset Then
                            ' Do things by hand for the nuance of reset
                            Dim size As Integer = Marshal.SizeOf(StreamId) + StreamId.dwStreamNameSize
                            ' The array has size + 1 elements, but only the first size bytes are
                            ' written.
                            Dim NewBuffer As Byte() = New Byte(size + 1 - 1) {}
                            bytesToCopy = BitConverter.GetBytes(StreamId.dwStreamId)
                            offset = 0
                            bytesToCopy.CopyTo(NewBuffer, offset)
                            offset += bytesToCopy.Length
                            bytesToCopy = BitConverter.GetBytes(StreamId.dwStreamAttributes)
                            bytesToCopy.CopyTo(NewBuffer, offset)
                            offset += bytesToCopy.Length
                            bytesToCopy = BitConverter.GetBytes(StreamId.size)
                            bytesToCopy.CopyTo(NewBuffer, offset)
                            offset += bytesToCopy.Length
                            bytesToCopy = BitConverter.GetBytes(StreamId.dwStreamNameSize)
                            bytesToCopy.CopyTo(NewBuffer, offset)
                            offset += bytesToCopy.Length
                            If StreamId.dwStreamNameSize Then
                                bytesToCopy = Encoding.Unicode.GetBytes(FileStreamName)
                                bytesToCopy.CopyTo(NewBuffer, offset)
                                offset += bytesToCopy.Length
                            End If
                            BufferToWrite = NewBuffer
                            SizeToWrite = size
                        End If

                        ' This is a copy.  Keep all headers
                        m_FileStream.Write(BufferToWrite, 0, SizeToWrite)
                        BytesToWrite -= TotalHeaderBytes
                    ElseIf (m_StreamNumber > 1) OrElse (StreamId.dwStreamId = StreamIds.AlternateDataStreams) Then
                        ' This is a create.  Create a new stream
                        If Not m_FileStream Is Nothing Then
                            ' The previous stream is flushed and closed before its fields are
                            ' replaced, so its buffered data is written out first.
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Flushing prior stream.")
                            m_FileStream.Flush()
                            m_FileStream.Close()
                            m_FileStream = Nothing
                            m_FileHandle = Nothing
                        End If

                        ' post destination code
                        If FileStreamName.EndsWith(":$DATA") Then FileStreamName = FileStreamName.Substring(0, FileStreamName.Length - ":$DATA".Length)
                        ' Stream names arrive as ":name:$DATA". The suffix is dropped and the rest
                        ' appended to the file path, so ":notes:$DATA" becomes "path:notes".
                        FileStreamName = m_FilePathInfo.InternalPath(False) & FileStreamName
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Opening stream={0}", FileStreamName))

                        ' We already opened the 1st stream before entering this routine.  The prefilled settings are the same
                        ' as this routine would use.
                        m_FileHandle = CreateFile(FileStreamName, m_OpenDesiredAccess, m_OpenShareMode, m_ptrOpenSecurityAttributes, CreationFlags.OPEN_ALWAYS, m_OpenFlagsAndAttributes,
                        System.IntPtr.Zero)
                        ' An invalid handle ends the call with False, with the Win32 error kept in
                        ' m_LastError.
                        If m_FileHandle.IsInvalid Then
                            m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                            Exit Try
                        End If

                        m_LastError = 0
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Creating new FileStream.")
                        ' The new handle is wrapped with a 65536-byte buffer. It is opened for
                        ' asynchronous I/O when the stored flags include Overlapped.
                        m_FileStream = New IO.FileStream(m_FileHandle, FileAccess.Write, 65536, (m_OpenFlagsAndAttributes And CreationFlags.Overlapped) <> 0)
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Stream Type={0}", m_FileStream.GetType.ToString))
                    End If
                End If   ' case false
            Else
                ' A block without a header continues the current stream, so it is passed to
                ' WriteBlockInternal.
                OverwriteSecurity = True
            End If

            ' Security bytes are collected only while a backup-and-copy security stream is active.
            ' The first chunk is copied from the block start, header included; later chunks are
            ' appended from ByteCount.
            If m_SecurityStream IsNot Nothing AndAlso m_BytesInSecurityStream >= 0 Then
                If m_BytesInSecurityStream = 0 Then
                    Array.Copy(Buffer, Index, m_SecurityStream, 0, TotalBytes - Index)
                    m_BytesInSecurityStream = TotalBytes - Index
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Saved {0:n0} bytes of {1:n0} for m_SecurityStream", m_BytesInSecurityStream, m_SecurityStream.Length))
                Else
                    Array.Copy(Buffer, ByteCount, m_SecurityStream, m_BytesInSecurityStream, TotalBytes - ByteCount)
                    m_BytesInSecurityStream += (TotalBytes - ByteCount)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Added {0:n0} bytes of {1:n0} to m_SecurityStream", TotalBytes - ByteCount, m_SecurityStream.Length))
                End If
            End If

            If OverwriteSecurity Then
                ' The payload from ByteCount to the block end goes to the writer. A failed write
                ' leaves the result False.
                If Not WriteBlockInternal(Buffer, ByteCount, TotalBytes - ByteCount, (BlockType And sectDescFlags.EndOfStream) <> 0) Then Exit Try
            Else
                ' Skipped payload still counts against the stream's remaining bytes. Unless the
                ' file is EFS, it also feeds the running hash, which is finalised on the
                ' EndOfStream block.
                If m_UseBackupWrite OrElse m_ProcessingBkupReadBuf Then
                    m_BytesLeftInStream -= TotalBytes - ByteCount
                End If
                If CalculateCRC AndAlso (Not m_IsEFSFileFormat) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipping {0:n0} bytes in stream", TotalBytes - ByteCount))
                    If (BlockType And sectDescFlags.EndOfStream) <> 0 Then
                        m_clsHash.CalculateFinalBlock(Buffer, ByteCount, TotalBytes - ByteCount)
                    Else
                        m_clsHash.CalculateBlock(Buffer, ByteCount, TotalBytes - ByteCount)
                    End If
                End If
            End If

            ' NumBytesWritten counts the whole block, including headers and skipped bytes.
            ' DataBytesWritten counts it only while the current stream is primary.
            NumBytesWritten += NumBytesToWrite
            If m_PrimaryStream Then DataBytesWritten += NumBytesToWrite
            WriteBlock = True
        Catch ex As Exception
            ' After disposal the exception is swallowed and the function returns False.
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex)
                m_LastException = cMELRADEX.MELRADEXErr_LastException
                Throw
            End If
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumBytesWritten={0:n0}, DataBytesWritten={1:n0}", NumBytesWritten, DataBytesWritten))
            cMELRADEX.MELRADEX_RoutinePop(ModuleEntered)
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the file hash by reading the file back with a fresh hash. The result is stored in
    ''' RequestInfo.HashValue, and the bytes read are added to FileCopyStatus.BytesCopied. Returns
    ''' False if a read fails; exceptions are rethrown.
    ''' </summary>
    Private Function ReReadForCRC(ByVal RequestInfo As MELRADEXFileUtility, ByVal HashProvider As MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider, ByVal FileCopyStatus As FileActionStatus) As Boolean
        Dim ModuleEntered As Integer, NumBytesRead As Integer
        ReReadForCRC = False
        Try
            ' This functionality is needed to find changed bytes after a read/write
            ModuleEntered = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReReadForCRC", MELRADEXMsgManager4.DebugLvls.VerboseDebugging)
            Dim NewBuffer As Byte()
            ' FC needs to read the same size as the buffer as source.
            If m_FilePathInfo.IsUNC OrElse m_FilePathInfo.IsURL Then
                NewBuffer = New Byte(524288) {}
            Else
                NewBuffer = New Byte(2097152) {}
            End If

            EOF = False
            ' Unless Flags has the bit with value 16 set, reading restarts at position 0. A stream
            ' that cannot seek raises NotSupportedException instead.
            If (RequestInfo.Flags And 16) = 0 AndAlso m_FileStream.Position <> 0 Then
                If Not m_FileStream.CanSeek() Then Throw New NotSupportedException("Repositioning not supported for this file.")
                m_FileStream.Position = 0
            End If
            ' The hash is enabled and restarted, and delta support is turned off, before the read
            ' loop.
            CalculateCRC = True
            InitializeNewHash(HashProvider)
            m_DeltaSupport = False
            ' The loop stops on a zero-byte read or once EndOfStream is set.
            Do
                If Not ReadBlock(NewBuffer, 0, NewBuffer.Length, NumBytesRead, 0, 0) Then Exit Try
                ' This advances by the number of bytes read in each block.
                FileCopyStatus.BytesCopied += NumBytesRead
            Loop While NumBytesRead > 0 AndAlso (Not EndOfStream)
            RequestInfo.HashValue = m_clsHash.Value.Bytes
            ReReadForCRC = True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ModuleEntered)
        End Try
    End Function

    ''' <summary>
    ''' Dispatches one utility request on the open file, taking the result from the chosen helper.
    ''' Unknown requests and any caught exception set ERROR_INVALID_FUNCTION, leaving the result
    ''' False. In Finally, the request's ErrorCode takes m_LastError only if a helper has not
    ''' already set its own code.
    ''' </summary>
    Public Function FileUtility(ByVal RequestInfo As ZendaTec.MELRADEXFileUtility, ByVal CopyStats As CopyStats, ByVal HashProvider As MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider, ByVal FileCopyStatus As FileActionStatus, Optional ByVal Request As FileTaskRequest = Nothing, Optional ByVal ActnPath As ActionPath = Nothing) As Boolean
        Dim ModuleEntered As Integer
        Try
            If Not String.IsNullOrEmpty(TraceLogId) Then
                cMELRADEX.LogTaskId = TraceLogId
            End If

            ModuleEntered = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FileUtility", MELRADEXMsgManager4.DebugLvls.VerboseDebugging)
            m_LastError = 0
            RequestInfo.ErrorCode = 0
            IOStart()
            Select Case RequestInfo.Request
                Case MELRADEX_File_Utility_Req.SetFilePosition
                    FileUtility = SetFilePosition(RequestInfo.FileOffset, RequestInfo.MoveMethod)
                Case MELRADEX_File_Utility_Req.CloseFile
                    ' With a super-open request and the CloseFromBackup flag, CloseSuccess handles
                    ' the close. It receives a backup folder only when Request and ActnPath are
                    ' both present and a backup folder is configured.
                    If (m_FileRequest2 IsNot Nothing) AndAlso ((RequestInfo.Flags And MELRADEXFileUtility.CloseFromBackup) <> 0) Then
                        ' Super primary is open so defer close to set time, file notify, free buffer.
                        If Not m_IsFtp Then
                            Dim BackupFolder As MELRADEXPathInfo = Nothing
                            ' Deletion will occur if waiting on the buffer allocation to be honored.
                            If ((Not Request Is Nothing) AndAlso (Not ActnPath Is Nothing)) AndAlso Len(ActnPath.BackupFolder) > 0 Then
                                ' The configured backup folder, passed through
                                ' MELRADEX_NoBackslashAtEnd, is joined with the request's
                                ' subfolder.
                                BackupFolder = New MELRADEXPathInfo(cMELRADEX.MELRADEX_NoBackslashAtEnd(ActnPath.BackupFolder, "") & Request.Subfolder)
                            End If
                            FileUtility = CloseSuccess(RequestInfo, CopyStats, BackupFolder, ActnPath)

                            ' For these product categories, the file request's creation time is
                            ' copied into the super-open parameters only when none has been set
                            ' yet, that is, when it is zero.
                            If (cMELRADEX.ProductCategory = ProductCategories.SPExecute OrElse cMELRADEX.ProductCategory = ProductCategories.SPInfinity OrElse
                                cMELRADEX.ProductCategory = ProductCategories.SPBridge) AndAlso
                                ((Not ActnPath Is Nothing) AndAlso
                                (Not ActnPath.SuperOpenParams Is Nothing) AndAlso ActnPath.SuperOpenParams.NewCreationTime = 0) Then
                                ActnPath.SuperOpenParams.NewCreationTime = m_FileRequest2.NewCreationTime
                            End If
                        Else
                            ' FTP transfers close through the FTP class and return True at once.
                            ' Finally still records the error code and pops the routine.
                            m_FtpClass.CloseFile(True, CopyStats, JobState, False, m_FileRequest2.NewLastWriteTime)
                            Return True
                        End If
                    Else
                        If Not m_IsFtp Then
                            ' An ordinary close, telling CloseFile whether the request came from
                            ' the primary close.
                            CloseFile(CopyStats, ((RequestInfo.Flags And MELRADEXFileUtility.CloseFromPrimaryClose) <> 0))
                            FileUtility = True
                        Else
                            m_FtpClass.CloseFile(False, CopyStats, JobState, (RequestInfo.Flags And MELRADEXFileUtility.CloseFromPrimaryClose) <> 0, Nothing)
                            Return True
                        End If
                    End If
                Case MELRADEX_File_Utility_Req.SetFileTime
                    FileUtility = SetFileTime(RequestInfo, CopyStats)
                Case MELRADEX_File_Utility_Req.GetStats
                    FileUtility = GetStatistics(RequestInfo)
                Case MELRADEX_File_Utility_Req.ReReadForCRC

                    ' CalculateCRC is forced on for the re-read and restored afterwards, even if
                    ' the re-read throws. A failure that leaves no code of its own is reported
                    ' with the abort code.
                    Dim SaveCalcCRC As Boolean = CalculateCRC
                    CalculateCRC = True
                    Try
                        FileUtility = ReReadForCRC(RequestInfo, HashProvider, FileCopyStatus)
                    Finally
                        CalculateCRC = SaveCalcCRC
                    End Try
                    If FileUtility = False AndAlso RequestInfo.ErrorCode = 0 Then RequestInfo.ErrorCode = FileCatalyst_AbortingTransfer
                Case Else
                    m_LastError = APIErrors.ERROR_INVALID_FUNCTION
            End Select
            Exit Try
        Catch ex As Exception
            ' Exceptions are not rethrown here; they become an invalid-function error on the
            ' request.
            If Not disposedValue Then MELRADEX_AssertErrAttach(ex)
            m_LastError = APIErrors.ERROR_INVALID_FUNCTION
        Finally
            If RequestInfo.ErrorCode = 0 Then RequestInfo.ErrorCode = CInt(m_LastError)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Exiting with ErrorCode={0}, FileUtility={1}", RequestInfo.ErrorCode, FileUtility))

            ' IOComplete is called only when a file path is known.
            If m_FilePathInfo IsNot Nothing Then IOComplete(m_FilePathInfo.DriveOrShare)
            cMELRADEX.MELRADEX_RoutinePop(ModuleEntered)
        End Try
    End Function

    ''' <summary>
    ''' Sets whichever of the creation, last-access and last-write times RequestInfo.Flags selects.
    ''' Each selected 64-bit time is split into the high and low halves of its FILETIME. A failed
    ''' API call returns False and leaves the Win32 error in m_LastError; exceptions are rethrown
    ''' unless the object is disposed.
    ''' </summary>
    Private Function SetFileTime(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats) As Boolean
        Dim ModuleEntered As Integer
        Dim lpCreateFile As ComTypes.FILETIME = Nothing
        Dim lpLastAccessFile As ComTypes.FILETIME = Nothing
        Dim lpLastWriteFile As ComTypes.FILETIME = Nothing
        Dim RestoreFile As SafeFileHandle = Nothing
        SetFileTime = False
        Try
            ModuleEntered = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetFileTime")
            IOStart()
            If ((RequestInfo.Flags And SetCreationTime) <> 0) Then
                lpCreateFile = New ComTypes.FILETIME()
                MELRADEX_LongToIntegers(lpCreateFile.dwHighDateTime, lpCreateFile.dwLowDateTime, RequestInfo.CreationTime)
            End If
            If ((RequestInfo.Flags And SetLastAccessTime) <> 0) Then
                lpLastAccessFile = New ComTypes.FILETIME()
                MELRADEX_LongToIntegers(lpLastAccessFile.dwHighDateTime, lpLastAccessFile.dwLowDateTime, RequestInfo.LastAccessTime)
            End If
            If ((RequestInfo.Flags And SetLastWriteTime) <> 0) Then
                lpLastWriteFile = New ComTypes.FILETIME()
                MELRADEX_LongToIntegers(lpLastWriteFile.dwHighDateTime, lpLastWriteFile.dwLowDateTime, RequestInfo.LastWriteTIme)
            End If

            ' For EFS-format files, the data handle is closed first and the file is reopened with
            ' write-attributes access and backup semantics; Finally closes that handle. Other
            ' files use the handle already open.
            If m_IsEFSFileFormat Then
                CloseFile(CopyStats)
                RestoreFile = CreateFile(m_FilePathInfo.InternalPath(False), AccessFlags.WriteAttributes, ShareFlags.Read Or ShareFlags.Write, IntPtr.Zero, CreationFlags.OPEN_EXISTING, CreationFlags.BackupSemantics, IntPtr.Zero)
            Else
                RestoreFile = m_FileHandle
            End If
            If Not MELRADEXEnumLib.WinAPIs.SetFileTime(RestoreFile, lpCreateFile, lpLastAccessFile, lpLastWriteFile) Then
                m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SetFileTime error={0:x} {1}", m_LastError, DecodeAPIError(CInt(m_LastError))))
                Exit Try
            Else
                SetFileTime = True
            End If
        Catch ex As Exception
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex)
                Throw
            End If
        Finally
            If m_IsEFSFileFormat Then RestoreFile.Close()
            If m_FilePathInfo IsNot Nothing Then IOComplete(m_FilePathInfo.DriveOrShare)
            cMELRADEX.MELRADEX_RoutinePop(ModuleEntered)
        End Try
    End Function

End Class
