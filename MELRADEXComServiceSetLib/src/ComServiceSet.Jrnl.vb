''' <summary>The calls of the agents' journal services to this program's job.</summary>
Partial Public Class ComServiceSet
    ''' <summary>Changes seen on a monitored root; the handler clears SendMoreEvents to stop the service reading on.</summary>
    Public Event MonitorEvents(ByVal ResponseMon As ResponseMonitorEvents, ByRef SendMoreEvents As Boolean)
    ''' <summary>The reply to a request queued with JrnlQueueMonRequest.</summary>
    Public Event Response(ByVal ResponseReq As ResponseToRequest)
    ''' <summary>The reply to a request queued with JrnlQueueQueryJournal.</summary>
    Public Event QueryJournal(ByVal ResponseQuery As ResponseQueryJournal)
    ''' <summary>The locks an agent holds for other programs.</summary>
    Public Event LockListFromService(ByVal LockList As LockList)

    Friend Function OnJrnlMonitorEvents(Response As ResponseMonitorEvents) As Boolean
        Dim SendMoreEvents As Boolean = True
        RaiseEvent MonitorEvents(Response, SendMoreEvents)
        Return SendMoreEvents
    End Function

    Friend Sub OnJrnlResponse(Response As ResponseToRequest)
        RaiseEvent Response(Response)
    End Sub

    Friend Sub OnJrnlQueryJournal(Response As ResponseQueryJournal)
        RaiseEvent QueryJournal(Response)
    End Sub

    Friend Sub OnJrnlLockList(LockList As LockList)
        RaiseEvent LockListFromService(LockList)
    End Sub
End Class
