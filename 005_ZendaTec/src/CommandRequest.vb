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
    ''' <summary>The switches of a scheduler command, such as /S"name" /C"computer" /U"domain\user".</summary>
    <DataMember(Order:=7)> Public Property CommandText As String
    <DataMember(Order:=8)> Public Property FolderId As Integer
    <DataMember(Order:=9)> Public Property RelationId As Integer
    <DataMember(Order:=10)> Public Property JobId As Guid
    <DataMember(Order:=11)> Public Property PermissionsGranted As MELRADEXEnumLib.MELRADEXEnums.PermissionGrantedFlags
    ''' <summary>The requestor's groups, upper case, for the rights the service grants.</summary>
    <DataMember(Order:=12)> Public Property RequestorGroups As String
    <DataMember(Order:=13)> Public Property ProgramType As DorleTra.MELRADEXCommon.MELRADEXProgramIds

    Public Enum CommandTypes As Int32
        ''' <summary>The alerts changed: the agent reloads its alert counts.</summary>
        AlertsQuery = 11
        ''' <summary>The scheduler starts the relation, schedule or monitor that CommandText names.</summary>
        LaunchScheduler = 20
        ''' <summary>The job JobId stops.</summary>
        StopJobPackage = 21
        ''' <summary>The running job JobId looks through its files again.</summary>
        RescanFiles = 22
    End Enum

    <Flags()> Public Enum CommandFlags As Int32
        None = 0
    End Enum
End Class
