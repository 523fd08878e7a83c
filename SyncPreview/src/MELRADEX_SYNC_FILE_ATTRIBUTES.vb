''' <summary>
''' The attributes of a file in a preview row (Preview.SourceAttr, DestAttr): Windows' file
''' attributes, then the NetWare attributes and the engine's own marks.
''' </summary>
<Flags>
Public Enum MELRADEX_SYNC_FILE_ATTRIBUTES
    [READONLY] = &H1
    HIDDEN = &H2
    SYSTEM = &H4
    DIRECTORY = &H10
    ARCHIVE = &H20
    NORMAL = &H80
    TEMP = &H100
    COMPRESS = &H800
    OFFLINE = &H1000
    ENCRYPT = &H4000
    EA = &H40000
    NW_CI = &H100000
    NW_DI = &H200000
    NW_DONT_CMPR = &H400000
    NW_IM_CMPR = &H800000
    NW_IM_PURG = &H1000000
    NW_RI = &H2000000
    NW_SHAREABLE = &H4000000
    NW_TRANS = &H8000000
    INVALID = &H10000000
    MODIFIED = &H20000000
    SKIPREPLACE = &H40000000
End Enum
