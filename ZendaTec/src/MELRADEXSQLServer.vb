Imports System.Runtime.Serialization

''' <summary>A SQL Server instance found by a browse.</summary>
<DataContract>
Public Class MELRADEXSQLServer
    ''' <summary>The name to connect with: "server" or "server\instance".</summary>
    <DataMember(Order:=1)> Public Property Name As String
    <DataMember(Order:=2)> Public Property Server As String
    ''' <summary>Empty for the default instance.</summary>
    <DataMember(Order:=3)> Public Property Instance As String
    <DataMember(Order:=4)> Public Property Version As String
    <DataMember(Order:=5)> Public Property IsClustered As Boolean
    <DataMember(Order:=6)> Public Property IsLocal As Boolean
End Class
