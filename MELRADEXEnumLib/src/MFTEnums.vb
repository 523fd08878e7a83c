Option Explicit On

''' <summary>Enumerations of the agents (file status, alerts, bindings and configuration flags).</summary>
Public NotInheritable Class MFTEnums
    <Flags> Public Enum Alert_Flags As Integer
        None = 0
    End Enum

    <Flags> Public Enum AlertFilter_FilterTypes As Integer
        None = 0
        ''' <summary>A root could not be reached; VerifiedRootOnline resolves these alerts.</summary>
        RootOffline = 2
        AlertFilterNone = None
        eNone = None
        eNotSet = None
        Errors = 3
        eErrors = Errors
        AlertFilterErrors = Errors
        Warnings = 4
        Abort = 5
        eLogs = 6
        Server = 7
        UserLicense = 8
        Licensing = UserLicense
        eLicense = UserLicense
        Path = 9
        Jrnl = 10
        FileInUse = 11
        Configuration = 12
        eSubDirAcessed = 13
        SynchronizeReported = 14
        SyncQueued = 15
        Preview = 16
        PathErrors = 17
        MustHandlePathOff = 18
        JobErrors = 19
        HandledExceptions = 20
        FileCopy = 21
        ConnectionLost = 22
        AgentConnectFailure = 23
        Security = 24
        [Default] = Errors
        SyncCompletion = 25
        ''' <summary>Every type of alert.</summary>
        All = -1
    End Enum

    ''' <summary>Transport of an agent's listen port.</summary>
    Public Enum BindingTypes
        [New] = 0
        tcp = 1
        namedpipe = 2
        NamedPipes = namedpipe
        HTTP = 3
        HttpsS = 4
        Udp = 5
        NetPipe = namedpipe
        ''' <summary>Any binding: a search that matches each.</summary>
        Both = 9
        netTcpBinding = tcp
    End Enum

    ''' <summary>Security of an agent's listen port; Default takes the library's default type.</summary>
    Public Enum EncryptionTypes
        [Default] = 0
        None = 1
        Windows = 2
        SSL = 3
        MaxValue = 4
        Unspecified = [Default]
        ''' <summary>Any security: a search that matches each.</summary>
        Unknown = 5
    End Enum

    ''' <summary>Role and options of an agent's listen port.</summary>
    <Flags> Public Enum AgentConfig_Flags
        None = 0
        SQM_Server = &H1
        DiscoverableInterface = &H2
        Scheduler = &H8
        RPCUnsecured = &H20
        RPCSecured = &H40
        AllowLocalControl = &H80
        ConfigServerRecord = &H4
        ''' <summary>A program connected to this agent, answered through its callback.</summary>
        ActiveCallback = &H100
        AllowFileIO = &H200
        FileIOService = &H4000
        ''' <summary>A console (user interface).</summary>
        GUI = &H800
        ''' <summary>An agent already contacted, whose version is known.</summary>
        PingContacted = &H1000
        SkipStatusListInEventLog = &H2000
        ''' <summary>The listen port of the journal service.</summary>
        JrnlServiceConfig = &H10
        ''' <summary>Server_ServiceConfigsFlags.Scheduler: the computer runs a scheduler.</summary>
        ConfigFlag_HasScheduler = &H400
        ''' <summary>The schedulers, whose job status the consoles gather.</summary>
        ConfigFlag_ImportStatusAlerts = ConfigFlag_HasScheduler
        ''' <summary>The service configuration of the agent's services (not of a listen port), whose options set their trace.</summary>
        ServiceBaseControlsTrace = &H100
        ''' <summary>The status service that a program's command line names.</summary>
        ForceExtSecHint = &H8000
    End Enum

    ''' <summary>Options of an agent's service configuration.</summary>
    <Flags> Public Enum Server_ServiceConfigsFlags
        TraceSQMFileIOService = &H1
        TraceSQMFileIOService_Verbose = &H2
        TraceMELRADEXStatusService = &H4
        TraceMELRADEXStatusService_Verbose = &H8
        TraceMELRADEXFileJrnl = &H10
        TraceMELRADEXFileJrnl_Verbose = &H20
        NotSchedulerDisabled = &H100
        DiscoverOtherServices = &H200
        ''' <summary>The endpoint program of the computer traces (AppInitUtil).</summary>
        TraceTrayApp = &H80
        ''' <summary>The computer runs a scheduler.</summary>
        Scheduler = &H400
        TraceIOService = &H1000
        TraceIOServiceWrap = &H2000
        TraceJrnlService = &H4000
        TraceJrnlServiceWrap = &H8000
        TraceStatusService = &H10000
        TraceStatusServiceWrap = &H20000
        TraceDriver = &H40000
        TraceAllRunTasks = &H80000
        TraceAllWRunTasks = &H100000
        None = 0
        ''' <summary>The status service traces from its start; ...ViaMsgBuffer into its wrapping buffer.</summary>
        TraceComServiceStart = &H200000
        TraceComServiceViaMsgBuffer = &H400000
        ''' <summary>The file I/O service traces (...Flow in full detail, ...Clear from an empty trace).</summary>
        TraceComService = &H800000
        TraceComServiceFlow = &H1000000
        TraceComServiceClear = &H2000000
        ''' <summary>The change journal service traces (...Flow in full detail, ...Trace its records, ...Clear from an empty trace).</summary>
        TraceComServiceJournal = &H4000000
        TraceComServiceJournalFlow = &H8000000
        TraceComServiceJournalTrace = &H10000000
        TraceComServiceJournalClear = &H20000000
        TraceStart = TraceJrnlService
        TraceWrapped = TraceJrnlServiceWrap
        ''' <summary>The journal service traces while the locking of a job starts.</summary>
        TraceLockMgr = &H40000000
        ''' <summary>The service configuration of a computer that receives requests.</summary>
        ServerReceive = &H80000000
    End Enum
End Class
