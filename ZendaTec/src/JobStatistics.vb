Imports System.Runtime.Serialization
''' <summary>The counters of a job's run, or of one of its relations.</summary>
<DataContract>
Public Class JobStatistics
    ''' <summary>
    ''' The Order values fix each member's place in the serialized data, so a new counter takes the
    ''' next number after 28 and the existing members keep their places.
    ''' </summary>
    <DataMember(Order:=1)> Public Property BytesCopied As Int64
    <DataMember(Order:=2)> Public Property BytesTransmitted As Int64
    <DataMember(Order:=3)> Public Property FilesAdded As Int64
    <DataMember(Order:=4)> Public Property FilesAltered As Int64
    <DataMember(Order:=5)> Public Property FilesDeleted As Int64
    <DataMember(Order:=6)> Public Property FilesReplaced As Int64
    <DataMember(Order:=7)> Public Property FilesScanned As Int64
    <DataMember(Order:=8)> Public Property FoldersAdded As Int64
    <DataMember(Order:=9)> Public Property FoldersAltered As Int64
    <DataMember(Order:=10)> Public Property FoldersDeleted As Int64
    <DataMember(Order:=11)> Public Property FoldersScanned As Int64
    <DataMember(Order:=12)> Public Property FolderAndSubScans As Int64
    <DataMember(Order:=13)> Public Property FolderRootScans As Int64
    <DataMember(Order:=14)> Public Property FolderSingleScans As Int64
    <DataMember(Order:=15)> Public Property JournalItemsProcessed As Int64
    <DataMember(Order:=16)> Public Property JournalItemsSkipped As Int64
    ''' <summary>
    ''' From here on the members are Int32 rather than Int64: the counts of tasks, queued items,
    ''' locks, warnings, exceptions and alerts.
    ''' </summary>
    <DataMember(Order:=17)> Public Property NumActiveTasks As Int32
    <DataMember(Order:=18)> Public Property NumQueuedTasks As Int32
    <DataMember(Order:=19)> Public Property NumQueuedForRetry As Int32
    <DataMember(Order:=20)> Public Property QueuedFolderItems As Int32
    <DataMember(Order:=21)> Public Property QueuedFolderScans As Int32
    <DataMember(Order:=22)> Public Property QueuedJrnlEvents As Int32
    <DataMember(Order:=23)> Public Property NumLocks As Int32
    <DataMember(Order:=24)> Public Property NumWarnings As Int32
    <DataMember(Order:=25)> Public Property NumExceptions As Int32
    <DataMember(Order:=26)> Public Property NumAlerts As Int32
    <DataMember(Order:=27)> Public Property NumResolvedAlerts As Int32
    <DataMember(Order:=28)> Public Property TotalAlerts As Int32

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, and here that copy is complete because every member is
    ''' an Int64 or Int32. Later updates to this object do not change the copy.
    ''' </summary>
    Public Function Clone() As JobStatistics
        ' CType is needed because MemberwiseClone returns Object.
        Return CType(MemberwiseClone(), JobStatistics)
    End Function
End Class
