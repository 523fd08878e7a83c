''' <summary>A server with a scheduler, as the scheduler manager lists it: its name with the status of its
''' scheduler service.</summary>
Public Class ServerListItem
    Public Property DisplayName As String
    Public Property Status As ServiceProcess.ServiceControllerStatus
    Public Property Server As QuaroTo.MELRADEXServerItem
End Class
