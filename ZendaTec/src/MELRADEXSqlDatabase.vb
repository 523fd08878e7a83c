Imports System.Runtime.Serialization

''' <summary>A database found by a browse, with its last backups, its files and its backup or restore history.</summary>
<DataContract>
Public Class MELRADEXSqlDatabase
    <DataMember(Order:=1)> Public Property DBName As String
    <DataMember(Order:=2)> Public Property LastBkupDate As Date
    <DataMember(Order:=3)> Public Property LastDiffBackupDate As Date
    <DataMember(Order:=4)> Public Property LastLogBackupDate As Date
    ''' <summary>The database's state flags as the server reports them (normal, restoring, standby, ...).</summary>
    <DataMember(Order:=5)> Public Property Status As Integer
    ''' <summary>Backups taken of the database, or, while it is restoring, those restored into it.</summary>
    <DataMember(Order:=6)> Public Property BackupFileList As MELRADEXSqlBackupFile()
    <DataMember(Order:=7)> Public Property FileList As SqlFileItem()
End Class
