Option Strict On
Imports Microsoft.Win32.SafeHandles
Imports DorleTra
Imports ZendaTec
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.WinAPIs

Partial Friend Class FileIOItem

    ''' <summary>Write run asynchronously, one call for each destination of a block.</summary>
    Public Delegate Function AsyncWrite(ByVal Buffer As Byte(), ByVal NumBytesToWrite As Integer, ByRef NumBytesWritten As Integer, ByVal TaskId As Integer,
                                        ByVal BlockType As FileBuffer.sectDescFlags, ByVal SequenceNumber As Long, ByRef HdrBytesInBuffer As Integer) As Boolean

    ''' <summary>The items in use, by FileIOGuid: a request names an open file by it.</summary>
    Private Shared ReadOnly s_Items As New Dictionary(Of Guid, FileIOItem)

    Private m_TotalFileSize As Long
    Private m_TimeOfOpen As Double
    Private m_UseOverlapped As Boolean
    Private m_SparseFile As Boolean
    Private m_PreserveOutputFile As Boolean
    Private m_RDCSupported As Boolean = True
    Private m_DeltaPath As MELRADEXPathInfo
    Private m_DestLock As SafeFileHandle
    Private m_FilePathInfo_PreVSS As MELRADEXPathInfo
    Private m_MELRADEXDelta As MELRADEXDelta
    Private m_DataBlockSize As Integer

    Private Sub New(ByVal JobState As JobStateItem, ByVal OriginFileTaskId As Guid, ByVal DataBlockSize As Integer)
        ModuleName = "FileIOItem"
        Me.JobState = JobState
        Me.OriginFileTaskId = OriginFileTaskId
        m_DataBlockSize = DataBlockSize
        FileIOGuid = Guid.NewGuid
        m_FileHandle = New SafeFileHandle(IntPtr.Zero, False)
    End Sub

    ''' <summary>A new item of the task OriginFileTaskId, kept under its FileIOGuid until DisposeFileIOClass.</summary>
    Public Shared Function CreateFileIOItem(ByVal JobState As JobStateItem, ByVal OriginFileTaskId As Guid, ByVal DataBlockSize As Integer,
                                            Optional ByVal ThreadPoolClass As FileIOService.ThreadPoolItem = Nothing) As FileIOItem
        Dim Item As New FileIOItem(JobState, OriginFileTaskId, DataBlockSize) With {.CurThreadPoolItem = ThreadPoolClass}
        SyncLock s_Items
            s_Items.Add(Item.FileIOGuid, Item)
        End SyncLock
        Return Item
    End Function

    ''' <summary>The item FileIOGuid names; Nothing when it is gone.</summary>
    Public Shared Function GetFileIOClass(ByVal FileIOGuid As Guid, ByVal ThreadPoolClass As FileIOService.ThreadPoolItem) As FileIOItem
        Dim Item As FileIOItem = Nothing
        SyncLock s_Items
            s_Items.TryGetValue(FileIOGuid, Item)
        End SyncLock
        If Item IsNot Nothing AndAlso ThreadPoolClass IsNot Nothing Then Item.CurThreadPoolItem = ThreadPoolClass
        Return Item
    End Function

    ''' <summary>Closes and forgets an item; Nothing is ignored.</summary>
    Public Shared Sub DisposeFileIOClass(ByVal Item As FileIOItem)
        If Item Is Nothing Then Return
        SyncLock s_Items
            s_Items.Remove(Item.FileIOGuid)
        End SyncLock
        Item.Dispose()
    End Sub

    Public Shared Sub DisposeFileIOClass(ByVal FileIOGuid As Guid)
        DisposeFileIOClass(GetFileIOClass(FileIOGuid, Nothing))
    End Sub

    ''' <summary>Closes the items of a job.</summary>
    Public Shared Sub ReleaseFileIOForJob(ByVal JobState As JobStateItem)
        For Each Item As FileIOItem In ItemsWhere(Function(i) i.JobState Is JobState)
            DisposeFileIOClass(Item)
        Next
    End Sub

    ''' <summary>Closes the items of a task.</summary>
    Public Shared Sub ReleaseFileIOForFileTaskId(ByVal OriginFileTaskId As Guid)
        For Each Item As FileIOItem In ItemsWhere(Function(i) i.OriginFileTaskId = OriginFileTaskId)
            DisposeFileIOClass(Item)
        Next
    End Sub

    Private Shared Function ItemsWhere(ByVal Test As Func(Of FileIOItem, Boolean)) As List(Of FileIOItem)
        SyncLock s_Items
            Return s_Items.Values.Where(Test).ToList()
        End SyncLock
    End Function

    ''' <summary>The items of a job that hold a file open.</summary>
    Public Shared Function OpenItems(ByVal JobState As JobStateItem) As List(Of FileIOItem)
        Return ItemsWhere(Function(i) i.JobState Is JobState AndAlso i.m_FileStream IsNot Nothing)
    End Function

    ''' <summary>The items in use, one line each, for the service's status trace.</summary>
    Public Shared ReadOnly Property TraceClassList As String
        Get
            SyncLock s_Items
                Return String.Join(Environment.NewLine, s_Items.Values.Select(Function(i) String.Format("FileIOGuid={0}, OriginFileTaskId={1}, Path={2}", i.FileIOGuid, i.OriginFileTaskId, i.FilePath)))
            End SyncLock
        End Get
    End Property

    ''' <summary>The hash the copies are checked with when the request names none.</summary>
    Public Shared ReadOnly Property BestHashProvider As MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider
        Get
            Return MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.HighestSupported
        End Get
    End Property

    ''' <summary>What an archive entry's name ("name~0012A.~~A", see ArchiveBuildName) says it is; a folder entry carries no letter.</summary>
    Public Shared Function ArchiveExtractType(ByVal FileName As String) As ArchInternalTypes
        Dim Name As String = If(FileName, "")
        If Not Name.EndsWith(".~~A") Then Return ArchInternalTypes.None
        Dim Mark As Integer = Name.LastIndexOf("~"c, Name.Length - 5)
        If Mark < 0 Then Return ArchInternalTypes.None
        Select Case Name.Substring(Mark + 1, Name.Length - 4 - Mark - 1).TrimStart("0123456789".ToCharArray())
            Case "F" : Return ArchInternalTypes.Moved
            Case "A" : Return ArchInternalTypes.Deleted
            Case "D" : Return ArchInternalTypes.Opened
            Case "C" : Return ArchInternalTypes.Closed
            Case "B" : Return ArchInternalTypes.RefreshPrior
            Case "R" : Return ArchInternalTypes.Renamed
            Case "P" : Return ArchInternalTypes.Added
            Case "" : Return ArchInternalTypes.IntArchDir
            Case Else : Return ArchInternalTypes.None
        End Select
    End Function

    Public ReadOnly Property FileIOGuid As Guid
    ''' <summary>The privileges of the thread the item's file is used on.</summary>
    Public Property CurThreadPoolItem As FileIOService.ThreadPoolItem
    Public ReadOnly Property JobState As JobStateItem
    Public ReadOnly Property OriginFileTaskId As Guid
    ''' <summary>The trace task id the item logs under.</summary>
    Public Property TraceLogId As String
    ''' <summary>The computer of the path the item has open.</summary>
    Public Property PathServerName As String
    ''' <summary>Sequence number of the last block written.</summary>
    Public Property LastWriteBlockSeqNumber As Long
    ''' <summary>True while the item computes the hash of what it reads or writes.</summary>
    Public Property CalculateCRC As Boolean
    ''' <summary>True once the last read reached the end of the file.</summary>
    Public Property EOF As Boolean

    Public ReadOnly Property LastError As APIErrors
        Get
            Return m_LastError
        End Get
    End Property

    Public Property LastMELRADEXException As MELRADEXException
        Get
            Return m_LastException
        End Get
        Set(value As MELRADEXException)
            m_LastException = value
        End Set
    End Property

    Public ReadOnly Property IsFtp As Boolean
        Get
            Return m_IsFtp
        End Get
    End Property

    Public ReadOnly Property IsEFS As Boolean
        Get
            Return m_IsEFSFileFormat
        End Get
    End Property

    Public ReadOnly Property UsingBackupRead As Boolean
        Get
            Return m_UseBackupRead
        End Get
    End Property

    Public ReadOnly Property CanWriteStreams As Boolean
        Get
            Return m_CanWriteStreams
        End Get
    End Property

    Public ReadOnly Property FilePath As String
        Get
            Return If(m_FilePathInfo Is Nothing, "", m_FilePathInfo.FullPath)
        End Get
    End Property

    Public ReadOnly Property FileStream As IO.Stream
        Get
            Return m_FileStream
        End Get
    End Property

    Public ReadOnly Property FileHandle As SafeFileHandle
        Get
            Return m_FileHandle
        End Get
    End Property

    ''' <summary>The delta (RDC) class of the open file; Nothing when the copy uses no deltas.</summary>
    Public ReadOnly Property DeltaClass As MELRADEXDelta
        Get
            Return m_MELRADEXDelta
        End Get
    End Property

    Public ReadOnly Property DeltaPath As MELRADEXPathInfo
        Get
            Return m_DeltaPath
        End Get
    End Property

    ''' <summary>How many reads and writes the item made since it opened the file.</summary>
    Public ReadOnly Property NumberOfIOs As Integer
        Get
            Return m_NumIOs
        End Get
    End Property

    ''' <summary>Bytes written of the data stream, and of all streams.</summary>
    Public ReadOnly Property DataStreamSum As Long
        Get
            Return m_DataStreamBytesWritten
        End Get
    End Property

    Public ReadOnly Property AllStreamsSum As Long
        Get
            Return m_AllStreamsBytesWritten
        End Get
    End Property

    ''' <summary>The size of the open file, as it was opened.</summary>
    Public ReadOnly Property CurrentFileSize As Long
        Get
            Return m_TotalFileSize
        End Get
    End Property

    Public ReadOnly Property SnapshotExpireSeconds As Integer
        Get
            Return _SnapshotExpireSeconds
        End Get
    End Property

    ''' <summary>The hash of the file, once the last block has been hashed.</summary>
    Public ReadOnly Property HashValue As Byte()
        Get
            Return If(m_clsHash Is Nothing, Nothing, m_clsHash.Value.Bytes)
        End Get
    End Property

    Public ReadOnly Property HashValueString As String
        Get
            Dim Bytes As Byte() = HashValue
            Return If(Bytes Is Nothing, "", BitConverter.ToString(Bytes).Replace("-", ""))
        End Get
    End Property

    Public Property HashProvider As MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider

    ''' <summary>Starts a new hash of the data the item reads or writes.</summary>
    Public Sub InitializeNewHash(ByVal Provider As MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider)
        If m_clsHash IsNot Nothing Then m_clsHash.Dispose()
        HashProvider = Provider
        m_clsHash = New MELRADEXLicenseLib4.MELRADEXCrypto.Hash(Provider)
    End Sub

    Private ReadOnly Property BackupStream As MELRADEXBackupStream
        Get
            Return TryCast(m_FileStream, MELRADEXBackupStream)
        End Get
    End Property

    ''' <summary>Where the item is in its file: the bytes read or written, stream headers included with the backup functions.</summary>
    Public ReadOnly Property CurrentFilePosition As Long
        Get
            If m_FileStream Is Nothing Then Return 0
            If BackupStream IsNot Nothing OrElse m_FileStream.CanSeek Then Return m_FileStream.Position
            Return m_TotalReadBytes + m_AllStreamsBytesWritten
        End Get
    End Property

    ''' <summary>Where the item is in the stream it reads (the file's data unless the backup functions read it).</summary>
    Public ReadOnly Property CurrentStreamPosition As Long
        Get
            Return If(BackupStream Is Nothing, CurrentFilePosition, BackupStream.StreamPosition)
        End Get
    End Property

    Public ReadOnly Property CurrentStreamSize As Long
        Get
            Return If(BackupStream Is Nothing, m_TotalFileSize, BackupStream.StreamSize)
        End Get
    End Property

    Public ReadOnly Property CurrentStreamId As StreamIds
        Get
            Return If(BackupStream Is Nothing, StreamIds.Data, BackupStream.StreamId)
        End Get
    End Property

    Public ReadOnly Property CurrentStreamName As String
        Get
            Return If(BackupStream Is Nothing, "", BackupStream.StreamName)
        End Get
    End Property

    ''' <summary>True once the stream being read has been read to its end.</summary>
    Public ReadOnly Property EndOfStream As Boolean
        Get
            Return If(BackupStream Is Nothing, EOF, BackupStream.StreamPosition >= BackupStream.StreamSize)
        End Get
    End Property

    Public ReadOnly Property NumberOfStreams As Integer
        Get
            Return If(BackupStream Is Nothing, 1, BackupStream.NumberOfStreams)
        End Get
    End Property

    ''' <summary>The data still to read of the stream being read, and the header bytes of the last block read.</summary>
    Public ReadOnly Property NextStreamLength As Long
        Get
            Return CurrentStreamSize - CurrentStreamPosition
        End Get
    End Property

    Public ReadOnly Property NextStreamHeaderLength As Integer
        Get
            Return HeaderBytesInLastBuffer
        End Get
    End Property

    Public ReadOnly Property HeaderBytesInLastBuffer As Integer
        Get
            Return If(BackupStream Is Nothing, 0, BackupStream.HeaderBytesInLastBuffer)
        End Get
    End Property

    ''' <summary>The size of the source file a copy reads, all its streams with the backup functions, as the copy found it.</summary>
    Public Property SourceTotalFileSize As Long

End Class
