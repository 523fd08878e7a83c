''' <summary>The trace level of a high-level routine.</summary>
Public Enum MELRADEX_Flags_Enum
    MELRADEX_FLAGS_HIGH_LEVEL_ROUTINE = 1
End Enum
