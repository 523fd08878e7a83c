''' <summary>The trace level of a routine on the data path.</summary>
Public Enum LogLevels
    DataFlow = 1
End Enum
