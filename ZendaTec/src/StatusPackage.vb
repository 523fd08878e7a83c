Imports System.Runtime.Serialization
''' <summary>
''' The status of one publishing job, as the status service passes it to subscribers. A part that
''' did not change is Nothing.
''' </summary>
<DataContract>
Public Class StatusPackage
    <DataMember(Order:=1)> Public Property JobId As Guid
    <DataMember(Order:=2)> Public Property DBGuid As Guid
    <DataMember(Order:=3)> Public Property ScheduleId As Int32
    <DataMember(Order:=4)> Public Property RuleSetId As Guid
    ''' <summary>StatusPkg_Flags, StatusPackageFlags and PublisherInfo.StatusFlags bits.</summary>
    <DataMember(Order:=5)> Public Property Flags As StatusPkg_Flags
    <DataMember(Order:=6)> Public Property PublisherMachine As String = ""
    <DataMember(Order:=7)> Public Property PublisherType As DorleTra.MELRADEXCommon.MELRADEXProgramIds
    <DataMember(Order:=8)> Public Property Messages As String = ""
    <DataMember(Order:=9)> Public Property ScanSubFolder As String = ""
    <DataMember(Order:=10)> Public Property JobStatus As JobStatus
    <DataMember(Order:=11)> Public Property JobStatistics As JobStatistics
    <DataMember(Order:=12)> Public Property RelationStatistics As JobStatistics
    <DataMember(Order:=13)> Public Property DBConnectInfo As DBConnectInfo
    ''' <summary>The file actions in progress.</summary>
    <DataMember(Order:=14)> Public Property FileActionStatuses As FileActionStatus()
    ''' <summary>The file actions waiting in the queue.</summary>
    <DataMember(Order:=15)> Public Property PendingActions As FileActionStatus()
    ''' <summary>A line of text per queued retry.</summary>
    <DataMember(Order:=16)> Public Property QueuedForRetry As String()
    <DataMember(Order:=17)> Public Property LockStatuses As LockStatus()

    ''' <summary>The key of the database's schedule or rule set the package is about: "DBGuid|ScheduleId", or "DBGuid|RuleSetId" when there is a rule set.</summary>
    Public ReadOnly Property EntKey As String
        Get
            If RuleSetId = Guid.Empty Then Return String.Format("{0}|{1}", DBGuid, ScheduleId)
            Return String.Format("{0}|{1}", DBGuid, RuleSetId)
        End Get
    End Property

    <Flags()> Public Enum StatusPkg_Flags As Int32
        None = 0
        ScheduledJob = &H1
        ScheduledMonitor = &H2
        ReleaseStatistics = &H4
        Nolocks = &H8
        SyncItemIsActive = &H10
        SyncItemPreviewIsActive = &H20
        ExclusiveFTPLock = &H40
    End Enum
End Class
