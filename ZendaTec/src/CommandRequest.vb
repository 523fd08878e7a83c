Imports System.Runtime.Serialization
''' <summary>
''' A command sent to an agent's status service: what to do, for which database and schedule.
''' </summary>
<DataContract>
Public Class CommandRequest
    <DataMember(Order:=1)> Public Property RequestId As Guid
    <DataMember(Order:=2)> Public Property CommandType As CommandTypes
    <DataMember(Order:=3)> Public Property Flags As CommandFlags
    <DataMember(Order:=4)> Public Property DBGuid As Guid
    <DataMember(Order:=5)> Public Property ScheduleId As Integer
    <DataMember(Order:=6)> Public Property ExData As DorleTra.MELRADEXExceptionData
    ''' <summary>The switches of a scheduler command, such as /S"name" /C"computer" /U"domain\user".</summary>
    <DataMember(Order:=7)> Public Property CommandText As String
    <DataMember(Order:=8)> Public Property FolderId As Integer
    <DataMember(Order:=9)> Public Property RelationId As Integer
    <DataMember(Order:=10)> Public Property JobId As Guid
    <DataMember(Order:=11)> Public Property PermissionsGranted As MELRADEXEnumLib.MELRADEXEnums.PermissionGrantedFlags
    ''' <summary>The requestor's groups, upper case, for the rights the service grants.</summary>
    <DataMember(Order:=12)> Public Property RequestorGroups As String
    <DataMember(Order:=13)> Public Property ProgramType As DorleTra.MELRADEXCommon.MELRADEXProgramIds
    <DataMember(Order:=14)> Public Property RequestorMachine As String
    <DataMember(Order:=15)> Public Property RequestorUserId As String
    ''' <summary>The file or folder the command is about, under the relation's roots.</summary>
    <DataMember(Order:=16)> Public Property FileName As String
    <DataMember(Order:=17)> Public Property NodeId As Integer
    <DataMember(Order:=18)> Public Property LockId As Guid
    ''' <summary>The trace a TraceLog or SetTrace command asks for.</summary>
    <DataMember(Order:=19)> Public Property RequestTrace As RequestTrace
    <DataMember(Order:=20)> Public Property StatusAlertQuery As StatusAlertQuery
    ''' <summary>The reply of an alert query.</summary>
    <DataMember(Order:=21)> Public Property StatusAlerts As List(Of StatusAlert)
    ''' <summary>The reply of a query of file versions.</summary>
    <DataMember(Order:=22)> Public Property FileVerisons As FileVersion()

    Public Enum CommandTypes As Int32
        ''' <summary>The alerts changed: the agent reloads its alert counts.</summary>
        AlertsQuery = 11
        ''' <summary>The scheduler starts the relation, schedule or monitor that CommandText names.</summary>
        LaunchScheduler = 20
        ''' <summary>The job JobId stops.</summary>
        StopJobPackage = 21
        ''' <summary>The running job JobId looks through its files again.</summary>
        RescanFiles = 22
        ''' <summary>The scheduler starts the job of CommandText, as LaunchScheduler.</summary>
        JobStart = LaunchScheduler
        CancelJob = StopJobPackage
        CheckScanOnJob = RescanFiles
        TraceLog = 30
        SetTrace = 31
        JoblessNotify = 32
        StartSyncEndpointJob = 33
        JobActivityQuery = 34
        SyncEndpointJobDisable = 35
        SyncEndpointJobEnable = 36
        JobAlertQuery = 37
        JobAlertSatisfy = 38
        RetrySchedule = 39
        SendMessage = 40
        ''' <summary>An endpoint asks the scheduler for its job definitions, as StartSyncEndpointJob.</summary>
        RequestJobDefs = StartSyncEndpointJob
        CommandGetTaskStatus = 42
        MELRADEX_GET_STATUS_PACKAGE = 43
        PingPreviewCmd = 44
        CreatePreview = 45
        RelationDelete = 46
        SyncWizard = 47
        EffectiveRightsReady = 48
        CheckTimeThinning = 49
        CheckMonitorIntervals = 50
        Disconnected = 51
        BrowseFolderContent = 52
        QueryJrnlActnVersions = 53
        ReleaseLocks = 54
        ''' <summary>The preview cancels its job, as CancelJob.</summary>
        ServerCommand_CancelJob = CancelJob
        ServerCommand_FilePreviewSyncOK = 56
        ServerCommand_GetFileVersions = 57
        ServerCommand_OutputFile = 58
        ServerCommand_PreviewBrowseFolder = 59
    End Enum

    <Flags()> Public Enum CommandFlags As Int32
        None = 0
        ''' <summary>The reply has more data; the command is to be sent again for the rest.</summary>
        MoreData = &H1
        KeepStatusNotReady = &H2
        ''' <summary>A journal event's checkpoint and end-of-journal marks, as the journal service sets them.</summary>
        CheckpointPresent = MonitorEvent.EventFlags.Checkpoint
        CheckpointStop = MonitorEvent.EventFlags.EndOfJournal
        RescanSubfolder = &H10
        RescanSuspect = &H20
        RescanEventSuspect = &H40
        RescanTestSuspect = &H80
        RescanChildIsSourceFocus = &H100
        ''' <summary>A cancel keeps the job's locks: bit 2, as the engine's end of a relation's monitoring reads it.</summary>
        LeaveLocksInPlace = &H2
    End Enum

    ''' <summary>Rights a command's requestor claims or is granted (PermissionsGranted).</summary>
    <Flags()> Public Enum SecurityFlags As Int32
        SecurityAdministrator = &H1
        SecurityCreate = &H2
    End Enum
End Class
