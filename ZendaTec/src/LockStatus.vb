Imports System.Runtime.Serialization
''' <summary>
''' A file lock of a job (LockId): who holds it on which computer, the file, and its state. A lock
''' with an empty ComputerName has been released.
''' </summary>
<DataContract>
Public Class LockStatus
    <DataMember(Order:=1)> Public Property LockId As Guid
    <DataMember(Order:=2)> Public Property JobKey As Guid
    <DataMember(Order:=3)> Public Property RelationId As Int32
    <DataMember(Order:=4)> Public Property RootIndex As Int32
    <DataMember(Order:=5)> Public Property RuleIndex As Int32
    <DataMember(Order:=6)> Public Property VolumeId As Int64
    <DataMember(Order:=7)> Public Property Folder As String = ""
    <DataMember(Order:=8)> Public Property FileName As String = ""
    <DataMember(Order:=9)> Public Property ComputerName As String = ""
    <DataMember(Order:=10)> Public Property LockOwner As String = ""
    <DataMember(Order:=11)> Public Property LockingServiceSID As String = ""
    <DataMember(Order:=12)> Public Property BlockedUsers As String()
    <DataMember(Order:=13)> Public Property LockStartTime As Date
    <DataMember(Order:=14)> Public Property NextLockTestTime As Date
    <DataMember(Order:=15)> Public Property Flags As LockStatus_Flags

    <Flags()> Public Enum LockStatus_Flags As Int32
        None = 0
        FileOpened = &H1
        FileClosing = &H2
        FileClosed = &H4
        Delete = &H8
        FileDeleted = &H10
        CloseCanceled = &H20
        NotifyAdded = &H40
        InBackupFolder = &H80
        SuppressSync = &H100
    End Enum
End Class
