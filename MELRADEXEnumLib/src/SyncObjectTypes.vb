Partial Public Class MELRADEXEnums
    ''' <summary>The kind of object a run or a status is about; the several names the programs give one kind share its value.</summary>
    Public Enum SyncObjectTypes
        Unknown = 0
        Relation = 1
        Schedule = 2
        RealtimeMonitor = 3
        Backup = 4
        File = 5
        FileCopy = 6
        Files = 7
        OtherFiles = 8
        Job = Relation
        Jobs = 10
        JobPackage = Schedule
        JobforType = 12
        LiveSyncMonitor = RealtimeMonitor
        ObjType_Datatype = 14
        Profile = 15
        Queue = 16
        RelationProcess = Relation
        SQLDB = 18
        StandaloneMonitorMgr = RealtimeMonitor
        Standard = 20
        SyncJob = 21
        SyncLibJob = 22
        SyncMonitor = RealtimeMonitor
        SyncObjTypeUsers = 24
        SyncTypeJob = Relation
        Syncfiles = 26
        otRestore = 27
        otSchedule = 28
        stMonitor = RealtimeMonitor
        stRelation = Relation
        stSchedule = Schedule
    End Enum
End Class
