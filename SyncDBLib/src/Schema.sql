-- The database of the programs, for SQL Server: the tables of DBTables with their keys, the
-- second name that part of the code uses (Relations for RelationRoots), the stored procedures
-- that the code calls, and the database version that SyncUtilLib checks (81). Batches are separated by GO.

CREATE TABLE AgentAdapters (
    AgentAdapterId nvarchar(255) NOT NULL,
    AgentId int NULL,
    AdapterName nvarchar(255) NULL,
    AdapterId nvarchar(255) NULL,
    NetworkInterfaceType int NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(255) NULL,
    CONSTRAINT PK_AgentAdapters PRIMARY KEY (AgentAdapterId)
)
GO

CREATE TABLE MELRADEX_Control (
    ItemName nvarchar(254) NOT NULL,
    CurrencyValue money NULL,
    DateValue datetime NULL,
    FloatValue float NULL,
    IntegerValue int NULL,
    Integer2Value int NULL,
    ItemDescription nvarchar(255) NULL,
    StringValue nvarchar(255) NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    CONSTRAINT PK_MELRADEX_Control PRIMARY KEY (ItemName)
)
GO

CREATE TABLE AgentConfigs (
    AgentConfigId nvarchar(255) NOT NULL,
    AgentId int NULL,
    PortNumber int NULL,
    BindingType int NULL,
    EncryptionType int NULL,
    Flags int NULL,
    ListenAccessName nvarchar(255) NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    LimitBytesPerMS real NULL,
    LimitPercentOfNet real NULL,
    TimeoutSeconds smallint NULL,
    CONSTRAINT PK_AgentConfigs PRIMARY KEY (AgentConfigId)
)
GO

CREATE TABLE AgentConnections (
    ConnectionId nvarchar(255) NOT NULL,
    SourceAgentId int NOT NULL,
    DestAgentId int NOT NULL,
    RoutingAgentId int NOT NULL,
    AgentConfigId nvarchar(255) NULL,
    AccessName nvarchar(255) NULL,
    Priority tinyint NULL,
    Compression tinyint NULL,
    PerformanceTestDate datetime NULL,
    Latency real NULL,
    BestBytesPerMS real NULL,
    LimitPercentOfNet real NULL,
    LimitBytesPerMS real NULL,
    TimeoutSeconds smallint NULL,
    SendIPAddress nvarchar(255) NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(255) NULL,
    CONSTRAINT PK_AgentConnections PRIMARY KEY (ConnectionId)
)
GO

CREATE TABLE AlertData (
    AlertName nvarchar(255) NOT NULL,
    AlertAddress nvarchar(255) NULL,
    AlertProfile nvarchar(255) NULL,
    Flags int NULL,
    LastAlterDate datetime NULL,
    LastAlterUser nvarchar(255) NULL,
    CONSTRAINT PK_AlertData PRIMARY KEY (AlertName)
)
GO

CREATE TABLE AlertDefns (
    AlertDefnId nvarchar(255) NOT NULL,
    AlertName nvarchar(255) NULL,
    AlertAddress nvarchar(255) NULL,
    SMTPProfileId nvarchar(255) NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(255) NULL,
    CONSTRAINT PK_AlertDefns PRIMARY KEY (AlertDefnId)
)
GO

CREATE TABLE ArchiveRuleIntervals (
    ArchiveRuleIntervalId nvarchar(255) NOT NULL,
    ArchiveRuleId int NULL,
    IntervalEnd float NULL,
    MaxVersions int NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    CONSTRAINT PK_ArchiveRuleIntervals PRIMARY KEY (ArchiveRuleIntervalId)
)
GO

CREATE TABLE ArchiveRules (
    ArchiveRuleId int NOT NULL,
    ArchiveRuleName nvarchar(254) NULL,
    ArchiveRetention float NULL,
    RecentVersions int NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    CONSTRAINT PK_ArchiveRules PRIMARY KEY (ArchiveRuleId)
)
GO

CREATE TABLE DesktopFolders (
    DesktopFolderId int NOT NULL,
    FolderName nvarchar(255) NULL,
    FolderDescription nvarchar(255) NULL,
    Flags int NULL,
    NextSecurityId int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(255) NULL,
    LastAlterDate datetime NULL,
    LastAlterUser nvarchar(255) NULL,
    CONSTRAINT PK_DesktopFolders PRIMARY KEY (DesktopFolderId)
)
GO

