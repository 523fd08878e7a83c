Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>What others may do with a file while it is open (CreateFile).</summary>
    <Flags>
    Public Enum ShareFlags As Integer
        FILE_SHARE_NONE = 0
        FILE_SHARE_READ = 1
        FILE_SHARE_WRITE = 2
    End Enum
End Class
