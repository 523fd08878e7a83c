Imports System.Runtime.Serialization
''' <summary>
''' A volume as a file I/O service reports it: name, serial number, file system, flags and free
''' space, and the login used to reach it.
''' </summary>
<DataContract>
Public Class MELRADEXVolumeInfoData
    <DataMember(Order:=1)> Public Property Path As String
    <DataMember(Order:=2)> Public Property ServerName As String
    <DataMember(Order:=3)> Public Property AgentReg1 As String
    <DataMember(Order:=4)> Public Property AgentReg2 As String
    <DataMember(Order:=5)> Public Property RequiredPrivileges As MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges
    <DataMember(Order:=6)> Public Property VolumeName As String
    <DataMember(Order:=7)> Public Property SerialNumber As Integer
    <DataMember(Order:=8)> Public Property FileSystemType As String
    ''' <summary>The file system flags of the volume (FILE_PERSISTENT_ACLS and the like).</summary>
    <DataMember(Order:=9)> Public Property Flags As Integer
    <DataMember(Order:=10)> Public Property MaxNameLength As Integer
    <DataMember(Order:=11)> Public Property DriveType As Integer
    <DataMember(Order:=12)> Public Property FreeBytesAvailable As Long
    <DataMember(Order:=13)> Public Property TotalNumberOfFreeBytes As Long
    ''' <summary>The Windows error of the query; 0 when it succeeded.</summary>
    <DataMember(Order:=14)> Public Property ErrorCode As Integer
End Class
