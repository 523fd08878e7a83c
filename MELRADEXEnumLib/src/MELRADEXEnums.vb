Option Explicit On

''' <summary>The product's shared enumerations.</summary>
Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>Rights a Security row grants: 1 full control, 2 to 32 single rights; 64 to 2048 knock the same rights out.</summary>
    <Flags>
    Public Enum PermissionGrantedFlags
        None = 0
        ''' <summary>Stop a running job.</summary>
        [Stop] = &H4
        FullControl = &H1
        AllPermissions = FullControl
        Administrator = FullControl
        AbortJob = [Stop]
        ViewJobs = &H8
        NoFullControl = &H40
        DefineRelations = &H1000
        ModifyObjects = &H2000
        ClearQ = &H4000
        RescanFiles = &H8000
        AllowTestRun = &H10000
        NoRelationChange = &H20000
        NoObjectChange = &H40000
        NoClearQ = &H80000
        NoTestOption = &H100000
        NoData = &H200000
        NoAccessGranted = &H400000
        ''' <summary>Start a job.</summary>
        JobStart = &H2
        JobStop = &H4
        ''' <summary>Start a job from a script.</summary>
        JobStart_Script = &H10
        ''' <summary>Stop a job from a script.</summary>
        JobStop_Script = &H20
    End Enum

    ''' <summary>What a program's trace records besides its lines.</summary>
    <Flags>
    Public Enum LogDetailLevels
        ''' <summary>The memory in use, once a minute.</summary>
        EveryMinute = &H1
        LogLevelDebug = &H2
        TraceNull = 0
        TraceMemory = EveryMinute
        TurnOnMemoryStats = EveryMinute
        TraceServicesJournal = &H800
        TraceSvcTransReqRep = &H1000
        TraceSvcRequestTypes = &H2000
        TraceSvcProgressMessages = &H4000
        TurnOnFileIO = &H8000
        TurnOnLockingDriver = &H10000
        JrnlIOLogging = &H20000
        DeferStartStop = &H40000
        DEBUG_FLAG_DB_TIMERS = &H80000
        DEBUG_FLAG_ENUMERATION = &H100000
        DEBUG_FLAG_EXPLORER_TIMERS = &H200000
        DEBUG_FLAG_INITINFO = &H400000
        DEBUG_FLAG_JOBDEBUG = &H800000
        DEBUG_FLAG_UPDATE_QUEUE = &H1000000
        None = 0
        ''' <summary>The status service's trace in full detail.</summary>
        MaxDetail = &H100
        ''' <summary>The change journal service's trace in full detail.</summary>
        Journal_MaxDetail = &H200
        ''' <summary>The change journal service traces the journal records it reads.</summary>
        JournalTrace = &H400
        ''' <summary>Trace the details of each request.</summary>
        LogDetailTrace = &H2
        MemoryStats = EveryMinute
        LogMemory = EveryMinute
        ''' <summary>A job of the journal service traces while its locking starts.</summary>
        LockMgrInit = &H800
        ''' <summary>The file locking driver traces too.</summary>
        LockMgrDeep = &H1000
        TraceDrivers = LockMgrDeep
        TraceJournal = JournalTrace
        MemoryMon = &H1
    End Enum

    ''' <summary>Bits of RelationRoots.Flags.</summary>
    <Flags>
    Public Enum RelationRootFlags
        RR_MarkedForDeletion = &H40000000
    End Enum

    ''' <summary>Bits of Schedules.Flags.</summary>
    <Flags>
    Public Enum ScheduleFlags
        SH_MarkedForDelete = &H40000000
        TraceJob = &H1
        TraceRotate = &H2
        TraceIOData = &H4
        TraceDriver = &H8
        LogDetailReqJobInitialization = &H10
        LogDETimers = &H20
        LogDESql = &H80
        LogRTStarts = &H100
        LogDetLockDriv = &H200
        WriteFileStats = &H400
        RunScriptRemote = &H800
        RunScriptRemote2 = &H1000
        UseDailyTermTime = &H2000
        CancelCopiesAtEndOfInterval = &H4000
        WasOnHold = &H10000
        Delete = SH_MarkedForDelete
        DoInitialize = &H20000
        InitializeOnService = &H80000
        IsInitialSync = &H100000
        IsVersioningJob = &H200000
        IsCloudSync = &H400000
        IsCloudGroup = &H800000
        ExclusiveFTPLock = &H8000000
        CustomCalled = &H40000
        SchedNeverDisable = &H40
        MultiWaySync = &H2000000
        ForceDifferentialBackup = &H1000000
        ForceLogBackup = &H4000000
        AllowInSyncLocks = &H8000
        ''' <summary>The job runs as the 64-bit engine where it can.</summary>
        Run64Bit = &H20000000
        ''' <summary>The job's programs run in 32-bit mode.</summary>
        SF_32bitsched = &H10000000
    End Enum
    <Flags>
    Public Enum TokenPrivileges
        None = 0
        Default_Required = &H6
        PersistentSecurity_Anyone = &H8
        Streams_Anyone = &H10
        ''' <summary>Take ownership of files (SeTakeOwnershipPrivilege).</summary>
        TakeOwnership = &H1
        ''' <summary>Write files and security as a restore does (SeRestorePrivilege).</summary>
        Restore = &H2
        ''' <summary>Read files as a backup does (SeBackupPrivilege).</summary>
        Backup = &H4
        ''' <summary>The privileges each kind of file action may use.</summary>
        QueryServerFiles = Backup
        OpenServerFiles = Backup
        AlterServerFiles = Backup Or Restore Or TakeOwnership
        DeleteServerFiles = Backup Or Restore
    End Enum

    ''' <summary>Shows a 64-bit key whose high 16 bits hold a hub id as "hub:key".</summary>
    Public Shared Function DisplayKeyWithHubId(Key As Long) As String
        Return String.Format("{0}:{1:n0}", Key >> 48, Key And &HFFFFFFFFFFFFL)
    End Function
End Class
