''' <summary>The part of a program a routine runs for, given as its level on the routine stack.</summary>
Public Enum ProcIds
    ''' <summary>A routine that serves a message of a status service.</summary>
    StatusComService = -2
End Enum
