''' <summary>Bits of a preview row's Flags (Preview.Flags).</summary>
<Flags>
Public Enum MELRADEX_FILE_FLAGS_ENUM
    ''' <summary>The user overrode the row's action.</summary>
    MELRADEX_FFLAGS_OVERRIDE = 4096
End Enum
