''' <summary>A status service that takes this job's status: its service item, what its subscribers
''' asked for and the changes not yet sent to it.</summary>
Friend Class SchedulerServer
    Friend ServiceItem As MELRADEXComServiceSetLib.ComServiceItem
    Friend StatusNeeds As New ZendaTec.PublisherRequest
    Friend StatusChanges As ZendaTec.PublisherInfo.StatusChangeFlags
    ''' <summary>No new connection is tried before this time.</summary>
    Friend NextConnectAttempt As Date
    ''' <summary>The lock status already sent to it, by lock (MoveStatus sends the rest).</summary>
    Friend LockStatusSent As New Dictionary(Of Guid, ZendaTec.LockStatus)
End Class