CREATE TABLE FileActions (
    RelationId int NOT NULL,
    NodeId int NOT NULL,
    FileName nvarchar(255) NOT NULL,
    FileId int NOT NULL,
    Method tinyint NULL,
    RuleNumber smallint NULL,
    SaveHistory bit NULL,
    ArchiveVersion int NULL,
    Flags int NULL,
    CONSTRAINT PK_FileActions_Rel_NodeId_FileName PRIMARY KEY (RelationId, NodeId, FileName)
)
GO

CREATE TABLE FileHistory (
    RelationId int NOT NULL,
    FileId int NOT NULL,
    RootNumber smallint NOT NULL,
    FileName nvarchar(255) NULL,
    FileAction tinyint NULL,
    OrigFileAction tinyint NULL,
    DirAction tinyint NULL,
    OrigDirAction tinyint NULL,
    AlterDate decimal(20, 0) NULL,
    OrigDate decimal(20, 0) NULL,
    CreateDate decimal(20, 0) NULL,
    Attributes int NULL,
    OrigAttr int NULL,
    FileSize decimal(20, 0) NULL,
    Flags int NULL,
    NodeId int NULL,
    CONSTRAINT PK_FileHistory PRIMARY KEY (RelationId, FileId, RootNumber)
)
GO

CREATE TABLE JobDefinitions (
    ScheduleId int NOT NULL,
    JobStep smallint NOT NULL,
    RelationId int NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    CONSTRAINT PK_JobDefinitions PRIMARY KEY (ScheduleId, JobStep)
)
GO

CREATE TABLE JobStatistics (
    ExecId int NOT NULL,
    EventNum int NOT NULL,
    RelationId int NULL,
    ScheduleId int NULL,
    StartTime datetime NULL,
    CompletionTime datetime NULL,
    Duration float NULL,
    BytesCopied decimal(20, 0) NULL,
    BytesDeleted decimal(20, 0) NULL,
    BytesTransmitted decimal(20, 0) NULL,
    SourceBytes decimal(20, 0) NULL,
    SourceBytesForDelta decimal(20, 0) NULL,
    LocalDeltaBytes decimal(20, 0) NULL,
    DeltaEfficiency real NULL,
    FoldersAdded int NULL,
    FoldersAltered int NULL,
    FoldersRemoved int NULL,
    FoldersScanned int NULL,
    FilesAdded int NULL,
    FilesReplaced int NULL,
    FilesAltered int NULL,
    FilesRemoved int NULL,
    FilesScanned int NULL,
    NumErrors int NULL,
    NumExceptions int NULL,
    Server nvarchar(254) NULL,
    UserId nvarchar(254) NULL,
    Flags int NULL,
    RootNum int NULL,
    Subfolder nvarchar(255) NULL,
    FileName nvarchar(255) NULL,
    IsSource bit NULL,
    UsedDeltas bit NULL,
    FileAction int NULL,
    CONSTRAINT PK_JobStatistics PRIMARY KEY (ExecId, EventNum)
)
GO

CREATE TABLE Licenses (
    LicenseId nvarchar(255) NOT NULL,
    CONSTRAINT PK_Licenses PRIMARY KEY (LicenseId)
)
GO

CREATE TABLE MonitorIntervals (
    IntervalId int NULL,
    PriorityId int NULL,
    ScheduleId int NOT NULL,
    Weekdays nvarchar(8) NOT NULL,
    StartTime float NOT NULL,
    EndTime float NULL,
    FilterFileSize decimal(20, 0) NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    CONSTRAINT PK_MonitorIntervals PRIMARY KEY (ScheduleId, Weekdays, StartTime)
)
GO

CREATE TABLE Nodes (
    RelationId int NOT NULL,
    NodeId int NOT NULL,
    NodeName nvarchar(255) NULL,
    ParentNodeId int NULL,
    Flags int NULL,
    NextArchiveThin datetime NULL,
    NextBackupThin datetime NULL,
    CONSTRAINT PK_Nodes PRIMARY KEY (RelationId, NodeId)
)
GO

