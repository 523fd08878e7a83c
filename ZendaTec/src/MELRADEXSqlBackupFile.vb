Imports System.Runtime.Serialization

''' <summary>A backup file: in a staging folder (from its header) or in the server's backup and restore history.</summary>
<DataContract>
Public Class MELRADEXSqlBackupFile
    <DataMember(Order:=1)> Public Property DataBaseName As String
    <DataMember(Order:=2)> Public Property ServerName As String
    <DataMember(Order:=3)> Public Property StagingPath As String
    <DataMember(Order:=4)> Public Property BkupFileName As String
    <DataMember(Order:=5)> Public Property BackupDate As Date
    ''' <summary>The header's backup type; 0 when the entry comes from the history.</summary>
    <DataMember(Order:=6)> Public Property BackupType As Integer
    <DataMember(Order:=7)> Public Property FirstLSN As Decimal
    <DataMember(Order:=8)> Public Property LastLSN As Decimal
    <DataMember(Order:=9)> Public Property DatabaseBackupLSN As Decimal
    <DataMember(Order:=10)> Public Property MediaCount As Integer
    ''' <summary>True when the entry comes from the server's history rather than a file's header.</summary>
    <DataMember(Order:=11)> Public Property FromSQLServer As Boolean
    <DataMember(Order:=12)> Public Property RestoredDate As Date
    ''' <summary>The history's restore type code ("D" database, "I" differential, "L" log).</summary>
    <DataMember(Order:=13)> Public Property RestoreType As String
    <DataMember(Order:=14)> Public Property FileItems As SqlFileItem()
End Class
