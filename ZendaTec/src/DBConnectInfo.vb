Imports System.Runtime.Serialization
''' <summary>
''' How to reach the database of a job (the SQL login stored encoded), and the rights the job's
''' security grants: PermissionsGranted(i) is that of the group PermissionsGroups(i).
''' </summary>
<DataContract>
Public Class DBConnectInfo
    <DataMember(Order:=1)> Public Property DBGuid As Guid
    <DataMember(Order:=2)> Public Property JetPath As String = ""
    <DataMember(Order:=3)> Public Property SQLServerName As String = ""
    <DataMember(Order:=4)> Public Property SQLDBName As String = ""
    <DataMember(Order:=5)> Public Property SQLFailServer As String = ""
    <DataMember(Order:=6)> Public Property Register1 As String = ""
    <DataMember(Order:=7)> Public Property Register2 As String = ""
    <DataMember(Order:=8)> Public Property PermissionsGroups As String()
    <DataMember(Order:=9)> Public Property PermissionsGranted As MELRADEXEnumLib.MELRADEXEnums.PermissionGrantedFlags()
End Class
