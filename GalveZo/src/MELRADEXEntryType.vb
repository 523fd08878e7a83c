''' <summary>The trace level of a routine by its kind.</summary>
Public Enum MELRADEXEntryType
    MELRADEXInternalMethod = 1
End Enum
