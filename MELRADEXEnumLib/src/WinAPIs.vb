Option Explicit On

''' <summary>Declarations of the Windows functions the project calls (kernel32, advapi32, netapi32),
''' with their structures and constants, written as on Windows.</summary>
Public NotInheritable Class WinAPIs
    <Flags> Public Enum FileAttributes As Integer
        None = 0
    End Enum
End Class
