''' <summary>A status service that takes this job's status: its service item, what its subscribers
''' asked for and the changes not yet sent to it.</summary>
Friend Class SchedulerServer
    Friend ServiceItem As MELRADEXComServiceSetLib.ComServiceItem
    Friend StatusNeeds As New ZendaTec.PublisherRequest
    Friend StatusChanges As ZendaTec.PublisherInfo.StatusChangeFlags
End Class
