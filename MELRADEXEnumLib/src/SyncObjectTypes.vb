Partial Public Class MELRADEXEnums
    ''' <summary>The kind of object a run or a status is about.</summary>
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
        Job = 9
        Jobs = 10
        JobPackage = 11
        JobforType = 12
        LiveSyncMonitor = 13
        ObjType_Datatype = 14
        Profile = 15
        Queue = 16
        RelationProcess = 17
        SQLDB = 18
        StandaloneMonitorMgr = 19
        Standard = 20
        SyncJob = 21
        SyncLibJob = 22
        SyncMonitor = 23
        SyncObjTypeUsers = 24
        SyncTypeJob = 25
        Syncfiles = 26
        otRestore = 27
        otSchedule = 28
        stMonitor = 29
        stRelation = 30
        stSchedule = 31
    End Enum
End Class
