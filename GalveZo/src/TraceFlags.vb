''' <summary>The trace level of a routine traced at the lowest detail.</summary>
Public Enum TraceFlags
    MaxLow = 1
End Enum
