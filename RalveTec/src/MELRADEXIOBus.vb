''' <summary>
''' The link of the agent's other services to the file I/O service in the same process, for the
''' trace requests the status service passes on: ptrExecuteRequest, when a service that takes them sets it.
''' </summary>
Public NotInheritable Class MELRADEXIOBus
    Public Shared ptrExecuteRequest As Func(Of ZendaTec.RequestTrace, DorleTra.MELRADEXExceptionData)

    ''' <summary>Hands a trace request to the file I/O service; Nothing while none runs in this process.</summary>
    Public Shared Function ExecuteRequest(ByVal Request As ZendaTec.RequestTrace) As DorleTra.MELRADEXExceptionData
        If ptrExecuteRequest Is Nothing Then Return Nothing
        Return ptrExecuteRequest(Request)
    End Function
End Class
