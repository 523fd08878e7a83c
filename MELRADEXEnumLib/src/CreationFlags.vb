Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>How a file is opened or created (the creation disposition of CreateFile), with the open flags and the process creation flag the callers combine with it.</summary>
    <Flags>
    Public Enum CreationFlags As Integer
        CREATE_NEW = 1
        CreateNew = 1
        CREATE_ALWAYS = 2
        OPEN_EXISTING = 3
        OpenExisting = 3
        OPEN_ALWAYS = 4
        CREATE_UNICODE_ENVIRONMENT = &H400
        BackupSemantics = &H2000000
        Overlapped = &H40000000
    End Enum
End Class
