Imports System.Runtime.Serialization
Imports MELRADEXEnumLib
Imports DorleTra
''' <summary>
''' A request of the sync engine to a file I/O service: what to do (FileAction) with one file or
''' folder (Subfolder and PrimaryFileName) on each of its action paths, and, when it comes back,
''' what was done. Members that are not data members stay with the sender; MergeUnSerializedMembers
''' copies them onto the request that the service returns.
''' </summary>
<DataContract>
Public Class FileTaskRequest
    Implements IComparable(Of FileTaskRequest)

    ''' <summary>The bytes a request takes on the wire besides its buffers and find data.</summary>
    Public Const SerializedOverheadSize As Integer = 4096

    ''' <summary>The last order number given to a request; services increment it.</summary>
    Public Shared s_RequestOrder As Long

    Public Sub New()
    End Sub

    ''' <summary>A request with NumberOfPaths action paths, each knowing its place.</summary>
    Public Sub New(NumberOfPaths As Integer)
        ' Builds one ActionPath for each index from 0 to NumberOfPaths - 1 and sets its IdxPath to
        ' that index, so NumberOfPaths 3 gives paths with IdxPath 0, 1 and 2. A count of 0 gives
        ' an empty array, and Enumerable.Range throws ArgumentOutOfRangeException for a negative
        ' count.
        ActionPaths = Enumerable.Range(0, NumberOfPaths).Select(Function(i) New ActionPath With {.IdxPath = i}).ToArray
    End Sub

    ''' <summary>
    ''' The codes that FileAction and ForwardedFileAction carry. They run in order from &amp;H0 to
    ''' &amp;HA3, except that no member has the value &amp;H74.
    ''' </summary>
    Public Enum ActionRequests As Integer
        NoActionRequested = &H0
        AddArchive = &H1
        AddDir = &H2
        AlterFile = &H3
        ArchiveAlter = &H4
        ArchiveClear = &H5
        ArchiveClearAndDelete = &H6
        ArchiveDelete = &H7
        BackupScript = &H8
        CancelActions = &H9
        CancelCopy = &HA
        CancelFiles = &HB
        CancelIntegrator = &HC
        CancelRequest = &HD
        ChgFile = &HE
        CloseAll = &HF
        CloseDestination = &H10
        Compare = &H11
        ConnectFTP = &H12
        ConnectToNewPaths = &H13
        Copy = &H14
        CopyAFile = &H15
        CopyBlockEvent = &H16
        CopyEnd = &H17
        CopyFile = &H18
        CopyLocal = &H19
        CopySecurity = &H1A
        Create = &H1B
        CreateFile = &H1C
        CreateFolder = &H1D
        CreateRealFolder = &H1E
        CreateSQLDb = &H1F
        Delete = &H20
        DeleteAndSecure = &H21
        DeleteDestinationBlocks = &H22
        DeleteFile = &H23
        DeleteFileOrFolder = &H24
        DeleteFiles = &H25
        DeleteFolder = &H26
        DeleteFolders = &H27
        DeleteFromTarget = &H28
        DeleteRealFolder = &H29
        DeltaCopyAction = &H2A
        EndFiles = &H2B
        ErrorReturnedFromRemoteFileAction = &H2C
        ExecuteScript = &H2D
        FakeSubfolderRename = &H2E
        FileExists = &H2F
        FileNotification = &H30
        FileTask_Add = &H31
        FileTask_Alter = &H32
        FileTask_ArchiveAdd = &H33
        FileTask_ArchiveAlter = &H34
        FileTask_ArchiveDelete = &H35
        FileTask_ArchiveInUseDelete = &H36
        FileTask_ArchiveInUseRename = &H37
        FileTask_Compare = &H38
        FileTask_Conflict = &H39
        FileTask_CreateShadowReplace = &H3A
        FileTask_Delete = &H3B
        FileTask_DeletePrevious = &H3C
        FileTask_InUse_Delete = &H3D
        FileTask_InUse_Replace = &H3E
        FileTask_Move = &H3F
        FileTask_NoAction = &H40
        FileTask_Node_Check = &H41
        FileTask_Replace = &H42
        FileUtility = &H43
        FindData = &H44
        FindVolumes = &H45
        FolderExists = &H46
        Forwarded = &H47
        ForwardRequest = &H48
        GetFileInfo = &H49
        GetKeyValue = &H4A
        GetNextFileBlock = &H4B
        GetOpenFiles = &H4C
        GetPathInfo = &H4D
        GetServerDiskInfo = &H4E
        GetServerInfo = &H4F
        HashPaths = &H50
        JobCancel = &H51
        JournalEvent = &H52
        JrnlProcessing = &H53
        ListFile = &H54
        ll_CopyCancel = &H55
        ll_CopyLogDestination = &H56
        ll_CopyLogSource = &H57
        ll_MakeReadOnly = &H58
        LogHistoryItem = &H59
        MELRADEX_Copy_Files = &H5A
        MergeSecurity = &H5B
        MigrateCopy = &H5C
        MonitorSQLQuery = &H5D
        MonitorThread = &H5E
        Move = &H5F
        MoveFile = &H60
        OpenCopy = &H61
        OpenDestination = &H62
        OpenFile = &H63
        PauseWriter = &H64
        PerformFileUtility = &H65
        PrepareForSync = &H66
        PrepareToCopy = &H67
        ProcessJrnlEvent = &H68
        RcrdDeltaRcvFlush = &H69
        Recycle = &H6A
        RefreshConfig = &H6B
        Remove = &H6C
        Rename = &H6D
        RenameFile = &H6E
        RenameFolder = &H6F
        RenameObject = &H70
        RenamePath = &H71
        RenameRealFolder = &H72
        ReportDeltaProgress = &H73
        RequestError = &H75
        RequestResend = &H76
        ResendFileBlock = &H77
        RestoreAdd = &H78
        RestoreFiles = &H79
        ResumeWriter = &H7A
        rqArchiveSet = &H7B
        rqCopyMoveActionComplete = &H7C
        rqDelete = &H7D
        rqRenameItemAction = &H7E
        RunScriptRemote = &H7F
        RunStartScriptRemote = &H80
        ScanFolder = &H81
        SetAttributes = &H82
        SetTimes = &H83
        SimpSync = &H84
        SnapToDB = &H85
        SourceBufferResendUdp = &H86
        SourceOnlyNoAction = &H87
        SourceOnlyRenameFile = &H88
        SourceScriptEnd = &H89
        SourceScriptStart = &H8A
        SourceTargetCopyFile = &H8B
        SourceTargetNewVer = &H8C
        SourceTargetRenameFile = &H8D
        SqlBackup = &H8E
        SQLBackupDb = &H8F
        SQLBACKUPEMPTYMEDIASET = &H90
        SQLGETBACKUPFILES = &H91
        SQLProtectionTask = &H92
        SqlRestore = &H93
        SQLRestoreDb = &H94
        StartRead = &H95
        SuperOpen = &H96
        SyncCopy = &H97
        TargetOnlyCopyFile = &H98
        TargetOnlyNewVer = &H99
        TargetOnlyRenameFile = &H9A
        TimerThread = &H9B
        Truncate = &H9C
        UpdateOf = &H9D
        UpdatePathOnly = &H9E
        Write = &H9F
        WriteFileBlock = &HA0
        FileRetention = &HA1
        MoveFolder = &HA2
        SetMELRADEXFileInfo = &HA3
        ''' <summary>
        ''' Shares the value &amp;H76 with RequestResend, so a request set through either name holds
        ''' the same value.
        ''' </summary>
        ReqeustResend = RequestResend
    End Enum

    ''' <summary>
    ''' The low five bits (ScanTypeFlags) hold a single scan-type number and are not independent
    ''' flags. From &amp;H20 upward each member is its own bit. Mask out a scan type with
    ''' ScanTypeFlags and compare it for equality; don't test it with HasFlag.
    ''' </summary>
    <Flags>
    Public Enum RequestFlags As Long
        None = &H0
        FullScan = &H1
        SubtreeScan = &H2
        ''' <summary>
        ''' Equals FullScan Or SubtreeScan bit for bit. With Flags = SubFldScan Or Mirror, (Flags
        ''' And ScanTypeFlags) = &amp;H3 matches SubFldScan, but HasFlag(FullScan) would also be
        ''' True.
        ''' </summary>
        SubFldScan = &H3
        SpecialSubtreeScan = &H4
        CDPFullScan = &H5
        CDPSubFolder = &H6
        SQLScan = &H7
        Clean = &H8
        SubFldClean = &H9
        SQLClean = &HA
        SubFldSession = &HB
        Req_BackupScan = &HC
        FullScanReattempt = &HD
        RescanNextOnly = &HE
        Baseline = &HF
        UseOldTransitionScan = &H10
        SessionChange = &H11
        RestartLoading = &H12
        SchedulerReinitialize = &H13
        ''' <summary>
        ''' Covers bits &amp;H1 to &amp;H10, so all 19 scan types from FullScan (&amp;H1) to
        ''' SchedulerReinitialize (&amp;H13) fall inside it.
        ''' </summary>
        ScanTypeFlags = &H1F
        ImportJrnlUSNStart = &H20
        ImportJrnlUSNStartInitial = &H40
        ImportJrnlUSNStartSyncId = &H80
        AddJrnlReset = &H100
        ''' <summary>
        ''' &amp;H20 Or &amp;H40 Or &amp;H80 Or &amp;H100 gives &amp;H1E0.
        ''' </summary>
        JrnlScanTypes = ImportJrnlUSNStart Or ImportJrnlUSNStartInitial Or ImportJrnlUSNStartSyncId Or AddJrnlReset
        ''' <summary>
        ''' &amp;H1F Or &amp;H1E0 gives &amp;H1FF, which covers both the scan type and the journal
        ''' start bits.
        ''' </summary>
        ScanReasonMask = ScanTypeFlags Or JrnlScanTypes
        AlsoAddToDB = &H200
        JobMgrProcess = &H400
        SSFileUpdate = &H800
        FileSpaceReprocess = &H1000
        ''' <summary>
        ''' &amp;H200 Or &amp;H400 Or &amp;H800 Or &amp;H1000 gives &amp;H1E00.
        ''' </summary>
        PostProcessMask = AlsoAddToDB Or JobMgrProcess Or SSFileUpdate Or FileSpaceReprocess
        CreateNodeUponNameChangeCompletion = &H2000
        FileLockHeld = &H4000
        OpenCopyDest = &H8000
        DelayNextCopy = &H10000
        NoMerge = &H20000
        rfNoProgress = &H40000
        QueuedAsDrvDelayed = &H80000
        USNMismatchCheck = &H100000
        Compare = &H200000
        InQueueTable = &H400000
        Mirror = &H800000
        DeleteFiles = &H1000000
        ForwardRequest = &H2000000
        IgnoreActionFailures = &H4000000
        IsOrphanedRecord = &H8000000
        Throttle = &H10000000
        FocusIsSubfolder = &H20000000
        ArchiveSource = &H40000000
        ''' <summary>
        ''' The L suffix keeps this a positive Long bit. A plain &amp;H80000000 is a negative
        ''' Integer in Visual Basic, and widening it to Long would set all 33 upper bits.
        ''' </summary>
        PathDroppedDuringProcessing = &H80000000L
        UseHash_MD5 = &H100000000L
        UseHash_SHA1 = &H200000000L
        UserRequestedAction = &H400000000L
        CustomCall = &H800000000L
        QueuedItemIsFTP = &H1000000000L
        AlternateDataStream = &H2000000000L
        DelEmptySubs = &H4000000000L
        DeleteSource = &H8000000000L
        EncryptOutgoingData = &H10000000000L
        FileCopyTask = &H20000000000L
        IsBackupFileAction = &H40000000000L
        IsJournalRecord = &H80000000000L
        JrnlSizeExceeded = &H100000000000L
        LockCopy = &H200000000000L
        SecInheritedCopy = &H400000000000L
        SecIsInherited = &H800000000000L
        SystemError = &H1000000000000L
        Unchunked = &H2000000000000L
        UnchunkedFile = &H4000000000000L
        CompareOnly = &H8000000000000L
        DummyCopyTask = &H10000000000000L
        eHistoryCheckSubDir = &H20000000000000L
        ForwardedComplete = &H40000000000000L
        FTrbExternalEvent = &H80000000000000L
        IsCompletedRequest = &H100000000000000L
        IsFolderAction = &H200000000000000L
        OpenReparsePoint = &H400000000000000L
        PartialFileCopy = &H800000000000000L
        PathRenameForDeletes = &H1000000000000000L
        QueuedAction = &H2000000000000000L
        RequestAltDestUseSnapshot = &H4000000000000000L
        ''' <summary>
        ''' These aliases reuse the bits of the members they name, so setting either name sets the
        ''' same bit.
        ''' </summary>
        HoldsFileLock = FileLockHeld
        UseSha1HashAlgorithm = UseHash_SHA1
        ''' <summary>
        ''' This is the Long sign bit, so the enum value is negative. Test it with (Flags And
        ''' UseSHA256Hash) &lt;&gt; 0, never with a greater-than comparison.
        ''' </summary>
        UseSHA256Hash = &H8000000000000000L
        SourceRootInvalid = PathDroppedDuringProcessing
        Requeued = QueuedAction
        ServiceTask = JobMgrProcess
        AllChildren = DelEmptySubs
        ''' <summary>The scan reasons of a journal event: none given (the engine finds the reason), an event's own scan, a rescan of a suspect file.</summary>
        NormalReason = None
        ''' <summary>
        ''' Has the same bit as FTrbExternalEvent, and RescanFileSuspect has the same bit as
        ''' USNMismatchCheck.
        ''' </summary>
        EventScan = FTrbExternalEvent
        RescanFileSuspect = USNMismatchCheck
        ' No part sets these: they have no bit of their own while the 64 above are all named.
        RequestBackupWrite = None
        RequestForwardWithLocalSrcHash = None
        RequestNoBackupWrite = None
        ServiceSetForwardedRequest = None
        UseSHA512Hash = None
        VerifyDestinationsOnly = None
    End Enum

    ''' <summary>The bits of a FileActions row's Flags, carried by FileActnFlags.</summary>
    <Flags>
    Public Enum FileActionsFlags As Integer
        ''' <summary>
        ''' Each member is a single bit, so the members combine freely with Or.
        ''' </summary>
        None = &H0
        Actions = &H1
        AddDirPaths = &H2
        ArchActiveDescendant = &H4
        ArchiveDeleteOldVers = &H8
        bDoSubFolders = &H10
        DontScan = &H20
        InheritDestSecInDir = &H40
        RecursionHaltPath = &H80
        RuleParent = &H100
        StaleHist = &H200
        SubHasActions = &H400
        ToBeDeleted = &H800
        UnNestDir = &H1000
    End Enum

    ''' <summary>
    ''' The initializer gives each request built by New its own Guid. DataContractSerializer builds
    ''' objects without running constructors or initializers, so a received request keeps the id
    ''' that came over the wire.
    ''' </summary>
    <DataMember(Order:=1)> Public Property RequestId As Guid = Guid.NewGuid
    <DataMember(Order:=2)> Public Property ParentRequestId As Guid
    <DataMember(Order:=3)> Public Property SourceId As Guid
    <DataMember(Order:=4)> Public Property JobId As Guid
    <DataMember(Order:=5)> Public Property JobDisplayId As String
    <DataMember(Order:=6)> Public Property QID As Guid
    <DataMember(Order:=7)> Public Property FileAction As ActionRequests
    <DataMember(Order:=8)> Public Property ForwardedFileAction As ActionRequests
    <DataMember(Order:=9)> Public Property Flags As RequestFlags
    <DataMember(Order:=10)> Public Property FileActnFlags As FileActionsFlags
    <DataMember(Order:=11)> Public Property ActionPaths As ActionPath()
    ''' <summary>
    ''' -1 means no path is chosen; FullPath would throw for it, so check for it before using the
    ''' index as an action path index.
    ''' </summary>
    <DataMember(Order:=12)> Public Property SourcePathIdx As Integer = -1
    <DataMember(Order:=13)> Public Property TriggerPathIdx As Integer = -1
    ''' <summary>
    ''' These default to empty strings so that FullPath can concatenate them without a Nothing
    ''' check.
    ''' </summary>
    <DataMember(Order:=14)> Public Property Subfolder As String = ""
    <DataMember(Order:=15)> Public Property PrimaryFileName As String = ""
    <DataMember(Order:=16)> Public Property IsFolder As Boolean
    <DataMember(Order:=17)> Public Property NodeItemId As String = ""
    <DataMember(Order:=18)> Public Property IdxRel As Integer
    <DataMember(Order:=19)> Public Property RuleNum As Integer
    ''' <summary>The computer whose file I/O service carries out the request.</summary>
    <DataMember(Order:=20)> Public Property ComServerName As String = ""
    <DataMember(Order:=21)> Public Property ComServiceAccessName As String = ""
    <DataMember(Order:=22)> Public Property OriginComServerName As String = ""
    <DataMember(Order:=23)> Public Property OriginServiceAccessName As String = ""
    <DataMember(Order:=24)> Public Property OriginFileTaskId As Guid
    <DataMember(Order:=25)> Public Property DestinationFileTaskId As Guid
    ''' <summary>
    ''' Set once, in UTC, when the object is constructed; a received request keeps the sender's
    ''' value.
    ''' </summary>
    <DataMember(Order:=26)> Public Property WhenCreated As Date = Date.UtcNow
    ''' <summary>
    ''' Left unset, this is Date.MinValue, so CompareTo sorts such a request ahead of every request
    ''' that has a time.
    ''' </summary>
    <DataMember(Order:=27)> Public Property WhenToProcess As Date
    ''' <summary>
    ''' Breaks ties in CompareTo; s_RequestOrder supplies the numbers.
    ''' </summary>
    <DataMember(Order:=28)> Public Property RequestOrder As Long
    <DataMember(Order:=29)> Public Property TaskQueueTime As Date
    <DataMember(Order:=30)> Public Property TaskStartTime As Date
    <DataMember(Order:=31)> Public Property TaskFinishTime As Date
    <DataMember(Order:=32)> Public Property EventTime As Date
    <DataMember(Order:=33)> Public Property JrnlStartTime As Date
    <DataMember(Order:=34)> Public Property JrnlItemNumber As Integer
    <DataMember(Order:=35)> Public Property ChangeEvent As MELRADEXEnums.MonitorChangeEvents
    <DataMember(Order:=36)> Public Property MonReason As MELRADEXEnums.USN_ReasonCodes
    <DataMember(Order:=37)> Public Property RetryReason As MELRADEXCommon.EventCategory
    <DataMember(Order:=38)> Public Property OpenRetriesAllowed As Integer
    <DataMember(Order:=39)> Public Property OpenRetriesAttempted As Integer
    ''' <summary>Seconds before a busy file is tried again.</summary>
    <DataMember(Order:=40)> Public Property OpenRetryDelay As Integer
    <DataMember(Order:=41)> Public Property FileRetriesAllowed As Integer
    <DataMember(Order:=42)> Public Property FileRetriesAttempted As Integer
    ''' <summary>Seconds before a failed file is tried again.</summary>
    <DataMember(Order:=43)> Public Property FileRetryDelay As Integer
    <DataMember(Order:=44)> Public Property ThreadPriority As Threading.ThreadPriority = Threading.ThreadPriority.Normal
    ''' <summary>Percent of the network the job may use; 0 counts as 100.</summary>
    <DataMember(Order:=45)> Public Property MaxNetLoad As Integer
    <DataMember(Order:=46)> Public Property PeakBandwidth As Integer
    <DataMember(Order:=47)> Public Property MaxDataBlocksize As Integer
    <DataMember(Order:=48)> Public Property AgentCompressLevel As Integer
    <DataMember(Order:=49)> Public Property AgentReg1 As String
    <DataMember(Order:=50)> Public Property AgentReg2 As String
    <DataMember(Order:=51)> Public Property SymKey As String
    <DataMember(Order:=52)> Public Property SymKeyType As Integer
    <DataMember(Order:=53)> Public Property UseUdpTransport As Boolean
    <DataMember(Order:=54)> Public Property HasFtpActionPath As Boolean
    <DataMember(Order:=55)> Public Property BlocksTransmitted As Long
    <DataMember(Order:=56)> Public Property BytesCopied As Long
    <DataMember(Order:=57)> Public Property BytesTransmitted As Long
    <DataMember(Order:=58)> Public Property TransmissionTime As Long
    ''' <summary>
    ''' These are dropped by Clone unless bAllBuffers is True.
    ''' </summary>
    <DataMember(Order:=59)> Public Property Buffer As FileBuffer
    <DataMember(Order:=60)> Public Property FileBuffers As List(Of FileBuffer)
    <DataMember(Order:=61)> Public Property DeltaRequest As DeltaRequest
    <DataMember(Order:=62)> Public Property FileUtility As MELRADEXFileUtility
    <DataMember(Order:=63)> Public Property FindData As MELRADEXFindData
    <DataMember(Order:=64)> Public Property VolumeInfo As MELRADEXVolumeInfoData
    ''' <summary>The error of the request as it travels; ex on either end.</summary>
    <DataMember(Order:=65)> Public Property exData As MELRADEXExceptionData

    ''' <summary>
    ''' Not a data member, so it does not cross the wire; exData carries the error instead.
    ''' MergeUnSerializedMembers does not copy it either.
    ''' </summary>
    Public Property ex As MELRADEXException
    ''' <summary>The FileActions row (SyncDBLib) the request stands for.</summary>
    Public Property FileActionsRow As Object
    ''' <summary>The ComServiceItem a request came from or goes to.</summary>
    Public Property ServiceItem As Object
    ''' <summary>The service's state of the job the request belongs to.</summary>
    Public Property JobState As Object
    ''' <summary>True while the request is also held in the Queue table.</summary>
    Public Property InQueueTable As Boolean

    Public ReadOnly Property ComServerNameUpper As String
        Get
            ' Nothing becomes an empty string before the invariant upper-casing, so "agent01" and
            ' "Agent01" both compare as "AGENT01".
            Return If(ComServerName, "").ToUpperInvariant
        End Get
    End Property

    ''' <summary>True for the actions that copy file data (a new version included).</summary>
    Public ReadOnly Property IsCopyAction As Boolean
        Get
            ' Tests FileAction only. A request with FileAction = Forwarded and ForwardedFileAction
            ' = Copy gives False.
            Select Case FileAction
                Case ActionRequests.Copy, ActionRequests.CopyFile, ActionRequests.CopyAFile, ActionRequests.CopyLocal, ActionRequests.SyncCopy, ActionRequests.MigrateCopy,
                     ActionRequests.SourceTargetCopyFile, ActionRequests.TargetOnlyCopyFile, ActionRequests.SourceTargetNewVer, ActionRequests.TargetOnlyNewVer,
                     ActionRequests.UpdateOf, ActionRequests.DeltaCopyAction, ActionRequests.MELRADEX_Copy_Files
                    Return True
            End Select
            Return False
        End Get
    End Property

    ''' <summary>True for a folder request that carries a scan type (ScanTypeFlags).</summary>
    Public ReadOnly Property IsFolderScan As Boolean
        Get
            ' A folder with Flags = SubtreeScan gives &H2 And &H1F = &H2, so it is True. A folder
            ' with only Mirror (&H800000) gives 0, so it is False, as is any file request.
            Return IsFolder AndAlso (Flags And RequestFlags.ScanTypeFlags) <> 0
        End Get
    End Property

    ''' <summary>The full path of the file on the action path PathIdx.</summary>
    ''' <param name="UseNewName">The path under the new name of a rename.</param>
    Public Function FullPath(PathIdx As Integer, Optional UseNewName As Boolean = False) As String
        ' Throws when ActionPaths is Nothing, as after the parameterless constructor, or when
        ' PathIdx is outside the array, including -1.
        Dim Path As ActionPath = ActionPaths(PathIdx)
        ' Len of Nothing is 0, so a path without a new name falls through to the normal path. The
        ' new name is appended straight to RootPath, without Subfolder.
        If UseNewName AndAlso Len(Path.NewFileName) > 0 Then Return Path.RootPath & Path.NewFileName
        ' Plain concatenation that adds no separators, so RootPath and Subfolder must end with
        ' one. For example, "C:\Data\" & "Docs\" & "a.txt" gives "C:\Data\Docs\a.txt".
        Return Path.RootPath & Subfolder & PrimaryFileName
    End Function

    ''' <summary>
    ''' A copy of the request. A logical clone is the same request (same RequestId); any other
    ''' clone is a new request whose parent is this one. bAllActionPaths copies each action path,
    ''' else the clone shares them; bAllBuffers copies the buffers, else the clone has none.
    ''' </summary>
    Public Function Clone(Optional bAllBuffers As Boolean = False, Optional bAllActionPaths As Boolean = True, Optional LogicalClone As Boolean = False) As FileTaskRequest
        ' A shallow copy: reference members such as DeltaRequest, FindData, exData, FileActionsRow
        ' and JobState are shared with the original.
        Dim Copy As FileTaskRequest = DirectCast(MemberwiseClone(), FileTaskRequest)
        ' A clone that is not logical gets a fresh id and records this request as its parent, so a
        ' reply to it can be told apart from the original.
        If Not LogicalClone Then
            Copy.RequestId = Guid.NewGuid
            Copy.ParentRequestId = RequestId
        End If
        If ActionPaths IsNot Nothing Then
            ' Always gives the clone its own array, so replacing an element in one array leaves
            ' the other alone. Without bAllActionPaths, though, both arrays point to the same
            ' ActionPath objects, and a change to one path's fields shows in both requests.
            Copy.ActionPaths = DirectCast(ActionPaths.Clone, ActionPath())
            If bAllActionPaths Then
                For Idx As Integer = 0 To Copy.ActionPaths.Length - 1
                    ' Empty slots stay Nothing; every other path gets its own copy.
                    If Copy.ActionPaths(Idx) IsNot Nothing Then Copy.ActionPaths(Idx) = Copy.ActionPaths(Idx).Clone
                Next
            End If
        End If
        If bAllBuffers Then
            If Buffer IsNot Nothing Then Copy.Buffer = Buffer.Clone
            ' Builds a new list with a clone of each buffer, so the clone's data blocks can change
            ' without touching the original's.
            If FileBuffers IsNot Nothing Then Copy.FileBuffers = FileBuffers.Select(Function(b) b.Clone).ToList
        Else
            ' Without bAllBuffers the clone carries no data blocks at all, rather than sharing the
            ' original's.
            Copy.Buffer = Nothing
            Copy.FileBuffers = Nothing
        End If
        Return Copy
    End Function

    ''' <summary>Takes over from Sender the members that a service call does not carry.</summary>
    Public Sub MergeUnSerializedMembers(Sender As FileTaskRequest)
        ' Call this on the request that a service hands back, passing the request that was sent.
        ' The returned copy was deserialized, so these four members arrive at their defaults
        ' (Nothing and False). Sender must not be Nothing.
        FileActionsRow = Sender.FileActionsRow
        ServiceItem = Sender.ServiceItem
        JobState = Sender.JobState
        InQueueTable = Sender.InQueueTable
    End Sub

    ''' <summary>Earlier WhenToProcess first, then the lower RequestOrder.</summary>
    Public Function CompareTo(other As FileTaskRequest) As Integer Implements IComparable(Of FileTaskRequest).CompareTo
        ' With WhenToProcess at 10:00 on one request and 10:05 on the other, the 10:00 request
        ' sorts first whatever its RequestOrder.
        Dim Result As Integer = WhenToProcess.CompareTo(other.WhenToProcess)
        ' Applies only when the times are equal. With RequestOrder 5 and 7, the request with 5
        ' sorts first. A Nothing other throws before this line is reached.
        If Result = 0 Then Result = RequestOrder.CompareTo(other.RequestOrder)
        Return Result
    End Function

    Public Overrides Function ToString() As String
        ' Leaves out the action paths, buffers and error, so the string stays short enough for one
        ' log line.
        Return String.Format("FileTaskRequest RequestId={0}, FileAction={1}, Flags={2}, ComServerName={3}, Subfolder={4}, PrimaryFileName={5}, WhenToProcess={6}",
                             RequestId, FileAction, Flags, ComServerName, Subfolder, PrimaryFileName, WhenToProcess)
    End Function
End Class