CREATE TABLE Preview (
    ScheduleId int NOT NULL,
    RelationId int NOT NULL,
    EventId int NOT NULL,
    SourceRootIdx smallint NULL,
    OrigSourceRootIdx smallint NULL,
    NodeId int NULL,
    FileName nvarchar(255) NULL,
    FileAction tinyint NULL,
    OrigFileAction tinyint NULL,
    SourceModDate datetime NULL,
    SourceAttr int NULL,
    SourceFileSize decimal(20, 0) NULL,
    DestRootIdx smallint NULL,
    OrigDestRootIdx smallint NULL,
    DestModDate datetime NULL,
    DestCreateDate datetime NULL,
    DestAttr int NULL,
    DestFileSize decimal(20, 0) NULL,
    Flags int NULL,
    RuleNum smallint NULL,
    ArchiveFileVerNum int NULL,
    USN nvarchar(255) NULL,
    QID nvarchar(255) NULL,
    FileId int NULL,
    NewFileName nvarchar(255) NULL,
    NewNodeId int NULL,
    TriggerRootIdx smallint NULL,
    ArchiveVerPrior int NULL,
    FileHistoryFlags int NULL,
    ArchiveType tinyint NULL,
    NumVersions smallint NULL,
    ArchiveSelVerNum int NULL,
    SourceCreateDate datetime NULL,
    CONSTRAINT PK_Preview PRIMARY KEY (ScheduleId, RelationId, EventId)
)
GO

CREATE TABLE PriorityDefinitions (
    PriorityId int NOT NULL,
    PriorityName nvarchar(255) NULL,
    MaxNetLoad tinyint NULL,
    EventDelay float NULL,
    TaskPriority int NULL,
    UseQOS bit NULL,
    DelayVariation int NULL,
    Latency int NULL,
    MaxSduSize int NULL,
    MinPolicedSize int NULL,
    PeakBandwidth int NULL,
    ServiceType int NULL,
    TokenRate int NULL,
    TokenBucketSize int NULL,
    Flags int NULL,
    NumThreads int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(255) NULL,
    CONSTRAINT PK_PriorityDefinitions PRIMARY KEY (PriorityId)
)
GO

CREATE TABLE Queue (
    QID nvarchar(255) NOT NULL,
    RelationId int NULL,
    RootIdx smallint NULL,
    EventType smallint NULL,
    Flags int NULL,
    QRunTime datetime NULL,
    OrigQRunTime datetime NULL,
    QItemSubPath nvarchar(400) NULL,
    QItemSubPath2 nvarchar(255) NULL,
    QItemSubPath3 nvarchar(255) NULL,
    QItemSubPath4 nvarchar(255) NULL,
    FileRetries int NULL,
    OpenRetries int NULL,
    CONSTRAINT PK_Queue PRIMARY KEY (QID)
)
GO

CREATE TABLE RelationAgents (
    RelationId int NOT NULL,
    AgentId int NOT NULL,
    AgentReg1 ntext NULL,
    AgentReg2 ntext NULL,
    Flags int NULL,
    LastAlterDate datetime NULL,
    LastAlterUser nvarchar(255) NULL,
    CONSTRAINT PK_RelationAgents PRIMARY KEY (RelationId, AgentId)
)
GO

CREATE TABLE RelationRoots (
    RelationId int NOT NULL,
    DesktopFolderId int NULL,
    RelationName nvarchar(254) NULL,
    RelationDesc ntext NULL,
    LastExecuted datetime NULL,
    LastScheduleId int NULL,
    BusyScheduleId int NULL,
    BusyExecId int NULL,
    BusyMachine nvarchar(254) NULL,
    BusyProcessId int NULL,
    UserId nvarchar(254) NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    SchedulerUsed nvarchar(254) NULL,
    LastDuration float NULL,
    LastBlocksize int NULL,
    LastNumFiles int NULL,
    LastNumScanned int NULL,
    LastBytesPerSecond float NULL,
    RetryFileCount smallint NULL,
    RetryFileWait float NULL,
    PriorityId int NULL,
    Compression int NULL,
    Encryption int NULL,
    MaxDeletesWarning int NULL,
    MaxDeletesCancel int NULL,
    Flags int NULL,
    BusyAgentId nvarchar(254) NULL,
    ScanSecurDate datetime NULL,
    NextSecurityId int NULL,
    NextNodeId int NULL,
    NextFileId int NULL,
    LastCompleted datetime NULL,
    LastFullScanDate datetime NULL,
    LastFullScanFiles int NULL,
    LastFullScanDuration float NULL,
    IsLPJob bit NULL,
    CONSTRAINT PK_RelationRoots PRIMARY KEY (RelationId)
)
GO

