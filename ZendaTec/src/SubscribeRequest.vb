Imports System.Runtime.Serialization
''' <summary>
''' A subscription to an agent's status service: who subscribes (RequestorJobId is its key), and the
''' job (JobId), database (DBGuid) and details it wants; Guid.Empty stands for all.
''' </summary>
<DataContract>
Public Class SubscribeRequest
    <DataMember(Order:=1)> Public Property RequestorJobId As Guid
    <DataMember(Order:=2)> Public Property JobId As Guid
    <DataMember(Order:=3)> Public Property DBGuid As Guid
    <DataMember(Order:=4)> Public Property DetailsNeeded As StatusDetailFlags
    <DataMember(Order:=5)> Public Property SubscriberType As DorleTra.MELRADEXCommon.MELRADEXProgramIds
    <DataMember(Order:=6)> Public Property RequestorMachine As String = ""
    <DataMember(Order:=7)> Public Property RequestorUserId As String = ""
    <DataMember(Order:=8)> Public Property RequestorSID As String = ""
    <DataMember(Order:=9)> Public Property RequestorGroups As String = ""
    ''' <summary>The ComServiceItem of the subscriber that the service's calls come back to.</summary>
    <DataMember(Order:=10)> Public Property ComServiceId As Guid
    ''' <summary>The subscriber's version, its four parts as the bytes of an Integer.</summary>
    <DataMember(Order:=11)> Public Property ClientVersion As Integer

    <Flags()> Public Enum StatusDetailFlags As Int32
        None = 0
        ''' <summary>The subscription a connection makes.</summary>
        StatusDetailDefault = &H1
        StatusDetailFromPublisher = &H2
        Unsubscribe = &H4
        LicenseCheck = &H8
        RequestImmediateUpdate = &H10
        SessionDetails = &H20
        UseProductLockStatus = &H40
        Information = &H80
        dfDetailLevel_1 = Information
        ObjectChanges = &H100
        DBConnectInfo = &H200
        ActiveFileCopies = &H400
        QueuedFiles = &H800
        Locks = &H1000
        Statistics = &H2000
        Diagnostics = &H4000
        NoDownConverting = &H8000
        JobStatus = &H10000
        SchedulerStatus = &H20000
        ClientJobProgress = &H40000
        JobProgressWritten = &H80000
        SchedulerProgress = &H100000
        JobIdItem = &H200000
        JobName = &H400000
    End Enum

    ''' <summary>The filters of an alert query (StatusAlertQuery.Flags).</summary>
    <Flags()> Public Enum StatusAlertFlags As Int32
        Resolved = StatusAlertQuery.StatusAlertQuery_Flags.ReturnResolved
        NotResolved = StatusAlertQuery.StatusAlertQuery_Flags.ReturnUnresolved
        BySpecificFileName = StatusAlertQuery.StatusAlertQuery_Flags.FilterOnFileName
        BySpecificRelation = StatusAlertQuery.StatusAlertQuery_Flags.FilterOnRelationId
        SinceLastScan = StatusAlertQuery.StatusAlertQuery_Flags.OnlyLastExecution
        BySpecificComputer = 64
    End Enum
End Class
