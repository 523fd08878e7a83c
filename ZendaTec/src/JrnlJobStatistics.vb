Imports System.Runtime.Serialization
''' <summary>The statistics of one job of an agent's journal service.</summary>
<DataContract>
Public Class JrnlJobStatistics
    <DataMember(Order:=1)> Public Property JobId As Guid
    <DataMember(Order:=2)> Public Property JobDisplayId As String
    <DataMember(Order:=3)> Public Property JobStart As DateTime
    <DataMember(Order:=4)> Public Property NumRecsReturned As Int64
    ''' <summary>The version of the file locking driver; empty when none is loaded.</summary>
    <DataMember(Order:=5)> Public Property LockDriverVersion As String
    <DataMember(Order:=6)> Public Property LockRecordsProcessed As Int64
    <DataMember(Order:=7)> Public Property LocksCreated As Int64
    <DataMember(Order:=8)> Public Property LockBlockedOpens As Int64

    Public Overrides Function ToString() As String
        ' The :n0 items print the counters with the current culture's group separator and no
        ' decimals, so 1234567 reads as 1,234,567 under en-US. JobStart uses the culture's default
        ' date format, and a Nothing JobDisplayId or LockDriverVersion prints as an empty string.
        Return String.Format("JrnlJobStatistics JobId={0}, JobDisplayId={1}, JobStart={2}, NumRecsReturned={3:n0}, LockDriverVersion={4}, LockRecordsProcessed={5:n0}, LocksCreated={6:n0}, LockBlockedOpens={7:n0}",
                             JobId, JobDisplayId, JobStart, NumRecsReturned, LockDriverVersion, LockRecordsProcessed, LocksCreated, LockBlockedOpens)
    End Function
End Class
