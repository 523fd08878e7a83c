Imports System.Runtime.Serialization
Imports MELRADEXEnumLib
Imports DorleTra
''' <summary>
''' One root path of a file task request: where the file is (computer, root, volume), how it is
''' opened (SuperOpenParams), and, when the request comes back, the result of the action there.
''' </summary>
<DataContract>
Public Class ActionPath

    ''' <summary>
    ''' Every value from Undefined (0) to Warning (&amp;H53) is used once, with no gaps. A new
    ''' ActionPath holds Undefined in ActionResult until a result is set, because an Integer enum
    ''' starts at zero. Several members mean much the same (Success, Successful,
    ''' SuccessfullyCompleted, arSuccess), so a test for success has to name each member it accepts.
    ''' </summary>
    Public Enum ActionResults As Integer
        Undefined = &H0
        actActionComplete = &H1
        actFailure = &H2
        ActionError = &H3
        ActionFailed = &H4
        ActionFailedValidation = &H5
        ActionNotTried = &H6
        ActionRequired = &H7
        ActionResults_MELRADEXComException = &H8
        ActionResults_NotDone = &H9
        ActionWarning = &HA
        actTransferring = &HB
        ApActive = &HC
        arQueued = &HD
        arSuccess = &HE
        Busy = &HF
        Cancel = &H10
        CanceledBySourceError = &H11
        ChecksumFailure = &H12
        Complete = &H13
        Completed = &H14
        CompleteEvent = &H15
        Copy = &H16
        CopyFailed = &H17
        DestFileExists = &H18
        Err = &H19
        ErrActionFailure = &H1A
        ErrActionRemoteFailure = &H1B
        ErrActionRetryDownCancel = &H1C
        ErrActionUnknown = &H1D
        ErrActionWarning = &H1E
        ErrConnecting = &H1F
        ErrorFailure = &H20
        ErrTesting = &H21
        Exception = &H22
        Failed = &H23
        Failed_Will_Not_Copy = &H24
        FailedError = &H25
        FailedWarn = &H26
        Failure = &H27
        FilesInUse = &H28
        Forwarded = &H29
        GeneralException = &H2A
        Idle = &H2B
        Ignored = &H2C
        Inactive = &H2D
        Incomplete = &H2E
        InProgress = &H2F
        Invalid = &H30
        IO_SourceDestDirsOK = &H31
        LostPathNameOnActionSubfolder = &H32
        NoAction = &H33
        None = &H34
        NotCompleted = &H35
        NotExecuted = &H36
        NotFound = &H37
        NotPerformed = &H38
        NotSet = &H39
        Offline = &H3A
        OK = &H3B
        PathOpen = &H3C
        Pending = &H3D
        PostCompletionTask = &H3E
        Processing = &H3F
        Ready = &H40
        Retry = &H41
        Skipped = &H42
        SourceAccessDenied = &H43
        SourceCopyFailed = &H44
        SourceNotFound = &H45
        Success = &H46
        SuccessActionCompleted = &H47
        SuccessButForwarded = &H48
        Successful = &H49
        SuccessfullyCompleted = &H4A
        SuccessNoAction = &H4B
        SuccessSkipped = &H4C
        TimedOut = &H4D
        Timeout = &H4E
        TransferFailed = &H4F
        Unavailable = &H50
        Unknown = &H51
        UpToDateSource = &H52
        Warning = &H53
    End Enum

    ''' <summary>The bits of Flags.</summary>
    <Flags>
    Public Enum FileHistoryFlags As Long
        ''' <summary>
        ''' Each member is one bit, from bit 0 (ActionIsComplete) to bit 35 (DontDelete), so members
        ''' combine with Or. The type is Long because the bits from 32 up do not fit an Integer.
        ''' </summary>
        None = &H0
        ActionIsComplete = &H1
        ChangeEventFiltered = &H2
        DeleteFolder = &H4
        DestRequestedButDisabled = &H8
        DoDeleteOnly = &H10
        DstObjExisted = &H20
        eAttachHistory = &H40
        eFiltered = &H80
        eInvalidSrc = &H100
        eKeepMultiChange = &H200
        eKeepSizeDiff = &H400
        eNoRuleSource = &H800
        eRenameSrcFromDest = &H1000
        eRestoreHist = &H2000
        eSkip = &H4000
        eSkipParentMethod = &H8000
        eSkipPriorityUp = &H10000
        FHDestAuditChng = &H20000
        FHDestOwnerChng = &H40000
        FHDestSecurityChng = &H80000
        ItemSkipped = &H100000
        NonOpsTypes = &H200000
        pctSuccess = &H400000
        PlaceholderError = &H800000
        pProcessed = &H1000000
        ProcessAbortedError = &H2000000
        eMergeFiles = &H4000000
        eSupNoBackup = &H8000000
        RestoredFromBackup = &H10000000
        BackupPriorToTransfer = &H20000000
        Copy1to1DestPath = &H40000000
        ''' <summary>
        ''' The L suffix is needed here. A bare &amp;H80000000 is an Integer literal equal to
        ''' -2147483648, and widened to Long it becomes &amp;HFFFFFFFF80000000, which would set
        ''' every bit from 31 to 63.
        ''' </summary>
        eNoScanSubDir = &H80000000L
        eNotSelected = &H100000000L
        ''' <summary>The user marked the file not to be synchronized, transferred or deleted.</summary>
        DontSync = &H200000000L
        DontTransfer = &H400000000L
        DontDelete = &H800000000L
    End Enum

    ''' <summary>The bits of Flags that tell how the path is handled; above the bits of FileHistoryFlags.</summary>
    <Flags>
    Public Enum ActionPathFlags As Long
        ''' <summary>
        ''' Each member is one bit, from &amp;H100000000 (bit 32) to &amp;H1000000000000000 (bit
        ''' 60), so none touches the sign bit of the Long. Flags is typed FileHistoryFlags, so these
        ''' values have to be converted before they can be stored there.
        ''' </summary>
        None = 0
        ActionPathIgnoreSrcANDAcl = &H100000000L
        ActionPathPreserveDacl = &H200000000L
        ActionPathSrcArchiveVersion = &H400000000L
        ActionPathSyncReadSec = &H800000000L
        ActionPathSyncWriteSecAfter = &H1000000000L
        ActionPathSyncWriteSecBefore = &H2000000000L
        CopyAyncVersions = &H4000000000L
        CopyNewArchive = &H8000000000L
        Dir = &H10000000000L
        DirectoryHardLinks = &H20000000000L
        Encrypt = &H40000000000L
        FilterChecked = &H80000000000L
        FromChangeJournal = &H100000000000L
        InitalOpenOnly = &H200000000000L
        IsBackupPath = &H400000000000L
        MELRADEXIOAllowDeleteSingleInstance = &H800000000000L
        MELRADEXIOArchiveOpMatchName = &H1000000000000L
        MakeNestedDest = &H2000000000000L
        NtfsVolume = &H4000000000000L
        ''' <summary>
        ''' The brackets let the keyword ReadOnly be used as a member name.
        ''' </summary>
        [ReadOnly] = &H8000000000000L
        SQLPreserveLiveFiles = &H10000000000000L
        SQLReopenExisting = &H20000000000000L
        SQLRestoreAllFiles = &H40000000000000L
        SQLSmartRestoreType = &H80000000000000L
        TruncateSource = &H100000000000000L
        UseBackupAPIs = &H200000000000000L
        UseChangeJournal = &H400000000000000L
        UseJournal = &H800000000000000L
        VerifyBackups = &H1000000000000000L
    End Enum

    ''' <summary>
    ''' These bits combine: an archive that is compressed and encrypted is Archive Or Compressed Or
    ''' Encrypted, that is 1 + 2 + 8 = 11.
    ''' </summary>
    <Flags>
    Public Enum DestinationTypeFlags As Integer
        None = &H0
        Archive = &H1
        Compressed = &H2
        Decrypted = &H4
        Encrypted = &H8
    End Enum

    <DataMember(Order:=1)> Public Property IdxPath As Integer
    <DataMember(Order:=2)> Public Property RootIndex As Integer
    <DataMember(Order:=3)> Public Property IsSourcePath As Boolean
    <DataMember(Order:=4)> Public Property ActionResult As ActionResults
    <DataMember(Order:=5)> Public Property Flags As FileHistoryFlags
    ''' <summary>
    ''' The initial values run only when an ActionPath is made with New. DataContractSerializer
    ''' builds objects without running constructors or initializers, so a member absent from the
    ''' message comes back Nothing rather than an empty string; that is why ComServerNameUpper
    ''' guards against Nothing.
    ''' </summary>
    <DataMember(Order:=6)> Public Property ComServerName As String = ""
    <DataMember(Order:=7)> Public Property ComServiceAccessName As String = ""
    <DataMember(Order:=8)> Public Property ServerName As String
    <DataMember(Order:=9)> Public Property RootPath As String = ""
    <DataMember(Order:=10)> Public Property AltRootPath As String
    <DataMember(Order:=11)> Public Property BackupFolder As String
    <DataMember(Order:=12)> Public Property FileName As String
    <DataMember(Order:=13)> Public Property NewFileName As String
    <DataMember(Order:=14)> Public Property ArchAttrFileName As String
    <DataMember(Order:=15)> Public Property VolumeKey As String = ""
    ''' <summary>
    ''' FRN is a structure, so this member is never Nothing. An ActionPath made with New holds zero
    ''' in both halves, which the FRN type reads as no reference.
    ''' </summary>
    <DataMember(Order:=16)> Public Property FRN As FRN
    <DataMember(Order:=17)> Public Property USN As Long
    <DataMember(Order:=18)> Public Property USNDate As Date
    <DataMember(Order:=19)> Public Property FileId As Long
    <DataMember(Order:=20)> Public Property ParentFolderId As Long
    <DataMember(Order:=21)> Public Property InstanceId As Long
    <DataMember(Order:=22)> Public Property FileIOGuid As Guid
    <DataMember(Order:=23)> Public Property OpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags
    <DataMember(Order:=24)> Public Property SuperOpenParams As MELRADEXFileRequest2
    ''' <summary>
    ''' Clone gives the copy its own CopyStats, so counts the copy adds do not show in the original.
    ''' </summary>
    <DataMember(Order:=25)> Public Property CopyStats As CopyStats
    <DataMember(Order:=26)> Public Property FileHistFlags As Integer
    <DataMember(Order:=27)> Public Property DestinationTypeFlag As DestinationTypeFlags
    <DataMember(Order:=28)> Public Property ArchiveVersion As Integer
    <DataMember(Order:=29)> Public Property ArchiveVersionPrior As Integer
    <DataMember(Order:=30)> Public Property FileRecoverySize As Long
    <DataMember(Order:=31)> Public Property FileRecoveryLastWriteTime As Date
    <DataMember(Order:=32)> Public Property BytesDeleted As Long
    <DataMember(Order:=33)> Public Property AgentTimeDiff As TimeSpan
    <DataMember(Order:=34)> Public Property AgentVersion As Integer
    <DataMember(Order:=35)> Public Property AgentReg1 As String
    <DataMember(Order:=36)> Public Property AgentReg2 As String
    <DataMember(Order:=37)> Public Property PathUserId As String
    <DataMember(Order:=38)> Public Property PathPassword As String
    <DataMember(Order:=39)> Public Property RequiredPrivileges As MELRADEXEnums.TokenPrivileges
    <DataMember(Order:=40)> Public Property FtpProperties As MELRADEXFtpProperties
    <DataMember(Order:=41)> Public Property StorageType As MELRADEXFileRequest.MELRADEX_FILE_Storage_Type
    <DataMember(Order:=42)> Public Property IsSQLDb As Boolean
    <DataMember(Order:=43)> Public Property SQLAuthType As Integer
    <DataMember(Order:=44)> Public Property SQLBackupFileType As Integer
    <DataMember(Order:=45)> Public Property SQLSeedFileName As String
    <DataMember(Order:=46)> Public Property SQLRelocationFiles As SqlFileItem()
    ''' <summary>The error of the action on this path as it travels; ResultEx on either end.</summary>
    <DataMember(Order:=47)> Public Property ResultExData As MELRADEXExceptionData
    <DataMember(Order:=48)> Public Property VolumeId As Long

    ''' <summary>
    ''' Without a DataMember attribute this does not travel with the object, and on a deserialized
    ''' copy it stays Nothing. MergeUnSerializedMembers does not restore it, so only ResultExData
    ''' carries the error across.
    ''' </summary>
    Public Property ResultEx As MELRADEXException
    ''' <summary>The FileHistory row (SyncDBLib) of the file on this path.</summary>
    Public Property FileHistoryRow As Object

    ''' <summary>
    ''' Computed on each read. Nothing gives an empty string, and ToUpperInvariant upper-cases
    ''' without regard to the current culture, so "srv01" gives "SRV01" on any machine, which suits
    ''' case-blind comparison.
    ''' </summary>
    Public ReadOnly Property ComServerNameUpper As String
        Get
            Return If(ComServerName, "").ToUpperInvariant
        End Get
    End Property

    ''' <summary>
    ''' Not a DataMember, so a value set here is lost when the object is serialized; after a round
    ''' trip, IsFTP rests on FtpProperties alone.
    ''' </summary>
    Private m_IsFTP As Boolean
    ''' <summary>True for a path on an FTP server: one with FTP properties, or one set so.</summary>
    Public Property IsFTP As Boolean
        Get
            ' The setter can only add: setting IsFTP to False still reads True while FtpProperties
            ' is set.
            Return m_IsFTP OrElse FtpProperties IsNot Nothing
        End Get
        Set(value As Boolean)
            m_IsFTP = value
        End Set
    End Property

    ''' <summary>A copy with its own open parameters and statistics.</summary>
    Public Function Clone() As ActionPath
        ' MemberwiseClone copies values and references only. Strings, arrays such as
        ' SQLRelocationFiles, FtpProperties, ResultEx, ResultExData and FileHistoryRow stay shared
        ' with the original, while FRN, being a structure, is copied by value.
        Dim Copy As ActionPath = DirectCast(MemberwiseClone(), ActionPath)
        ' Only these two members get copies of their own, and a Nothing is left as it is in the
        ' copy. CopyStats.Clone is itself memberwise, so the HashValue byte array stays shared
        ' between both copies.
        If SuperOpenParams IsNot Nothing Then Copy.SuperOpenParams = SuperOpenParams.Clone
        If CopyStats IsNot Nothing Then Copy.CopyStats = CopyStats.Clone
        Return Copy
    End Function

    ''' <summary>Takes over from Sender the members that a service call does not carry.</summary>
    Public Sub MergeUnSerializedMembers(Sender As ActionPath)
        ' Only FileHistoryRow is taken over, and as the same object rather than a copy; ResultEx
        ' and the IsFTP setting are left as they are.
        FileHistoryRow = Sender.FileHistoryRow
    End Sub

    Public Overrides Function ToString() As String
        ' Flags prints as member names joined by commas, for example "eSkip, ItemSkipped", because
        ' the enum carries the Flags attribute. Members other than these six do not appear.
        Return String.Format("ActionPath IdxPath={0}, IsSourcePath={1}, ActionResult={2}, Flags={3}, ComServerName={4}, RootPath={5}",
                             IdxPath, IsSourcePath, ActionResult, Flags, ComServerName, RootPath)
    End Function
End Class
