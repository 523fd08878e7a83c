Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports MELRADEXEnumLib.WinAPIs

''' <summary>
''' A file read or written with Windows' backup functions (BackupRead, BackupWrite, BackupSeek): all its streams
''' (data, alternate data, security, sparse blocks), each after its WIN32_STREAM_ID header and name. Reading
''' tracks the stream it is in; on opening for reading it counts the streams and their bytes.
''' </summary>
Friend Class MELRADEXBackupStream
    Inherits Stream

    ''' <summary>
    ''' The WIN32_STREAM_ID header before each stream's name is 20 bytes: a 4-byte id, 4-byte
    ''' attributes, an 8-byte size and a 4-byte name length, at offsets 0, 4, 8 and 16.
    ''' </summary>
    Private Const HeaderSize As Integer = 20
    Private ReadOnly m_Handle As SafeFileHandle
    ''' <summary>
    ''' True when any of the three security flags was set; it is passed to every BackupRead and
    ''' BackupWrite call as the process-security argument.
    ''' </summary>
    Private ReadOnly m_ProcessSecurity As Boolean
    Private ReadOnly m_Access As FileAccess
    ''' <summary>
    ''' The backup context Windows fills in on the first call and reuses after that; zero means no
    ''' call has been made yet, and Restart frees and clears it.
    ''' </summary>
    Private m_Context As IntPtr
    ''' <summary>
    ''' The sum of headers, names and data counted by CountStreams; it stays 0 for a stream not
    ''' opened for reading.
    ''' </summary>
    Private m_Length As Long
    ''' <summary>
    ''' Bytes passed through Read, Write, Seek and SkipToNextStream, header bytes included.
    ''' </summary>
    Private m_Position As Long
    ''' <summary>
    ''' Data bytes still unread in the current stream; at 0 the next Read takes a new header first.
    ''' </summary>
    Private m_LeftInStream As Long

    Public ReadOnly Property LastError As APIErrors
    Public ReadOnly Property NumberOfStreams As Integer
    Public ReadOnly Property HasNonDataStreams As Boolean
    Public ReadOnly Property ReparsePointFound As Boolean
    ''' <summary>The stream being read, its name, size and how much of its data was read.</summary>
    Public ReadOnly Property StreamId As StreamIds
    Public ReadOnly Property StreamName As String = ""
    Public ReadOnly Property StreamSize As Long
    Public ReadOnly Property StreamPosition As Long
    ''' <summary>The header bytes (WIN32_STREAM_ID and name) at the start of the last block read.</summary>
    Public ReadOnly Property HeaderBytesInLastBuffer As Integer

    Public Sub New(Handle As SafeFileHandle, RemoveCompression As Boolean, CopySecurity As Boolean, BackupSecurity As Boolean, RestoreSecurity As Boolean,
                   Unused As Boolean, IsEFS As Boolean, Access As FileAccess, TraceLogId As Integer)
        m_Handle = Handle
        m_Access = Access
        m_ProcessSecurity = CopySecurity OrElse BackupSecurity OrElse RestoreSecurity
        ' Only read streams are counted, because counting walks the whole file once and then
        ' restarts the context.
        If Access = FileAccess.Read Then CountStreams()
    End Sub

    ' Walks the headers, skipping each stream's data, to count the streams and bytes; then starts again.
    Private Sub CountStreams()
        Dim Header As WIN32_STREAM_ID
        Do While ReadHeader(Header, Nothing)
            _NumberOfStreams += 1
            If Header.dwStreamId <> StreamIds.Data Then _HasNonDataStreams = True
            If Header.dwStreamId = 8 Then _ReparsePointFound = True
            ' Example: a data stream of 1000 bytes with no name adds 20 + 0 + 1000 = 1020 to
            ' m_Length.
            m_Length += HeaderSize + Header.dwStreamNameSize + Header.Size
            ' Skipping the data means the count never reads file content; a failed seek ends the
            ' count early, keeping what was summed so far.
            If Not Seek(Header.Size) Then Exit Do
        Loop
        ' Releases the context and zeroes the positions, so the first Read starts at the first
        ' header.
        Restart()
    End Sub

    ' Reads the next stream header and name; False at the end of the file or on an error (LastError).
    Private Function ReadHeader(ByRef Header As WIN32_STREAM_ID, ByRef Name As String) As Boolean
        Dim Bytes(HeaderSize - 1) As Byte
        Dim Count As Integer
        If Not BackupRead(m_Handle, Bytes, HeaderSize, Count, False, m_ProcessSecurity, m_Context) Then
            _LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
            Return False
        End If
        ' A successful read of fewer than 20 bytes means the backup data has ended; LastError
        ' keeps its old value.
        If Count < HeaderSize Then Return False
        Header = New WIN32_STREAM_ID With {.dwStreamId = CType(BitConverter.ToInt32(Bytes, 0), StreamIds), .dwStreamAttributes = CType(BitConverter.ToInt32(Bytes, 4), StreamAttributes),
                                           .Size = BitConverter.ToInt64(Bytes, 8), .dwStreamNameSize = BitConverter.ToInt32(Bytes, 16)}
        Name = ""
        If Header.dwStreamNameSize > 0 Then
            Dim NameBytes(Header.dwStreamNameSize - 1) As Byte
            ' The name is read in a second call, its length in bytes taken from the header, and it
            ' is decoded as UTF-16, so 10 bytes give 5 characters.
            BackupRead(m_Handle, NameBytes, Header.dwStreamNameSize, Count, False, m_ProcessSecurity, m_Context)
            Name = Text.Encoding.Unicode.GetString(NameBytes, 0, Count)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True at once for 0, so no BackupSeek is made; otherwise the count is split into low
    ''' and high 32-bit halves, so &amp;H100000005 gives low 5 and high 1.
    ''' </summary>
    Private Overloads Function Seek(Bytes As Long) As Boolean
        Dim Low As Integer, High As Integer
        Return Bytes = 0 OrElse BackupSeek(m_Handle, CInt(Bytes And &HFFFFFFFFL), CInt(Bytes >> 32), Low, High, m_Context)
    End Function

    ' Ends the backup context and starts reading from the first stream again.
    Private Sub Restart()
        Dim Count As Integer
        ' BackupRead with bAbort True releases the context Windows allocated; it is skipped when
        ' no call has been made yet.
        If m_Context <> IntPtr.Zero Then BackupRead(m_Handle, Nothing, 0, Count, True, m_ProcessSecurity, m_Context)
        m_Context = IntPtr.Zero
        m_Position = 0
        m_LeftInStream = 0
        _StreamPosition = 0
    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        ' Reset on every call so callers can tell whether this buffer begins with a header.
        _HeaderBytesInLastBuffer = 0
        ' At a stream boundary the header is read and rebuilt as bytes, so the returned bytes keep
        ' the header, name, then data layout of backup data.
        If m_LeftInStream = 0 Then
            Dim Header As WIN32_STREAM_ID, Name As String = Nothing
            If Not ReadHeader(Header, Name) Then Return 0
            _StreamId = Header.dwStreamId
            _StreamName = Name
            _StreamSize = Header.Size
            _StreamPosition = 0
            m_LeftInStream = Header.Size
            Dim HeaderBytes(HeaderSize + Header.dwStreamNameSize - 1) As Byte
            BitConverter.GetBytes(CInt(Header.dwStreamId)).CopyTo(HeaderBytes, 0)
            BitConverter.GetBytes(CInt(Header.dwStreamAttributes)).CopyTo(HeaderBytes, 4)
            BitConverter.GetBytes(Header.Size).CopyTo(HeaderBytes, 8)
            BitConverter.GetBytes(Header.dwStreamNameSize).CopyTo(HeaderBytes, 16)
            Text.Encoding.Unicode.GetBytes(Name).CopyTo(HeaderBytes, HeaderSize)
            ' Example: count 100 and a 10-byte name make a 30-byte header, so 30 bytes are copied
            ' and 70 remain for data; a count below the header length copies only that many header
            ' bytes.
            _HeaderBytesInLastBuffer = Math.Min(HeaderBytes.Length, count)
            Array.Copy(HeaderBytes, 0, buffer, offset, HeaderBytesInLastBuffer)
            offset += HeaderBytesInLastBuffer
            count -= HeaderBytesInLastBuffer
        End If
        Dim Wanted As Integer = CInt(Math.Min(count, m_LeftInStream))
        ' The array has at least one element, so it exists even when no data is wanted; Got then
        ' stays 0.
        Dim Bytes(Math.Max(Wanted, 1) - 1) As Byte
        Dim Got As Integer
        ' A failed data read throws with the Windows error code, while a failed header read above
        ' just returns 0.
        If Wanted > 0 AndAlso Not BackupRead(m_Handle, Bytes, Wanted, Got, False, m_ProcessSecurity, m_Context) Then
            _LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
            Throw New IOException("BackupRead failed.", CInt(LastError))
        End If
        Array.Copy(Bytes, 0, buffer, offset, Got)
        m_LeftInStream -= Got
        _StreamPosition += Got
        m_Position += HeaderBytesInLastBuffer + Got
        ' Returns header bytes plus data bytes; it returns 0 when no further header could be read.
        Return HeaderBytesInLastBuffer + Got
    End Function

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        ' The bytes are copied into a fresh array starting at 0 because BackupWrite is given the
        ' whole array, not an offset.
        Dim Bytes(count - 1) As Byte
        Array.Copy(buffer, offset, Bytes, 0, count)
        Dim Written As Integer
        If Not BackupWrite(m_Handle, Bytes, count, Written, False, m_ProcessSecurity, m_Context) Then
            _LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
            Throw New IOException("BackupWrite failed.", CInt(LastError))
        End If
        m_Position += Written
    End Sub

    ''' <summary>Skips the rest of the stream being read.</summary>
    Public Sub SkipToNextStream()
        ' When the seek fails nothing changes, so the next Read carries on inside the same stream.
        If Seek(m_LeftInStream) Then
            m_Position += m_LeftInStream
            m_LeftInStream = 0
        End If
    End Sub

    ''' <summary>Starts reading again at the start of the stream Id named Name.</summary>
    Public Sub RepositionToStream(Id As StreamIds, Name As String, FromSeed As Boolean)
        ' The search always begins again at the first stream, so it can move backwards as well as
        ' forwards.
        Restart()
        Dim Header As WIN32_STREAM_ID, HeaderName As String = Nothing
        Do While ReadHeader(Header, HeaderName)
            ' A Nothing name matches only a stream whose name is empty, such as the main data
            ' stream.
            If Header.dwStreamId = Id AndAlso HeaderName = If(Name, "") Then
                _StreamId = Id
                _StreamName = HeaderName
                _StreamSize = Header.Size
                m_LeftInStream = Header.Size
                ' Position counts only the header and name just passed; the data is left for Read,
                ' which sees m_LeftInStream above 0 and so reads no header.
                m_Position += HeaderSize + Header.dwStreamNameSize
                Return
            End If
            m_Position += HeaderSize + Header.dwStreamNameSize + Header.Size
            If Not Seek(Header.Size) Then Exit Do
        Loop
        ' Reached at the end of the data or when a seek fails; the context stays open wherever the
        ' search stopped.
        Throw New IOException("Stream " & Name & " not found.")
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Releases the backup context; the file handle itself is not closed here.
        Restart()
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return m_Access = FileAccess.Read
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            ' Any access other than Read, ReadWrite included, counts as writing.
            Return m_Access <> FileAccess.Read
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return m_Length
        End Get
    End Property

    ''' <summary>Bytes read or written, headers included; it can't be set (Seek moves forward within the stream being read).</summary>
    Public Overrides Property Position As Long
        Get
            Return m_Position
        End Get
        Set(value As Long)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Overrides Sub Flush()
    End Sub

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        ' Only forward moves within the current stream's unread data are allowed; with 500 bytes
        ' left, Seek(200, Current) leaves 300 and returns the new Position.
        If origin <> SeekOrigin.Current OrElse offset < 0 OrElse offset > m_LeftInStream OrElse Not Seek(offset) Then Throw New NotSupportedException()
        m_LeftInStream -= offset
        _StreamPosition += offset
        m_Position += offset
        Return m_Position
    End Function

    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub
End Class
