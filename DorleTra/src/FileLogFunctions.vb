''' <summary>What a trace records of the routines it passes (MELRADEX_RoutinePush's level, MELRADEXLog.DetailLevel).</summary>
Public NotInheritable Class FileLogFunctions
    <Flags()> Public Enum TraceEvents
        ''' <summary>The start and end of a routine.</summary>
        StartEnd = &H2
        ''' <summary>The details of the agent services' work.</summary>
        ServiceDetail = &H4
    End Enum
End Class
