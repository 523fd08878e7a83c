Option Explicit On

''' <summary>Declarations of the Windows functions the project calls (kernel32, advapi32, netapi32),
''' with their structures and constants, written as on Windows.</summary>
Public NotInheritable Class WinAPIs
    <Flags>
    Public Enum SV_101_TYPES
        SV_TYPE_WORKSTATION = &H1
        SV_TYPE_SERVER = &H2
        SV_TYPE_NT = &H1000
    End Enum

    Public Enum SID_NAME_USE
        SidTypeInvalid = 7
    End Enum

    <Flags> Public Enum FileAttributes As Integer
        None = 0
    End Enum
End Class
