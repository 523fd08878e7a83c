Imports System.Runtime.Serialization
''' <summary>A version of a file kept by a job, as a command's reply lists them (CommandRequest.FileVerisons).</summary>
<DataContract>
Public Class FileVersion
    <DataMember(Order:=1)> Public Property FileName As String
    ''' <summary>The job's root (from 1) that holds this copy.</summary>
    <DataMember(Order:=2)> Public Property RootIndex As Integer
    ''' <summary>The archive version, 0 for the current copy.</summary>
    <DataMember(Order:=3)> Public Property Version As Integer
    <DataMember(Order:=4)> Public Property ArchiveType As MELRADEXEnumLib.MELRADEXEnums.ArchInternalTypes
    ''' <summary>The last write time (UTC).</summary>
    <DataMember(Order:=5)> Public Property LastWriteTime As Date
    <DataMember(Order:=6)> Public Property FileSize As Long
    <DataMember(Order:=7)> Public Property Attributes As MELRADEXEnumLib.WinAPIs.FileAttributes
End Class
