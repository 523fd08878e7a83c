Imports System.Runtime.Serialization

''' <summary>One data or log file of a database or of a backup, by logical name and physical path.</summary>
<DataContract>
Public Class SqlFileItem
    <DataMember(Order:=1)> Public Property LogicalName As String
    <DataMember(Order:=2)> Public Property FileName As String
    ''' <summary>Filegroup of a data file; empty for a log file.</summary>
    <DataMember(Order:=3)> Public Property GroupName As String
    <DataMember(Order:=4)> Public Property IsLogFile As Boolean
End Class
