Imports System.Runtime.Serialization
''' <summary>
''' The result of a connection test between computers, sent back to the console that asked.
''' </summary>
<DataContract>
Public Class ConnectionStatus

    ''' <summary>
    ''' Inactive is 0, so a ConnectionStatus whose status was never set reads Inactive.
    ''' </summary>
    Public Enum ConnectionStatuses As Integer
        Inactive = 0
        Active = 1
    End Enum

    <DataMember(Order:=1)> Public Property RequestId As Guid
    <DataMember(Order:=2)> Public Property ConnectionStatus As ConnectionStatuses
    <DataMember(Order:=3)> Public Property ClientMachineName As String
    <DataMember(Order:=4)> Public Property ViaMachineName As String
    <DataMember(Order:=5)> Public Property DestMachineName As String
    <DataMember(Order:=6)> Public Property exData As DorleTra.MELRADEXExceptionData

    Public Overrides Function ToString() As String
        ' The exception data goes on a line of its own only when exData is set; with Nothing, the
        ' string ends after DestMachineName.
        Return String.Format("ConnectionStatus RequestId={0}, ConnectionStatus={1}, ClientMachineName={2}, ViaMachineName={3}, DestMachineName={4}{5}",
                             RequestId, ConnectionStatus, ClientMachineName, ViaMachineName, DestMachineName, If(exData Is Nothing, "", vbCrLf & exData.ToString))
    End Function
End Class
