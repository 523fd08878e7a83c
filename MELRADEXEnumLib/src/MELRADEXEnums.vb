Option Explicit On

''' <summary>The product's shared enumerations.</summary>
Partial Public NotInheritable Class MELRADEXEnums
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
    End Enum
    <Flags>
    Public Enum TokenPrivileges
        None = 0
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
