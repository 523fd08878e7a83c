Imports System.Runtime.Serialization
''' <summary>The statistics of one volume whose change journal an agent's journal service reads.</summary>
<DataContract>
Public Class JrnlVolumeStatistics
    <DataMember(Order:=1)> Public Property DriveLetter As String
    <DataMember(Order:=2)> Public Property JournalId As Int64
    <DataMember(Order:=3)> Public Property NumJournalReads As Int64
    <DataMember(Order:=4)> Public Property NumRecsRead As Int64
    <DataMember(Order:=5)> Public Property UsesLocking As Boolean

    Public Overrides Function ToString() As String
        ' The {1:x} item prints JournalId in lowercase hex after a literal 0x, so 255 prints as
        ' 0xff and a negative id as its 16-digit two's complement (-1 gives 0xffffffffffffffff).
        ' The counts print with group separators.
        Return String.Format("JrnlVolumeStatistics DriveLetter={0}, JournalId=0x{1:x}, NumJournalReads={2:n0}, NumRecsRead={3:n0}, UsesLocking={4}",
                             DriveLetter, JournalId, NumJournalReads, NumRecsRead, UsesLocking)
    End Function
End Class
