''' <summary>
''' How a file I/O service opens a file: the path, the Windows access, share, creation and
''' attribute values, the product's own open flags, and what the open found.
''' </summary>
Public Class MELRADEXFileRequest

    ''' <summary>
    ''' The enum is a Long so that members can use bits 32 and up. Its values are masks to combine
    ''' with Or and test with And, and the Flags attribute makes ToString list the names of the set
    ''' bits, separated by commas.
    ''' </summary>
    <Flags>
    Public Enum MELRADEX_File_Request_Flags As Long
        ''' <summary>
        ''' NotSet is the zero value. Every member set equal to it below carries no bit, so Or-ing
        ''' such a member into Flags changes nothing and (Flags And member) is always 0.
        ''' </summary>
        NotSet = &H0
        CreateDirectory = &H1
        FO_Request_DeltaFile = &H2
        UseBackupRead = &H4
        MELRADEX_File_Request_Force_Encryption = &H8
        ''' <summary>
        ''' The members are not in bit order: IsEFSFileFormat takes &amp;H80 here while &amp;H20 and
        ''' &amp;H40 follow it and &amp;H10 comes later, and IsSparseFileCopy's &amp;H400 sits far
        ''' below. Check the whole list before giving a new member a bit.
        ''' </summary>
        IsEFSFileFormat = &H80
        MELRADEX_File_Request_Process_Deltas = &H20
        UseRemoteDeltaCompression = &H40
        DeltaModeOn = &H10
        DestinationFileChanged = &H100
        UseBackupWrite = &H200
        UseSuresyncTempToCheckFileLock = &H8000000
        FileOpen_EnableOnCloseCRCCheck = &H800
        FileRDCWanted = &H1000
        MELRADEX_File_Request_BackupSemantics = &H2000
        MELRADEX_File_Request_CopyFile_CreateDeltaFile = &H4000
        MELRADEX_File_Request_UseVss = &H8000
        CopySecurity = &H10000
        CreateOutputFolder = &H20000
        DestinationDeleted = &H40000
        FilePathCreated = &H80000
        FO_Request_FileTruncate = &H100000
        GenerateCRCAndComp = &H200000
        MELRADEX_File_Open_Trust_File_Exists_Flag = &H400000
        MELRADEX_File_Request_By_Archive_Version = &H800000
        MELRADEX_File_Request_CopyFile_CalculateSourceChecksum = &H1000000
        MELRADEX_File_Request_Skip_Meta_Data = &H2000000
        MustCreateFile = &H4000000
        ''' <summary>
        ''' OpenTransacted holds bit 58 and sits among the bits below 32, while OpenForceTransacted
        ''' holds bit 44, so each must be tested by its own mask.
        ''' </summary>
        OpenTransacted = &H400000000000000L
        UseVSSForLockedFile = &H10000000
        BackupSecurity = &H20000000
        CanWriteStreams = &H40000000
        ''' <summary>
        ''' The L suffix matters here. Without it &amp;H80000000 is the Integer -2147483648, which
        ''' widened to Long becomes &amp;HFFFFFFFF80000000 and would set bits 31 through 63 at once.
        ''' </summary>
        CreatedOutputFolder = &H80000000L
        FileOpen_DeleteOnClose = &H100000000L
        FileOpen_IsSyncing = &H200000000L
        FileOpen_NeedSourceHash = &H400000000L
        FileOpen_Reanalyze = &H800000000L
        FileOpen_UseSrcVerifyFlag = &H1000000000L
        FileOpen_UsingBackupWrite = &H2000000000L
        ForceFullFileOpenRetry = &H4000000000L
        MELRADEX_File_Open_Allow_Overwrite = &H8000000000L
        MELRADEX_File_Open_Compare_To_Duplicate_File = &H10000000000L
        MELRADEX_File_Open_IsMelradexSqlFile = &H20000000000L
        MELRADEX_File_Request_GetActualSize = &H40000000000L
        MELRADEX_File_Request_OpenSourceSourceSecurityRead = &H80000000000L
        OpenForceTransacted = &H100000000000L
        RemoveCompressionAttribute = &H200000000000L
        AllowOverrideOpenDenyShare = &H400000000000L
        ArchiveEntry = &H800000000000L
        BackupAccess = &H1000000000000L
        DoNotEmptyDestinationDirectory = &H2000000000000L
        FileOpen_NoResume = &H4000000000000L
        FileOpen_TempOpened = &H8000000000000L
        FileOpen_VerifyOnly = &H10000000000000L
        FO_Request_DeltaForce = &H20000000000000L
        FO_Request_DeltaUsed = &H40000000000000L
        FO_Request_TimeStamp = &H80000000000000L
        FO_Request_TruncateUsed = &H100000000000000L
        ForceFullFileCopy = &H200000000000000L
        IsSparseFileCopy = &H400
        MELRADEX_File_Copy_EA = &H800000000000000L
        MELRADEX_File_Make_Nested_Dirs = &H1000000000000000L
        MELRADEX_File_Open_Attempt_NT_Backup_Privilege = &H2000000000000000L
        MELRADEX_File_Open_Overwrite = &H4000000000000000L
        ''' <summary>
        ''' These aliases reuse another member's value, so setting either name sets the same bit,
        ''' and ToString may show either name for it.
        ''' </summary>
        MELRADEX_File_Request_Write_SetSparseFile = IsSparseFileCopy
        MELRADEX_File_Request_Force_ReCreate = MustCreateFile
        MELRADEX_File_Request_CloseDelAfterOpen = FileOpen_DeleteOnClose
        UseExistingSnapshot = MELRADEX_File_Request_UseVss
        ''' <summary>Options the engine asks for that the file service does not act on: they carry no bit.</summary>
        MELRADEX_File_Request_AlwaysZeroLengthFile = NotSet
        MELRADEX_File_Request_Eof_Zero_Last_Write_Time = NotSet
        MELRADEX_File_Request_ExcludeSpecialFiles = NotSet
        MELRADEX_File_Request_FILE_WRITE_ATTRIBUTES = NotSet
        MELRADEX_File_Request_Preserve_Create_Time = NotSet
        MELRADEX_File_Request_Write_CopyAttributesFromSrcPath = NotSet
        MELRADEX_File_Request_CloseStopForceExclusiveAfterOpen = NotSet
        MELRADEX_File_Request_CloseStopSharingAfterOpen = NotSet
        MELRADEX_File_Request_OpenDestSecurityReadWrite = NotSet
        UseBackupFolder = NotSet
        ''' <summary>
        ''' None is zero like NotSet, so a Flags value of zero may print as any of the zero-valued
        ''' names.
        ''' </summary>
        None = NotSet
        ' No part sets these: they have no bit of their own while the 64 above are all named.
        MELRADEX_File_Request_FullBackupAvailable = NotSet
        MELRADEX_File_Request_SourceWasVss = NotSet
        ObtainFileIDForHardLink = NotSet
        OpenFlag_DeleteSource = NotSet
        OpenLockedFileForHashOrDelta = NotSet
        OpenReparentPoints = NotSet
        RestoreSecurity = NotSet
        RetryBecauseOpenReparsePoint = NotSet
        SoureOpenAlreadyCompleted = NotSet
        TargetFileAlreadyExists = NotSet
        VerifyLockedContentsSame = NotSet
        WriteToDestinationFile = NotSet
    End Enum

    ''' <summary>Where a path keeps its files.</summary>
    Public Enum MELRADEX_FILE_Storage_Type As Integer
        ''' <summary>
        ''' FileServer is 0, which is the value an unset StorageType holds, such as the one in
        ''' MELRADEXFindData.
        ''' </summary>
        FileServer = 0
    End Enum

    Public Property Version As Integer
    Public Property FileName As MELRADEXPathInfo
    Public Property DeltaPath As MELRADEXPathInfo
    ''' <summary>
    ''' TempName starts as an empty string, while FileName and DeltaPath start as Nothing until they
    ''' are set.
    ''' </summary>
    Public Property TempName As String = ""
    Public Property FileAccess As MELRADEXEnumLib.MELRADEXEnums.AccessFlags
    Public Property FileShareMode As MELRADEXEnumLib.MELRADEXEnums.ShareFlags
    Public Property FileDisposition As MELRADEXEnumLib.MELRADEXEnums.CreationFlags
    Public Property FileFlagsAttr As Integer
    Public Property FileHTemplate As IntPtr
    Public Property Flags As MELRADEX_File_Request_Flags
    ''' <summary>
    ''' FileRequest2 starts as Nothing. MELRADEXFileRequest2.Clone copies its security descriptor
    ''' bytes, so a cloned FileRequest2 does not share that array with the original.
    ''' </summary>
    Public Property FileRequest2 As MELRADEXFileRequest2
    ''' <summary>The Windows error of the open; 0 when it succeeded.</summary>
    Public Property ErrorCode As Integer
    Public Property TotalFileSize As Long
    Public Property RecoveredFileSize As Long
    ''' <summary>The file's last write time as a Windows file time.</summary>
    Public Property LastWriteTime As Long
    Public Property NumStreams As Integer
    Public Property HasNonDataStreams As Boolean
End Class
