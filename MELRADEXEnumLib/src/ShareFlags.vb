Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>How others may share a file while it is open (the share mode of CreateFile), under the spellings the callers use.</summary>
    <Flags>
    Public Enum ShareFlags As Integer
        ZERO = 0
        None = 0
        Exclusive = 0
        FILE_SHARE_NONE = 0
        FILE_SHARE_READ = 1
        Read = 1
        FILE_SHARE_WRITE = 2
        Write = 2
        FILE_SHARE_READWRITE = 3
    End Enum
End Class
