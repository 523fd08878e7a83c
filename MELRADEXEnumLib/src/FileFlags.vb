Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>The attributes and flags a file is opened or created with (CreateFile's dwFlagsAndAttributes).</summary>
    <Flags>
    Public Enum FileFlags As Integer
        None = 0
        FILE_ATTRIBUTE_READONLY = &H1
        FILE_FLAG_OPEN_REPARSE_POINT = &H200000
        FILE_FLAG_BACKUP_SEMANTICS = &H2000000
        ATTRIBUTE_BACKUP_SEMANTICS = FILE_FLAG_BACKUP_SEMANTICS
        FILE_FLAG_SEQUENTIAL_SCAN = &H8000000
        ATTRIBUTE_SEQUENTIAL_SCAN = FILE_FLAG_SEQUENTIAL_SCAN
    End Enum
End Class