CREATE TABLE RelationRulePaths (
    RelationId int NOT NULL,
    RuleNumber smallint NOT NULL,
    RootNumber smallint NOT NULL,
    Action tinyint NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    CONSTRAINT PK_RelationRulePaths PRIMARY KEY (RelationId, RuleNumber, RootNumber)
)
GO

CREATE TABLE RelationRules (
    RelationId int NOT NULL,
    RuleNumber smallint NOT NULL,
    SubDir ntext NULL,
    Method smallint NULL,
    SaveHistory bit NULL,
    DoSubs bit NULL,
    FileMask ntext NULL,
    IncludeAttr int NULL,
    ExcludeAttr int NULL,
    ForceAttrOn int NULL,
    ForceAttrOff int NULL,
    DateLow datetime NULL,
    DateHigh datetime NULL,
    DateRelative bit NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    RetryBusyCount smallint NULL,
    RetryBusyWait float NULL,
    FilterFileSize decimal(20, 0) NULL,
    DeleteFileSize decimal(20, 0) NULL,
    ArchiveRuleId int NULL,
    RestoreDate datetime NULL,
    Flags int NULL,
    Flags2 int NULL,
    MigratedUserPassword nvarchar(255) NULL,
    NewUserName nvarchar(255) NULL,
    NewGroupName nvarchar(255) NULL,
    NewShareName nvarchar(255) NULL,
    FolderIncludeAttr int NULL,
    FolderExcludeAttr int NULL,
    FolderForceAttrOn int NULL,
    FolderForceAttrOff int NULL,
    PriorityAdjust smallint NULL,
    CONSTRAINT PK_RelationRules PRIMARY KEY (RelationId, RuleNumber)
)
GO

CREATE TABLE Security (
    DesktopFolderId int NOT NULL,
    ScheduleId int NOT NULL,
    RelationId int NOT NULL,
    SecurityId int NOT NULL,
    SID nvarchar(254) NULL,
    GroupName nvarchar(254) NULL,
    Permissions int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    Flags int NULL,
    CONSTRAINT PK_Security PRIMARY KEY (DesktopFolderId, ScheduleId, RelationId, SecurityId)
)
GO

CREATE TABLE Servers (
    ServerId int NOT NULL,
    ServerName nvarchar(254) NULL,
    IsEnabled bit NULL,
    SV_Type int NULL,
    VersionMajor int NULL,
    VersionMinor int NULL,
    Provider nvarchar(254) NULL,
    PriorityAdjust smallint NULL,
    NetType smallint NULL,
    NetSubType int NULL,
    SV_Flags int NULL,
    Security nvarchar(254) NULL,
    Security2 int NULL,
    DateChecked datetime NULL,
    AgentReg1 ntext NULL,
    AgentReg2 ntext NULL,
    DBReg1 ntext NULL,
    DBReg2 ntext NULL,
    DomainName nvarchar(254) NULL,
    SID nvarchar(254) NULL,
    CertFindType int NULL,
    CertMatchValue ntext NULL,
    ClientId ntext NULL,
    ServiceConfigFlags int NULL,
    LicensedUse int NULL,
    ProductUse int NULL,
    MaxFileCopies smallint NULL,
    MaxDiskBusy real NULL,
    SystemLimitBytesPerMS real NULL,
    SystemLimitPercentOfNet real NULL,
    AgentTracePath nvarchar(255) NULL,
    AgentOptions int NULL,
    ServiceVersion nvarchar(255) NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(255) NULL,
    StorageType smallint NULL,
    StorageAccessName nvarchar(255) NULL,
    SendIPAddress nvarchar(255) NULL,
    HasScheduler bit NULL,
    SchedBusyProcessId int NULL,
    MonitorId int NULL,
    ClientCert ntext NULL,
    EventLogLevel smallint NULL,
    CONSTRAINT PK_Servers PRIMARY KEY (ServerId)
)
GO

