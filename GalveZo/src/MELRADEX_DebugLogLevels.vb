''' <summary>The trace level of a routine traced only in verbose logs.</summary>
Public Enum MELRADEX_DebugLogLevels
    MELRADEX_LOG_VERBOSE = 1
End Enum
