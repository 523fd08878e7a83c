Partial Public NotInheritable Class WinAPIs
    ''' <summary>The parts of a security descriptor that a call reads or writes.</summary>
    <Flags>
    Public Enum SECURITY_INFORMATION As Integer
        OWNER_SECURITY_INFORMATION = &H1
        GROUP_SECURITY_INFORMATION = &H2
        DACL_SECURITY_INFORMATION = &H4
        SACL_SECURITY_INFORMATION = &H8
    End Enum
End Class
