''' <summary>
''' The in-process way to the journal service of this agent: the service hands in its operations
''' when it starts, and a client in the same process hands in its callback (CallbackJrnl), through
''' which the service then answers requests that came without a service channel.
''' </summary>
Public NotInheritable Class MELRADEXJrnlBus
    Public Shared ptrQueueRequest As Func(Of ZendaTec.RequestMonitor, DorleTra.MELRADEXExceptionData)
    Public Shared ptrExecuteRequest As Func(Of ZendaTec.RequestTrace, DorleTra.MELRADEXExceptionData)
    Public Shared ptrExchangeLockLists As Action(Of ZendaTec.LockList)
    Public Shared ptrGetServiceStatus As Func(Of Guid, Integer, String, String, Integer, ZendaTec.JrnlServiceStatus)

    Public Shared Property CallbackJrnl As ZendaTec.IMELRADEXFileJrnlCallback

    ''' <summary>Hands a trace request to the journal service; Nothing when none runs in this process.</summary>
    Public Shared Function ExecuteRequest(ByVal Request As ZendaTec.RequestTrace) As DorleTra.MELRADEXExceptionData
        If ptrExecuteRequest Is Nothing Then Return Nothing
        Return ptrExecuteRequest(Request)
    End Function
End Class
