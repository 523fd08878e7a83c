''' <summary>The trace level of a routine entered (MELRADEX_RoutinePush's Level).</summary>
Public Enum MELRADEX_TraceLevel
    Execution = -2
End Enum
