Option Explicit On


''' <summary>The common object of a program: product identity, trace log, routine stack and last error.</summary>
Public Class MELRADEXCommon
    Implements IDisposable

    Public Enum EventSeverity
        None = 0
        Event_None = 0
        Notset = 0
        Information = 1
        Warning = 2
        Event_Warning = 2
        Major = 3
        SysError = 4
        Critical = 5
        SystemFail = 6
        Unknown = 0
        Message = 1
        Audit = 1
        Detail = 1
        Diag = 1
        Diagnostic = 1
        FileInfo = 1
        FullLogging = 1
        InfoLowImportance = 1
        Info_Detail = 1
        InformationAlert = 1
        SeverityInfo = 1
        ErrorWarning = 2
        Stopped = 2
        SyncErrFilesOnRetry = 2
        esrError = 3
        eNormalErr = 3
        ErrorWithoutWarning = 3
        Exception = 3
        ActionException = 3
        FailCommand = 3
        SyncErrResults = 3
        SyncErrRootPath = 3
        STRC = 5
        Shutdown = 5
        AssertError = 7
        [Error] = 7
        Failure = 5
        ActionFailure = 3
        SyncErrJobCanceled = 2
        WarningRoutineFailure = 2
        ''' <summary>From here up an error is written to the log (and sent to the server of the job).</summary>
        SendLogToServer = 3
        ErrorExceptionHandled = 4
        SevError = SysError
        Info = 1
        Informational = 1
        Notification = 1
        [Event] = 1
        Alert = 2
        Mixed = 2
        Err = [Error]
        Errors = [Error]
        esError = [Error]
        eError = [Error]
        MELRADEX_EVENT_SEVERITY_ERROR = [Error]
        DebugError = [Error]
        Severe = 8
        ErrorSevere = 8
        ErrorImmediate = 8
        ErrorAbort = 8
        sevCritical = 5
        CriticalWarning = 2
        CriticalError = 5
        ''' <summary>Nothing to write to the logs.</summary>
        NoLog = 0
        Success = 1
        MsgWarning = 2
        MELRADEXError = 4
        MsgError = 4
    End Enum

    Public Enum EventCategory
        None = 0
        Notset = 0
        Exception = 1
        DiskIntensive = 2
        UIError = 3
        Archived = 200
        Backups_BackupThinning = 201
        Backups_DeleteFileOrFolder = 202
        Backups_FolderCreateFailure = 203
        BaselineCurReqItemFSStart = 204
        BaselineCurReqItemFolderStart = 205
        CategoryCustomScanRetryWaitingForTargets = 206
        CategoryFldClean = 207
        CheckForDeletes = 208
        ConnectionLost = 210
        CopyLockedDB_10 = 211
        DateFilterRetry = 212
        [Delete] = 213
        DirtreeSyncLib_DitorHeavy = 214
        ErrorReadingFileDir = 215
        EventCategoryINFO = 216
        Events_34 = 217
        FailureToPerformLockAction = 218
        FailureToScanFolder = 219
        FailureToSyncFolderScan = 220
        File = 221
        FileActionAborted = 222
        FileExcluded = 223
        FileFilterExcluded = 224
        FileFiltered = 225
        FileIOAlternateStreamRetry = 226
        FileIODiskFull = 227
        FileIOErrAccessDenied = 228
        FileIOErrDisconnect = 229
        FileIOErrEncryption = 230
        FileIONameNotAllowed = 231
        FileIOPathNotFound = 232
        FileInUseRetriesExhausted = 234
        FileLockRetryWaiting = 235
        FileLocked = 236
        FileLockedRetry = 237
        FileRetryUnlock = 238
        FileSizeFilter = 239
        FileSizeFilterDeferred = 240
        FileSkipped = 241
        FileSystemInterface = 242
        FolderPathAccessDenied = 244
        FolderScanLost = 245
        FolderScans = 246
        FrameworkDatabase = 247
        GeneralIO = 249
        [Imports] = 250
        Interval_Begins = 251
        Interval_Ends = 252
        JobCanceled = 253
        JobCompleted = 254
        JobRestartWaiting = 255
        JobRun = 256
        JobStart = 257
        Jobs = 258
        Licensing = 260
        MELRADEXServices = 261
        MELRADEX_ProgressCatastrophicError = 262
        MELRADEX_ProgressFileInUse = 263
        MELRADEX_ProgressJobError = 264
        MELRADEX_ProgressPathRecovered = 265
        MELRADEX_ProgressRootScanPending = 266
        MELRADEX_ProgressScheduled = 267
        ManualTriggers = 268
        MigratingSharesRetentionPolicies = 269
        NewFolder = 270
        NoActionNeeded = 271
        NodeCreatedFromHistory = 272
        NodeOperationsInProgress = 273
        Operations = 274
        Other = 275
        ParentScan_19 = 276
        PriorityScan = 277
        ProgramIds = 279
        QueueMgr_SubfolderInvalid = 280
        QueuedFileCopyLocked = 281
        QueuedFileNotFound = 282
        RescanFolder = 283
        RescanRequest = 284
        RescanRoot = 285
        RootPathLocked = 286
        Rules = 287
        SchedTimeFiltersNotAffectingAll = 288
        ServiceError = 291
        ShutdownSuspend = 292
        SpiSyncObjectRules = 293
        Status = 294
        StepStart = 295
        Summary = 296
        SyncCancel = 297
        SyncCanceled = 298
        SyncErrCopyRetry = 299
        SyncException = 300
        SyncFilesSystemEvent = 301
        SyncProcessHeld = 302
        SyncProcessing = 303
        SyncSecurity = 304
        [System] = 305
        SystemError = 306
        System_Event_125 = 307
        UnknownError = 308
        VerAddLongName = 309
        VolumeNotConnected = 310
        VolumeProp = 311
        VssFailure = 312
        eActionAlert = 313
        eFolderAlert = 314
        ComService = 4
        QueueWork = 5
        OpeningObject = 6
        Synchronization = 7
        DirectoryNoExist = 8
        DirCreationFailed = 9
        Job_136 = 400
        Alerts_13 = 402
        Backup_66 = 403
        Cancel_47 = 404
        Job_12 = 405
        Monitoring_Change_Journals = 406
        Processing_Change_Journals = 407
        Processing_File_Locks = 408
        Queue_1 = 409
        Queue_11 = 410
        Request_47 = 411
        Schedule_0 = 412
        Script_23 = 413
        SyncFailure = 414
        SyncTextWarning = 415
        System_64 = 416
        System_67 = 417
        System_69 = 418
        Synchronize = 420
        ActionCancelled = 10
        ActionErr = 11
        AgentConnect = 12
        AgentVersion = 13
        ArchiveCopy = 14
        ArchiveErr = 15
        BackupErr = 16
        BUG = 17
        Cancelled = 18
        catLogon = 19
        CommunicationFailed = 20
        Compare = 21
        Connecting = 22
        CopyDelta = 23
        CopyWrite = 24
        CorruptFile = 25
        CreateDir = 26
        DATA = 27
        DataTransmissionError = 28
        DeleteErr = 29
        DestErr = 30
        Destination = 31
        eConnection = 32
        Errors = 33
        eScripts = 34
        FileCreate = 35
        FileEncrypted = 36
        FileInUse = 37
        FileIOError = 38
        FileOperations = 39
        Files = 40
        FileSpace = 41
        FileSpaceAborted = 42
        FileSystem = 43
        ecFileSystem = 43
        FileUpdate = 44
        FtpError = 45
        General = 46
        IntegrityViolation = 47
        IOError = 48
        ManageFilesystemObjects = 49
        MELRADEX_EVENT_CATEGORY_REDIR_TARGET = 50
        NETWORK = 51
        ParameterError = 52
        PartialSuccess = 53
        Rename = 54
        RequestCopy = 55
        RequestFileIOConnection = 56
        ROBOCOPY = 57
        Security = 58
        SecurityChanges = 59
        SecurityErr = 60
        Service = 61
        SourceCollision = 62
        SourceErr = 63
        SourceFileContainedChanges = 64
        Success = 65
        TASK = 66
        Timeout = 67
        Transmissions = 68
        Unexpected_Exceptions = 69
        UnexpectedError = 70
        UnexpectedFailure = 71
        Unrecover = 72
        WriteEncryptedFile = 73
        WriteFails = 74
        Cancellation = 75
        Codes = 76
        ConnectionFailure = 77
        Connectivity = 78
        DeleteFailure = 79
        FileOpenFails = 80
        FileServerFailure = 81
        FileVerificationFailure = 82
        Internal = 83
        PathErr = 84
        ServiceShutdown = 85
        Configuration = 86
        IO = 87
        ObjectMissing = 88
        Software = 89
        SourceAccess = 90
        CatComService = ComService
        License = 91
        Validation = 92
        Communication = 93
        ValidationWarning = Validation
        ''' <summary>A call of the operating system failed.</summary>
        OSErrors = 94
        Schedule = 95
        ''' <summary>The message is one the receiver handles in its own way (a warning of a request it carried out).</summary>
        MsgSpecialHandling = 96
        ''' <summary>A queued item waits to be tried again.</summary>
        Processing_Retry = 97
    End Enum

    Public Enum ProductIds
        Undefined = 0
        SureSync = 1
        MigratePro = 2
        SureSyncAddIn = 3
        MELRADEXCK_Client = 4
        MELRADEXCK_DeskTool = 5
        MELRADEXCK_ScheduleService = 6
        MELRADEXCK_Server = 7
        MELRADEXCK_WinService = 8
        Sync = SureSync
        SureSync70 = 20
        DirSync = 21
        FileSystemWatcher = 22
        MELRADEXProduct_AFP = 23
        CloudSync = 24
        SurePathSync = 9
        VirtualSource = 10
        VirtualTarget = 11
        PROD_CLIENT_EM = 12
        PROD_COMSVC_EM_STATUS = 13
        PROD_COMSVC_EM_SYNC = 14
        PROD_COMSVC_SS = 15
        PROD_SYNC_SERVER = 16
        [SyncLock] = 17
        SyncEndpoint = 18
    End Enum

    Public Enum ProductCategories
        Undefined = 0
        CloudP = 100
        DRsync = 101
        DataSync = 102
        OEMServer = 103
        ObjectMover = 104
        SQLsync = 105
        Services = 106
        SureSyncCdp = 107
        SureSyncStation = 108
        Sync = 109
        WebApp = 110
        eBranenex = 111
        LetUsers = 112
        MigratePro = 1
        Cloud = 113
        SureSync = 2
        SqlServerBackup = 3
        SPInfinity = 4
        SPExecute = 5
        SPBridge = 6
        Plain = 7
        MELRADEX_ProductCat_2011_Ult = 8
        MELRADEX_ProductCat_2011_Pro = 9
        MELRADEX_ProductCat_2011_Peer = 10
        MELRADEX_PRO = 11
        MELRADEX_EDGE = 12
        MELRADEX_BPRO = 13
        MELRADEXEnterprise = 14
        MELRADEXDiscover = 15
        GlobalControl = 16
        FileIO = 17
        FileCmd = 18
        ControlCenter = 19
        Engine = 20
        MFTHub = 21
        MFTHubConsole = 22
        QuickAccess = 23
        MELRADEXConfigOnline = 24
        Backup = 25
        SyncOnline = 26
        SureBackup = Backup
        SureSyncOnline = SyncOnline
        MProSyncStatusD = 200
        ProductCategoryWanWinSyncPro = 201
    End Enum

    ''' <summary>Messages of the catalogue (MELRADEX_Msg) that callers name.</summary>
    Public Enum Messages
        _4910_Server__0__Volume__1_ = 4910
        _4911_Possible_last_message_ = 4911
        _5831_Volume_is__0__Expected_volume_type_NTFS_or_ReFS_ = 5831
    End Enum

    Public Enum MELRADEXProgramIds
        Unassigned = 0
        SyncCmd = 1
        MELRADEXClientAgent = 2
        SureBackup = 3
        SJS2 = 4
        SyncFiles = 20
        SchedMgr = 5
        SureSync = 6
        VirtualSource = 7
        MelradexCloud = 8
        MELRADEXFileIOFederator = 9
        MELRADEXFileCopyConsoleExe = 10
        MELRADEXDiscoveryExe = 11
        MELRADEXFileIOAuditor = 12
        ProgID_FastSync = 13
        ProgID_FastScan = 14
        SureSyncClient = 15
        QuickAccessClient = 16
        ProductLicense = 17
        MELRADEXLocking = 18
        MELRADEXLockManager = 19
        MELRADEXStatusControl = 20
        ProgId_Client = 21
        ProgId_Service = 22
        ProgId_Comservice = 23
        Scheduler = 24
        PreviewForm = 40
    End Enum

    ''' <summary>Event ids of the application event log.</summary>
    Public Enum EventCodes
        GeneralEvent_OK = 0
    End Enum

    Private Class RoutineState
        Public Routines As New List(Of String)
        Public SessionId As String = ""
        Public LogTaskId As String = ""
    End Class

    <ThreadStatic> Private Shared t_State As RoutineState
    Private m_LastError As MELRADEXException
    Private m_UserInterface As Boolean

    ''' <param name="ProductName">Name of the product; it names the data folders and the trace.</param>
    ''' <param name="UserInterface">True when the program may show messages to a user.</param>
    Public Sub New(ProductName As String, ProductId As ProductIds, ProductVersion As String, AssemblyVersion As String,
                   UserInterface As Boolean, ProgramId As MELRADEXProgramIds)
        Me.ProductName = ProductName
        Me.MELRADEX_ProductId = ProductId
        Me.ProductVersion = ProductVersion
        Me.AssemblyVersion = AssemblyVersion
        Me.MELRADEXProgramId = ProgramId
        m_UserInterface = UserInterface
        cMELRADEXLog = New MELRADEXLog(Me, "", ProductTracePrefix & MELRADEX_ProgramName)
    End Sub

    Public Property ProductName As String
    Public Property MELRADEX_ProductId As ProductIds
    Public Property ProductVersion As String
    Public Property AssemblyVersion As String
    Public Property MELRADEXProgramId As MELRADEXProgramIds
    Public Property cMELRADEXLog As MELRADEXLog
    Public Property DebugMode As Boolean
    ''' <summary>Set when the program is to end; long loops test it.</summary>
    Public Property MELRADEX_TerminateProgram As Boolean

    Public Property NoUserInterface As Boolean
        Get
            Return Not m_UserInterface OrElse Not Environment.UserInteractive
        End Get
        Set(value As Boolean)
            m_UserInterface = Not value
        End Set
    End Property

    Public ReadOnly Property MELRADEX_ProgramName As String
        Get
            Return MELRADEXProgramId.ToString
        End Get
    End Property

    Public ReadOnly Property MachineNameUpper As String
        Get
            Return MachineName.LocalMachine.ComputerNameUpper
        End Get
    End Property

    ''' <summary>The category of the product: MigratePro or SureSync for those products.</summary>
    Public ReadOnly Property ProductCategory As ProductCategories
        Get
            If MELRADEX_ProductId = ProductIds.SureSync Then Return ProductCategories.SureSync
            Return If(MELRADEX_ProductId = ProductIds.MigratePro, ProductCategories.MigratePro, ProductCategories.Undefined)
        End Get
    End Property

    ''' <summary>The user's registry key of this product version, below HKEY_CURRENT_USER.</summary>
    Public ReadOnly Property ProductRegBaseKeyWithVer As String
        Get
            Return "Software\" & ProductName & "\" & ProductVersion.Split("."c)(0)
        End Get
    End Property

    Public ReadOnly Property ProductTracePrefix As String
        Get
            Return ProductName & " "
        End Get
    End Property

    Public Function MELRADEX_ProductNameFromId(Id As ProductIds) As String
        Return Id.ToString
    End Function

    Public Function MELRADEX_PublishedVersion() As String
        Return ProductVersion
    End Function

    ''' <summary>Span rounded to the nearest whole multiple of Seconds seconds.</summary>
    Public Shared Function RoundSeconds(Span As TimeSpan, Seconds As Integer) As TimeSpan
        Return TimeSpan.FromSeconds(Math.Round(Span.TotalSeconds / Seconds) * Seconds)
    End Function

    ''' <summary>Folder below a user's documents that holds this product's files, starting with a backslash.</summary>
    Public ReadOnly Property BaseFolderForProduct As String
        Get
            Return "\" & ProductName
        End Get
    End Property

    ''' <summary>Folder of data shared by every user of this product version, ending with a backslash.</summary>
    Public ReadOnly Property SharedDataFolderForProductVersion As String
        Get
            Dim Major As String = ProductVersion.Split("."c)(0)
            Return MELRADEX_BackslashAtEnd(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & BaseFolderForProduct & Major)
        End Get
    End Property

    Public ReadOnly Property OperatingSystemName As String
        Get
            Return Environment.OSVersion.VersionString
        End Get
    End Property

    ''' <summary>True on a 64-bit operating system.</summary>
    Public ReadOnly Property Is_x64 As Boolean
        Get
            Return Environment.Is64BitOperatingSystem
        End Get
    End Property

    Public ReadOnly Property Is_x64Mode As Boolean
        Get
            Return Environment.Is64BitProcess
        End Get
    End Property

    Private Shared ReadOnly Property State As RoutineState
        Get
            If t_State Is Nothing Then t_State = New RoutineState
            Return t_State
        End Get
    End Property

    ''' <summary>Session of the calling thread, shown in the trace headers.</summary>
    Public Property ThreadSessionId As String
        Get
            Return State.SessionId
        End Get
        Set(value As String)
            State.SessionId = value
        End Set
    End Property

    ''' <summary>Task of the calling thread, shown in the trace headers.</summary>
    Public Property LogTaskId As String
        Get
            Return State.LogTaskId
        End Get
        Set(value As String)
            State.LogTaskId = value
        End Set
    End Property

    ''' <summary>Errors of these severities the program takes before it stops.</summary>
    Public Property MELRADEX_ErrorCountMaxCritical As Integer
    Public Property MELRADEX_ErrorCountWarnings As Integer

    '===================== Routine stack =============================
    ''' <summary>Enters a routine on the calling thread's stack.</summary>
    ''' <returns>The stack depth before the push; give it to MELRADEX_RoutinePop.</returns>
    Public Function MELRADEX_RoutinePush(RoutineName As String, Optional Level As Integer = -2) As Integer
        Dim Depth As Integer = State.Routines.Count
        State.Routines.Add(RoutineName)
        Return Depth
    End Function

    ''' <summary>Leaves the routines entered since the push that returned Depth.</summary>
    Public Sub MELRADEX_RoutinePop(Depth As Integer)
        Dim Routines = State.Routines
        If Depth >= 0 AndAlso Depth < Routines.Count Then Routines.RemoveRange(Depth, Routines.Count - Depth)
    End Sub

    Public ReadOnly Property MELRADEX_StackEntries As Integer
        Get
            Return State.Routines.Count
        End Get
    End Property

    '===================== Last error =============================
    ''' <summary>Records an error as the current one and traces it.</summary>
    ''' <param name="ErrNumber">Error number; 0 takes one from the exception.</param>
    ''' <param name="DllError">A Windows error number to decode, or -1 for none.</param>
    ''' <param name="ClearErr">True to record the error but leave no current error.</param>
    Public Sub MELRADEX_ErrAttach(Optional ErrNumber As Integer = 0, Optional Description As String = "",
                                  Optional Trace As Boolean = True, Optional ShowMsg As Boolean = False,
                                  Optional DllError As Integer = -1, Optional ClearErr As Boolean = False,
                                  Optional Severity As EventSeverity = EventSeverity.None,
                                  Optional Category As EventCategory = EventCategory.None,
                                  Optional Exception As Exception = Nothing, Optional Suffix As String = "")
        If ErrNumber = 0 AndAlso DllError > 0 Then ErrNumber = -DllError
        If Severity = EventSeverity.None Then Severity = EventSeverity.Event_Warning
        If Category = EventCategory.None Then Category = EventCategory.Exception
        Dim Err As New MELRADEXException(Me, Trace, Exception, ErrNumber, Description, Severity, Category, Suffix)
        m_LastError = If(ClearErr, Nothing, Err)
        If ShowMsg Then MELRADEX_DebugNotify(Err.Message, MsgBoxStyle.Critical, True)
    End Sub

    ''' <summary>Records source as the current error (none with ClearErr) and traces it.</summary>
    Public Sub MELRADEX_ErrAttach(source As Exception, Optional ClearErr As Boolean = False)
        MELRADEX_ErrAttach(0, "", True, False, -1, ClearErr, EventSeverity.None, EventCategory.None, source)
    End Sub

    Public Sub MELRADEX_ErrClear()
        m_LastError = Nothing
    End Sub

    Public ReadOnly Property MELRADEXErr_LastException As MELRADEXException
        Get
            Return m_LastError
        End Get
    End Property

    ''' <summary>Number of the current error, 0 for none; setting 0 leaves no current error.</summary>
    Public Property MELRADEXErr_Number As Integer
        Get
            Return If(m_LastError Is Nothing, 0, m_LastError.ErrNumber)
        End Get
        Set(value As Integer)
            If value = 0 Then
                m_LastError = Nothing
            ElseIf m_LastError Is Nothing Then
                m_LastError = New MELRADEXException(Me, "", False, value)
            Else
                m_LastError.ErrNumber = value
            End If
        End Set
    End Property

    Public Property MELRADEXErr_Description As String
        Get
            Return If(m_LastError Is Nothing, "", m_LastError.Message)
        End Get
        Set(value As String)
            If m_LastError Is Nothing Then m_LastError = New MELRADEXException(Me, "", False)
            m_LastError.SetMessage(value)
        End Set
    End Property

    ''' <summary>Name of this computer.</summary>
    Public Function MELRADEX_GetComputerName() As String
        Return MachineName.LocalMachineName
    End Function

    ''' <summary>Tells the user of the current error, or of Msg; without a user interface, traces it.</summary>
    Public Sub MELRADEX_DebugNotify(Optional Msg As String = "", Optional Style As MsgBoxStyle = MsgBoxStyle.Critical, Optional Force As Boolean = False)
        If Len(Msg) = 0 AndAlso m_LastError IsNot Nothing Then Msg = m_LastError.Message
        If Len(Msg) = 0 Then Exit Sub
        MELRADEXMsgBox(Msg, Style, ProductName, MsgBoxResult.Ok)
    End Sub

    ''' <summary>Records Ex as the current error and tells the user of it (or the trace, without a user interface).</summary>
    Public Sub MELRADEX_DebugNotify(Ex As Exception, Desc As String, Optional Style As MsgBoxStyle = MsgBoxStyle.Critical)
        MELRADEX_ErrAttach(0, Desc, True, False, -1, False, EventSeverity.None, EventCategory.None, Ex)
        MELRADEX_DebugNotify("", Style, True)
    End Sub

    ''' <summary>Security identifier of this computer; "" with the error's number in LastError when it can't be had.</summary>
    Public Function MELRADEX_GetLocalComputerSID(ByRef LastError As Integer) As String
        Try
            Dim Account As New Security.Principal.NTAccount(MachineName.LocalMachine.ComputerName)
            Return Account.Translate(GetType(Security.Principal.SecurityIdentifier)).Value
        Catch ex As Exception
            LastError = ex.HResult
            Return ""
        End Try
    End Function

    ''' <summary>Shows a message box, or traces and writes the prompt to the console and returns DefaultResult without a user interface.</summary>
    Public Function MELRADEXMsgBox(Prompt As String, Optional Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly,
                                   Optional Title As String = "", Optional DefaultResult As MsgBoxResult = MsgBoxResult.Ok) As MsgBoxResult
        If NoUserInterface Then
            If cMELRADEXLog IsNot Nothing AndAlso cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg("MsgBox: " & Prompt)
            Console.WriteLine(Prompt)
            Return DefaultResult
        End If
        Return MsgBox(Prompt, Buttons, If(Len(Title) = 0, ProductName, Title))
    End Function

    ''' <summary>Writes an entry in the application event log and the trace.</summary>
    Public Sub MELRADEX_LogEvent(Msg As String, Optional EntryType As EventLogEntryType = EventLogEntryType.Error, Optional EventId As Integer = 0)
        If cMELRADEXLog IsNot Nothing AndAlso cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(EntryType.ToString & " event " & EventId & ": " & Msg)
        Try
            EventLog.WriteEntry(ProductName, Msg, EntryType, EventId)
        Catch ex As Exception
        End Try
    End Sub

    '===================== Strings, paths and time =============================
    Public Function MELRADEX_BackslashAtEnd(Path As String, Optional Separator As String = "\") As String
        If Path.EndsWith(Separator) Then Return Path
        Return Path & Separator
    End Function

    ''' <summary>Path without its trailing backslashes; IfEmpty when nothing else is left.</summary>
    Public Function MELRADEX_NoBackslashAtEnd(Path As String, Optional IfEmpty As String = "") As String
        Dim Result As String = If(Path, "").TrimEnd("\"c)
        Return If(Result.Length = 0, IfEmpty, Result)
    End Function

    ''' <summary>Text made literal for the Like operator: its wildcards ? * # and [ each stand in brackets.</summary>
    Public Function MELRADEX_RemoveLikeCharacters(Text As String) As String
        Dim Result As New Text.StringBuilder(Len(Text) + 8)
        For Each c As Char In If(Text, "")
            If c = "?"c OrElse c = "*"c OrElse c = "#"c OrElse c = "["c Then Result.Append("["c).Append(c).Append("]"c) Else Result.Append(c)
        Next
        Return Result.ToString
    End Function

    Public Function ForceValidFileName(Name As String) As String
        For Each c As Char In IO.Path.GetInvalidFileNameChars
            Name = Name.Replace(c, "_"c)
        Next
        Return Name
    End Function

    ''' <summary>Takes the text before the first Delimiter out of Source and returns it; with no delimiter, all of Source.
    ''' A token enclosed in double quotes comes back without them, a doubled quote inside it as one quote.</summary>
    Public Function MELRADEX_ParseDelimitedString(ByRef Source As String, Optional Delimiter As String = " ") As String
        If Source Is Nothing Then Source = ""
        Dim At As Integer = Source.IndexOf(Delimiter, StringComparison.Ordinal)
        Dim Token As String
        If At < 0 Then
            Token = Source
            Source = ""
        Else
            Token = Source.Substring(0, At)
            Source = Source.Substring(At + Delimiter.Length)
        End If
        If Token.Length > 1 AndAlso Token.StartsWith("""") AndAlso Token.EndsWith("""") Then Token = Token.Substring(1, Token.Length - 2).Replace("""""", """")
        Return Token
    End Function

    ''' <summary>The folder part of Path (text up to its last backslash), with or without the backslash at its end.</summary>
    Public Function MELRADEX_GetDirFromPath(Path As String, Optional BackslashAtEnd As Boolean = True) As String
        Dim At As Integer = Path.LastIndexOf("\"c)
        If At < 0 Then Return ""
        Return If(BackslashAtEnd, Path.Substring(0, At + 1), Path.Substring(0, At))
    End Function

    ''' <summary>Path as other machines reach it: a path on a local drive letter becomes \\computer\X$\...; others stay.</summary>
    Public Function MELRADEX_UNCPath(Path As String) As String
        If Len(Path) < 2 OrElse Path(1) <> ":"c Then Return Path
        If New IO.DriveInfo(Path.Substring(0, 1)).DriveType = IO.DriveType.Network Then Return Path
        Return "\\" & Environment.MachineName & "\" & Path.Substring(0, 1) & "$" & Path.Substring(2)
    End Function

    ''' <summary>Takes a lock file: opens (or creates) it with no sharing and keeps it open.</summary>
    ''' <returns>The open stream, which holds the lock until closed; Nothing when another holder has it.</returns>
    Public Function MELRADEX_FileLockSet(LockFilePath As String) As IO.FileStream
        Try
            Return New IO.FileStream(LockFilePath, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
        Catch ex As IO.IOException
            If cMELRADEXLog IsNot Nothing AndAlso cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg("Lock file is in use: " & LockFilePath)
            Return Nothing
        End Try
    End Function

    ''' <summary>Allocates Size bytes of unmanaged memory; free it with MELRADEX_MemoryFree.</summary>
    Public Function MELRADEX_MemoryAllocate(Size As Integer) As IntPtr
        Return Runtime.InteropServices.Marshal.AllocHGlobal(Size)
    End Function

    Public Sub MELRADEX_MemoryFree(Memory As IntPtr)
        Runtime.InteropServices.Marshal.FreeHGlobal(Memory)
    End Sub

    Public Function MELRADEX_GetLogonId() As String
        Return Environment.UserName
    End Function

    ''' <summary>Sleeps between MinMilliseconds and MaxMilliseconds, so that waiting threads do not wake together.</summary>
    Public Sub MELRADEX_SleepRandom(MinMilliseconds As Integer, MaxMilliseconds As Integer, Optional DoEvents As Boolean = True)
        MELRADEX_Sleep(New Random().Next(MinMilliseconds, MaxMilliseconds + 1), DoEvents)
    End Sub

    Public Sub MELRADEX_Sleep(Milliseconds As Integer, Optional DoEvents As Boolean = True)
        Threading.Thread.Sleep(Milliseconds)
    End Sub

    Public Shared Function GetCurrentProcessId() As Integer
        Return Process.GetCurrentProcess.Id
    End Function

    ''' <summary>Seconds from a high-resolution clock.</summary>
    Public Shared Function HighResTimer() As Double
        Return Stopwatch.GetTimestamp / Stopwatch.Frequency
    End Function

    ''' <summary>Text of a Windows error number.</summary>
    Public Shared Function DecodeAPIError(ApiError As Integer) As String
        Return New ComponentModel.Win32Exception(ApiError).Message
    End Function

    ''' <summary>Stack trace of the caller, less SkipFrames frames; with file and line numbers in debug mode.</summary>
    Public Shared Function StackTrace(DebugMode As Boolean, Optional SkipFrames As Integer = 1) As String
        Return MELRADEX_RemoveStringsInParens(New Diagnostics.StackTrace(SkipFrames, DebugMode).ToString)
    End Function

    ''' <summary>Drops the parameter lists "(...)" from each line of a stack trace.</summary>
    Public Shared Function MELRADEX_RemoveStringsInParens(Text As String) As String
        If Text Is Nothing Then Return ""
        Return System.Text.RegularExpressions.Regex.Replace(Text, "\([^()]*\)", "")
    End Function

    ''' <summary>Text of a value; Nothing and DBNull give "".</summary>
    Public Function MELRADEX_StringFromObj(Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        Return CStr(Value)
    End Function

    ''' <summary>True on Windows Vista and later, where each user keeps a data folder of his own.</summary>
    Public ReadOnly Property MELRADEX_IsVista As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6
        End Get
    End Property

    ''' <summary>The four parts of a version, most significant first, as one comparable Integer: 7, 2, 10, 21 gives &amp;H07020A15.</summary>
    Public Function BytesToInt(ParamArray Bytes() As Byte) As Integer
        Return (CInt(Bytes(0)) << 24) Or (CInt(Bytes(1)) << 16) Or (CInt(Bytes(2)) << 8) Or Bytes(3)
    End Function

    ''' <summary>The 64-bit number whose upper half is High and lower half Low.</summary>
    Public Shared Function MELRADEX_IntegersToLong(High As Integer, Low As Integer) As Long
        Return (CLng(High) << 32) Or (CLng(Low) And &HFFFFFFFFL)
    End Function

    ''' <summary>Splits Value into its upper (High) and lower (Low) 32 bits.</summary>
    Public Shared Sub MELRADEX_LongToIntegers(ByRef High As Integer, ByRef Low As Integer, Value As Long)
        High = CInt(Value >> 32)
        Low = BitConverter.ToInt32(BitConverter.GetBytes(Value), 0)
    End Sub

    ''' <summary>Writes the trace lines this thread still holds back, and forgets the thread.</summary>
    Public Sub ThreadRelease()
        If cMELRADEXLog IsNot Nothing Then cMELRADEXLog.ThreadRelease()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If cMELRADEXLog IsNot Nothing Then cMELRADEXLog.Dispose()
        cMELRADEXLog = Nothing
    End Sub

    ''' <summary>Network provider types (the high word of a server's NetType).</summary>
    Public Enum NetworkTypes
        NETWARE = &H30000
        BANYAN = &H80000
        NETWORK_NFS10_SERVER = &H1A0000
        NETWORK_NFS20_SERVER = &H1B0000
        NETWORK_NFS30_SERVER = &H1C0000
    End Enum

    ''' <summary>"Domain\User on Machine": who made a change, for the AlterUser columns.</summary>
    Public Shared ReadOnly Property UserAndMachineNames As String
        Get
            Return $"{Environment.UserDomainName}\{Environment.UserName} on {MachineName.LocalMachineName}"
        End Get
    End Property

    ''' <summary>The Windows name of an operating system version, as a workstation or a server edition.</summary>
    Public Function GetOperatingSystemName(VersionMajor As Integer, VersionMinor As Integer, IsWorkstation As Boolean) As String
        Select Case VersionMajor * 10 + VersionMinor
            Case 50 : Return "Windows 2000"
            Case 51 : Return "Windows XP"
            Case 52 : Return If(IsWorkstation, "Windows XP x64", "Windows Server 2003")
            Case 60 : Return If(IsWorkstation, "Windows Vista", "Windows Server 2008")
            Case 61 : Return If(IsWorkstation, "Windows 7", "Windows Server 2008 R2")
            Case 62 : Return If(IsWorkstation, "Windows 8", "Windows Server 2012")
            Case 63 : Return If(IsWorkstation, "Windows 8.1", "Windows Server 2012 R2")
            Case 100 : Return If(IsWorkstation, "Windows 10", "Windows Server 2016")
            Case Else : Return ""
        End Select
    End Function
End Class
