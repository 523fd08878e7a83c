''' <summary>The trace levels the routine stack is entered at.</summary>
Public Class MELRADEXLogClass
    Public Enum TracingDetailLevels
        lvlCriticalErrorTracing = 1
    End Enum
End Class
