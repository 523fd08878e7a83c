''' <summary>
''' A request to trace: how a program or an agent's service is to write its trace.
''' </summary>
Public Class RequestTrace
    Public Enum RequestTypes As Int32
        ''' <summary>Trace every line as it comes.</summary>
        TraceBasic = 1
        ''' <summary>Trace into a wrapping buffer of the latest lines.</summary>
        TraceFull = 2
    End Enum
End Class
