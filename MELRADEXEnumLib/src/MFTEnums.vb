Option Explicit On

''' <summary>Enumerations of the agents (file status, alerts, bindings and configuration flags).</summary>
Public NotInheritable Class MFTEnums
    <Flags> Public Enum Alert_Flags As Integer
        None = 0
    End Enum

    <Flags> Public Enum AlertFilter_FilterTypes As Integer
        None = 0
        ''' <summary>A root could not be reached; VerifiedRootOnline resolves these alerts.</summary>
        RootOffline = 2
    End Enum
End Class
