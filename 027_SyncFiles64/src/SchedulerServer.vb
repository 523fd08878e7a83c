''' <summary>A status service that takes this job's status: its service item, what its subscribers
''' asked for and the changes not yet sent to it.</summary>
Friend Class SchedulerServer
    Friend ServiceItem As MELRADEXComServiceSetLib.ComServiceItem
    Friend StatusNeeds As New ZendaTec.PublisherRequest
    Friend StatusChanges As ZendaTec.PublisherInfo.StatusChangeFlags
    ''' <summary>No new connection is tried before this time.</summary>
    Friend NextConnectAttempt As Date
    ''' <summary>How far the lock status has been sent in pieces (MoveStatus).</summary>
    Friend LockStatusSent As Integer
End Class
