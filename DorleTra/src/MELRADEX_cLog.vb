''' <summary>What a trace records besides its lines (MELRADEXLog.DetailLevel).</summary>
Public NotInheritable Class MELRADEX_cLog
    <Flags()> Public Enum LogDetailFlags
        ''' <summary>The memory in use, as MELRADEXLog.MemoryStatsStart records it.</summary>
        Memory = &H1
    End Enum
End Class