CREATE TABLE SmtpProfiles (
    SMTPProfileId nvarchar(254) NOT NULL,
    ProfileName nvarchar(255) NULL,
    SmtpAddress nvarchar(254) NULL,
    SmtpRegister1 nvarchar(254) NULL,
    SmtpRegister2 nvarchar(254) NULL,
    SmtpPort int NULL,
    SenderName nvarchar(254) NULL,
    SenderAddress nvarchar(254) NULL,
    ReplyAddress nvarchar(254) NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    ConnectionName nvarchar(254) NULL,
    ConnectionName2 nvarchar(254) NULL,
    CONSTRAINT PK_SmtpProfiles PRIMARY KEY (SMTPProfileId)
)
GO

CREATE TABLE JobLog (
    ExecId int NOT NULL,
    EventNum int NOT NULL,
    EventTime datetime NOT NULL,
    EventSeverity smallint NULL,
    EventCategory smallint NULL,
    MsgNum int NULL,
    EventDesc nvarchar(255) NULL,
    EventDesc2 nvarchar(255) NULL,
    AgentName nvarchar(254) NULL,
    FileName nvarchar(255) NULL,
    FileName2 nvarchar(255) NULL,
    ErrNum int NULL,
    ScheduleId int NULL,
    RelationId int NULL,
    EventSource nvarchar(255) NULL,
    UserId nvarchar(254) NULL,
    Flags int NULL,
    BytesCopied decimal(20, 0) NULL,
    Duration float NULL,
    CONSTRAINT PK_JobLog PRIMARY KEY (ExecId, EventNum, EventTime)
)
GO

CREATE TABLE FtpProfiles (
    FtpProfileID int NOT NULL,
    ProfileName nvarchar(254) NULL,
    ConnectionType int NULL,
    HostName nvarchar(254) NULL,
    Port int NULL,
    FtpSecurity int NULL,
    ProxyType int NULL,
    ProxyName nvarchar(254) NULL,
    ProxyPort int NULL,
    ProxyUserName nvarchar(254) NULL,
    ProxyPassword nvarchar(254) NULL,
    ProxyBypass nvarchar(254) NULL,
    Passive bit NULL,
    CertificatePath nvarchar(254) NULL,
    CertificatePassword nvarchar(254) NULL,
    CertificateStoreLocation int NULL,
    CertificateStoreName int NULL,
    TlsProtocols int NULL,
    TlsCipherSuites int NULL,
    UseClearCommandChannel bit NULL,
    SSHFingerPrint ntext NULL,
    CertificateHash ntext NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    Flags2 int NULL,
    CongestionControlAggression int NULL,
    CongestionControlStrategy int NULL,
    ClientIdentifier nvarchar(255) NULL,
    LocalWorkingDirectory nvarchar(255) NULL,
    CONSTRAINT PK_FtpProfiles PRIMARY KEY (FtpProfileID)
)
GO

CREATE TABLE Alerts (
    AlertId int NOT NULL,
    ScheduleId int NOT NULL,
    RelationId int NOT NULL,
    SourceRootId int NOT NULL,
    DestRootId int NOT NULL,
    NodeId int NULL,
    FileName nvarchar(255) NULL,
    DisplayPath ntext NULL,
    EventTime datetime NULL,
    ReportTime datetime NULL,
    IsResolved bit NULL,
    ResolvedByUser nvarchar(255) NULL,
    LastError int NULL,
    EventSeverity tinyint NULL,
    EventCategory smallint NULL,
    AlertType smallint NULL,
    Message ntext NULL,
    Flags int NULL,
    CONSTRAINT PK_Alerts PRIMARY KEY (AlertId)
)
GO

CREATE TABLE AlertFilters (
    AlertFilterId nvarchar(255) NOT NULL,
    AlertDefnId nvarchar(255) NULL,
    ScheduleId int NOT NULL,
    RelationId int NOT NULL,
    FilterType smallint NULL,
    FilterValue smallint NULL,
    Flags int NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(255) NULL,
    CONSTRAINT PK_AlertFilters PRIMARY KEY (AlertFilterId)
)
GO

