Partial Public Class ComServiceSet
    ''' <summary>The key of the running job's locks and status; the job that locks files under it owns them.</summary>
    Public Property JobKey As Guid
    ''' <summary>The job key of the run whose status a program that runs from its preview (or restarts it) carries on.</summary>
    Public Property RemoteLPStatusJobId As Guid
    ''' <summary>Trace requests the job passes to its agents' file I/O and change journal services, for
    ''' the job's own requests (Job) and for the whole service (Services).</summary>
    Public Property TraceIOJob As RequestTrace.RequestTypes
    Public Property TraceJrnlJob As RequestTrace.RequestTypes
    Public Property TraceIOServices As RequestTrace.RequestTypes
    Public Property TraceJrnlServices As RequestTrace.RequestTypes
    ''' <summary>True to trace the agents' file locking.</summary>
    Public Property TraceLockDriver As Boolean
    ''' <summary>The shortest time (seconds) a request to an agent may take before it times out; 0 for the services' own.</summary>
    Public Property MinTimeOutForRequest As Integer

    ''' <summary>The service items of the agents, as a list of their own that the caller may walk while the set changes.</summary>
    Public Function CloneAgentList() As List(Of ComServiceItem)
        Return Values
    End Function

    ''' <summary>True when the set holds the service item ComServiceId.</summary>
    Public Function ContainsKey(ComServiceId As Guid) As Boolean
        Return Item(ComServiceId) IsNot Nothing
    End Function

    ''' <summary>Closes an event that a request may still set after its waiter gave up, once it is set,
    ''' so that a late completion never meets a closed event.</summary>
    Public Shared Sub OrphanManualResetEvent(WaitEvent As Threading.ManualResetEvent)
        If WaitEvent Is Nothing Then Return
        Threading.ThreadPool.RegisterWaitForSingleObject(WaitEvent, Sub(State, TimedOut) WaitEvent.Close(), Nothing, -1, True)
    End Sub
End Class
