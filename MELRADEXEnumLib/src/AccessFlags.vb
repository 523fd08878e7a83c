Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>The access rights a file is opened with (Windows access masks), under both spellings the callers use.</summary>
    <Flags>
    Public Enum AccessFlags As Integer
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        GenericRead = GENERIC_READ
        GenericWrite = GENERIC_WRITE
        Write = GENERIC_WRITE
        VB6_GENERIC_WRITE = GENERIC_WRITE
        WriteAttributes = &H100
        ReadControl = &H20000
        WriteDAC = &H40000
        WriteOwner = &H80000
        AccessSystemSecurity = &H1000000
    End Enum
End Class
