Imports System.Runtime.Serialization
''' <summary>
''' The status a job publishes to an agent's status service: its StatusPackage, with the parts that
''' changed since the last (StatusChange) and the object change it reports.
''' </summary>
<DataContract>
Public Class PublisherInfo
    Inherits StatusPackage

    <DataMember(Order:=1)> Public Property StatusChange As StatusChangeFlags
    <DataMember(Order:=2)> Public Property ObjectChange As ObjectChange
    ''' <summary>The subscribers are to have this status at once, not at the service's next round.</summary>
    <DataMember(Order:=3)> Public Property SendImmediately As Boolean
    ''' <summary>The details the publisher was asked for when it made this status.</summary>
    <DataMember(Order:=4)> Public Property PublisherDetailLevel As SubscribeRequest.StatusDetailFlags
    <DataMember(Order:=5)> Public Property ClientVersion As Int32
    ''' <summary>The ComServiceItem of the publisher that the service's calls come back to.</summary>
    <DataMember(Order:=6)> Public Property ComServiceId As Guid
    <DataMember(Order:=7)> Public Property JobDisplayId As String = ""
    <DataMember(Order:=8)> Public Property PublisherUserId As String = ""
    ''' <summary>The statistics of a locking product's job.</summary>
    <DataMember(Order:=9)> Public Property JobStatisticsL As JobStatistics
    ''' <summary>All the locks of the job by LockId; MoveStatus sends those that changed as LockStatuses.</summary>
    Public Property LockStatusList As Dictionary(Of Guid, LockStatus)

    <Flags()> Public Enum StatusChangeFlags As Int32
        None = 0
        ''' <summary>Messages and ScanSubFolder.</summary>
        Msgs = &H1
        JobInfo = &H2
        JobStatus = JobInfo
        Schedule = JobInfo
        csc_JobStatusChanged = JobInfo
        Statistics = &H4
        ActiveWorkLoad = Statistics
        csc_JobStatisticsChanged = Statistics
        RelationStatistics = &H8
        DBConnectInfo = &H10
        Permissions = DBConnectInfo
        ObjectChange = &H20
        JobObject = ObjectChange
        ActiveTasks = &H40
        FileActionStatuses = ActiveTasks
        WorkQueue = &H80
        PendingActions = WorkQueue
        Retries = &H100
        QueuedForRetry = Retries
        Locks = &H200
        LockStatuses = Locks
        ''' <summary>Send every lock again, not only those that changed.</summary>
        FullLockStatus = &H400
        ActiveWorkLoadL = &H800
        csc_AlertsChanged = &H1000
        All = &H1FFF
    End Enum

    ''' <summary>Bits of StatusPackage.Flags.</summary>
    <Flags()> Public Enum StatusFlags As Int32
        ''' <summary>The job has ended; this is its last status.</summary>
        Finalized = &H400
    End Enum

    ''' <summary>The key of an object a change is about.</summary>
    Public Class ObjectKeyData
        ''' <summary>Bits of ObjectChange.Flags.</summary>
        <Flags()> Public Enum ObjectKeyFlags As Int32
            ''' <summary>The object was deleted.</summary>
            RemoveObject = &H200
        End Enum
    End Class

    ''' <summary>A copy with the identity of the job and only the parts of Changes; its StatusChange is StatusChange And Changes.</summary>
    Public Function Clone(ByVal Changes As StatusChangeFlags) As PublisherInfo
        Dim Copy As New PublisherInfo With {.JobId = JobId, .DBGuid = DBGuid, .ScheduleId = ScheduleId, .RuleSetId = RuleSetId, .Flags = Flags,
            .PublisherMachine = PublisherMachine, .PublisherType = PublisherType, .PublisherUserId = PublisherUserId, .JobDisplayId = JobDisplayId,
            .ComServiceId = ComServiceId, .ClientVersion = ClientVersion, .PublisherDetailLevel = PublisherDetailLevel,
            .SendImmediately = SendImmediately, .StatusChange = StatusChange And Changes}
        If (Changes And StatusChangeFlags.Msgs) <> 0 Then Copy.Messages = Messages : Copy.ScanSubFolder = ScanSubFolder
        If (Changes And StatusChangeFlags.JobInfo) <> 0 Then Copy.JobStatus = JobStatus
        If (Changes And StatusChangeFlags.Statistics) <> 0 AndAlso JobStatistics IsNot Nothing Then Copy.JobStatistics = JobStatistics.Clone
        If (Changes And StatusChangeFlags.ActiveWorkLoadL) <> 0 AndAlso JobStatisticsL IsNot Nothing Then Copy.JobStatisticsL = JobStatisticsL.Clone
        If (Changes And StatusChangeFlags.RelationStatistics) <> 0 AndAlso RelationStatistics IsNot Nothing Then Copy.RelationStatistics = RelationStatistics.Clone
        If (Changes And StatusChangeFlags.DBConnectInfo) <> 0 Then Copy.DBConnectInfo = DBConnectInfo
        If (Changes And StatusChangeFlags.ObjectChange) <> 0 Then Copy.ObjectChange = ObjectChange
        If (Changes And StatusChangeFlags.ActiveTasks) <> 0 Then Copy.FileActionStatuses = FileActionStatuses
        If (Changes And StatusChangeFlags.WorkQueue) <> 0 Then Copy.PendingActions = PendingActions
        If (Changes And StatusChangeFlags.Retries) <> 0 Then Copy.QueuedForRetry = QueuedForRetry
        If (Changes And StatusChangeFlags.Locks) <> 0 Then Copy.LockStatuses = LockStatuses
        Return Copy
    End Function

    ''' <summary>
    ''' Takes from this status the next piece to publish, of about MaxSize bytes at most, and clears
    ''' the changes it takes: first every part but the locks, then the locks of LockStatusList that
    ''' differ from LockStatusSent (all of them with FullLockStatus), with a Delete for each sent
    ''' lock no longer in the list. LockStatusSent is kept up to date with what the pieces carry.
    ''' </summary>
    Public Function MoveStatus(ByVal MaxSize As Integer, ByVal LockStatusSent As Dictionary(Of Guid, LockStatus), ByVal NoDownConverting As Boolean) As PublisherInfo
        Const LockChanges As StatusChangeFlags = StatusChangeFlags.Locks Or StatusChangeFlags.FullLockStatus
        If (StatusChange And Not LockChanges) <> 0 Then
            Dim Piece As PublisherInfo = Clone(StatusChange And Not LockChanges)
            StatusChange = StatusChange And LockChanges
            Return Piece
        End If
        Dim LockPiece As PublisherInfo = Clone(StatusChangeFlags.None)
        If (StatusChange And StatusChangeFlags.Locks) = 0 OrElse LockStatusList Is Nothing OrElse LockStatusSent Is Nothing Then
            StatusChange = StatusChangeFlags.None
            Return LockPiece
        End If
        Dim Full As Boolean = (StatusChange And StatusChangeFlags.FullLockStatus) <> 0
        Dim Moving As New List(Of LockStatus)
        Dim Size As Integer = 0
        For Each Lock As LockStatus In LockStatusList.Values.Concat(From Sent In LockStatusSent.Values Where Not LockStatusList.ContainsKey(Sent.LockId)
                                                                    Select New LockStatus With {.LockId = Sent.LockId, .JobKey = Sent.JobKey, .RelationId = Sent.RelationId,
                                                                        .RootIndex = Sent.RootIndex, .Folder = Sent.Folder, .FileName = Sent.FileName,
                                                                        .Flags = Sent.Flags Or LockStatus.LockStatus_Flags.Delete}).ToList
            Dim Sent As LockStatus = Nothing
            If Not Full AndAlso LockStatusSent.TryGetValue(Lock.LockId, Sent) AndAlso Sent Is Lock Then Continue For
            Size += 256 + 2 * (Len(Lock.Folder) + Len(Lock.FileName) + Len(Lock.LockOwner) + Len(Lock.ComputerName))
            If Size > MaxSize AndAlso Moving.Count > 0 Then
                LockPiece.LockStatuses = Moving.ToArray
                LockPiece.StatusChange = StatusChange And LockChanges
                StatusChange = StatusChangeFlags.Locks
                Return LockPiece
            End If
            Moving.Add(Lock)
            If (Lock.Flags And LockStatus.LockStatus_Flags.Delete) <> 0 Then LockStatusSent.Remove(Lock.LockId) Else LockStatusSent(Lock.LockId) = Lock
        Next
        LockPiece.LockStatuses = Moving.ToArray
        LockPiece.StatusChange = If(Moving.Count > 0, StatusChange And LockChanges, StatusChangeFlags.None)
        StatusChange = StatusChangeFlags.None
        Return LockPiece
    End Function
End Class
