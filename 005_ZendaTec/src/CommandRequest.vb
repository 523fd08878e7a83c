Imports System.Runtime.Serialization
''' <summary>
''' A command sent to an agent's status service: what to do, for which database and schedule.
''' </summary>
<DataContract>
Public Class CommandRequest
    <DataMember(Order:=1)> Public Property RequestId As Guid
    <DataMember(Order:=2)> Public Property CommandType As CommandTypes
    <DataMember(Order:=3)> Public Property Flags As CommandFlags
    <DataMember(Order:=4)> Public Property DBGuid As Guid
    <DataMember(Order:=5)> Public Property ScheduleId As Integer
    <DataMember(Order:=6)> Public Property ExData As DorleTra.MELRADEXExceptionData

    Public Enum CommandTypes As Int32
        ''' <summary>The alerts changed: the agent reloads its alert counts.</summary>
        AlertsQuery = 11
    End Enum

    <Flags()> Public Enum CommandFlags As Int32
        None = 0
    End Enum
End Class
