Option Explicit On

''' <summary>Enumerations of the agents (file status, alerts, bindings and configuration flags).</summary>
Public NotInheritable Class MFTEnums
End Class
