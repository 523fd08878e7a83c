Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>The access rights a file is opened with (Windows access masks).</summary>
    <Flags>
    Public Enum AccessFlags As Integer
        GENERIC_READ = &H80000000
    End Enum
End Class