CREATE TABLE Schedules (
    ScheduleId int NOT NULL,
    DesktopFolderId int NULL,
    ScheduleName nvarchar(254) NULL,
    ScheduleType tinyint NULL,
    Description ntext NULL,
    Status nvarchar(1) NULL,
    NextExecution datetime NULL,
    NextSchedExec datetime NULL,
    RunTime float NULL,
    Terminate datetime NULL,
    SchedServer nvarchar(254) NULL,
    ExecId int NULL,
    UserId nvarchar(254) NULL,
    SchedulerUsed nvarchar(254) NULL,
    LastStarted datetime NULL,
    LastCompleted datetime NULL,
    LastDuration float NULL,
    LastNumFilesScanned int NULL,
    LastNumFiles int NULL,
    LastBytesPerSecond float NULL,
    SchedInterval tinyint NULL,
    Weekdays nvarchar(7) NULL,
    Days nvarchar(32) NULL,
    Weeks nvarchar(5) NULL,
    Months nvarchar(12) NULL,
    Repeat tinyint NULL,
    RepeatInterval float NULL,
    RepeatUntil float NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(255) NULL,
    ScriptOnStart nvarchar(255) NULL,
    ScriptWait float NULL,
    ScriptOnFinish nvarchar(255) NULL,
    RetryCount smallint NULL,
    FailCount smallint NULL,
    RetryWait float NULL,
    FilterFileSize money NULL,
    PriorityId int NULL,
    BusyMachine nvarchar(254) NULL,
    BusyProcessId int NULL,
    MaxErrorForScript smallint NULL,
    StatsResetInterval float NULL,
    Flags int NULL,
    EventLogLevel smallint NULL,
    LoggingLevel smallint NULL,
    BusyAgentId nvarchar(254) NULL,
    LogPath nvarchar(255) NULL,
    NextSecurityId int NULL,
    JobKey nvarchar(255) NULL,
    AlertThreshold smallint NULL,
    AlertUserId nvarchar(254) NULL,
    LastAlterDate datetime NULL,
    LastAlterUser nvarchar(254) NULL,
    CONSTRAINT PK_Schedules PRIMARY KEY (ScheduleId)
)
GO

CREATE TABLE RootPaths (
    RelationId int NOT NULL,
    RootNumber smallint NOT NULL,
    RootPath nvarchar(255) NULL,
    ConnectionName nvarchar(254) NULL,
    ConnectionName2 nvarchar(254) NULL,
    FtpRegister1 ntext NULL,
    FtpRegister2 ntext NULL,
    LastVolumeSerial int NULL,
    LastVolumeName nvarchar(254) NULL,
    EnableMonitoring bit NULL,
    FtpProfileID int NULL,
    AgentId int NULL,
    ServerId int NULL,
    DateChecked datetime NULL,
    Security int NULL,
    Flags int NULL,
    ZoneAdj smallint NULL,
    AlterDate datetime NULL,
    AlterUser nvarchar(254) NULL,
    IsSource bit NULL,
    IsBackupRoot bit NULL,
    PriorityAdjust smallint NULL,
    BackupRootPathId int NULL,
    AlertDefnId nvarchar(255) NULL,
    AlertFilter int NULL,
    BackupRetention int NULL,
    LastBackupPurgeDate datetime NULL,
    StorageType smallint NULL,
    AltRootPath nvarchar(255) NULL,
    RootSetId int NULL,
    CONSTRAINT PK_RootPaths PRIMARY KEY (RelationId, RootNumber)
)
GO

CREATE SYNONYM Relations FOR RelationRoots
GO

CREATE PROCEDURE SchedulesNext
AS
SELECT * FROM Schedules ORDER BY NextExecution
GO

CREATE PROCEDURE DelJobLogByExecId @paramExecId int
AS
DELETE FROM JobLog WHERE ExecId = @paramExecId
GO

CREATE PROCEDURE DelJobLogStartLines @paramDate datetime
AS
DELETE FROM JobLog WHERE EventTime < @paramDate AND EventSeverity = 20 AND EventCategory = 1
GO

INSERT INTO MELRADEX_Control (ItemName, IntegerValue) VALUES (N'DBVersion', 81)
GO
