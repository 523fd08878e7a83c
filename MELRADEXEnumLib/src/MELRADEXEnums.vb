Option Explicit On

''' <summary>The product's shared enumerations.</summary>
Public NotInheritable Class MELRADEXEnums
    ''' <summary>Rights a Security row grants: 1 full control, 2 to 32 single rights; 64 to 2048 knock the same rights out.</summary>
    <Flags>
    Public Enum PermissionGrantedFlags
        None = 0
        ''' <summary>Stop a running job.</summary>
        [Stop] = &H4
    End Enum

    ''' <summary>What a program's trace records besides its lines.</summary>
    <Flags>
    Public Enum LogDetailLevels
        ''' <summary>The memory in use, once a minute.</summary>
        EveryMinute = &H1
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
        LogDESql = &H40
        LogRTStarts = &H80
        LogDetLockDriv = &H100
        WriteFileStats = &H200
        RunScriptRemote = &H400
        RunScriptRemote2 = &H800
        UseDailyTermTime = &H1000
        CancelCopiesAtEndOfInterval = &H2000
        WasOnHold = &H4000
        Delete = &H8000
        DoInitialize = &H10000
        InitializeOnService = &H20000
        IsInitialSync = &H40000
        IsVersioningJob = &H80000
        IsCloudSync = &H100000
        IsCloudGroup = &H200000
        ExclusiveFTPLock = &H400000
        CustomCalled = &H800000
        SchedNeverDisable = &H8000000
    End Enum
    <Flags>
    Public Enum TokenPrivileges
        None = 0
    End Enum

    ''' <summary>Shows a 64-bit key whose high 16 bits hold a hub id as "hub:key".</summary>
    Public Shared Function DisplayKeyWithHubId(Key As Long) As String
        Return String.Format("{0}:{1:n0}", Key >> 48, Key And &HFFFFFFFFFFFFL)
    End Function
End Class
