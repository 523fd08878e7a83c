Imports System.Runtime.Serialization
''' <summary>
''' The state of an agent's journal service for a client: its version and times, whether the
''' client's version is accepted, and for a known client the statistics of its volumes and jobs.
''' </summary>
<DataContract>
Public Class JrnlServiceStatus
    <Flags> Public Enum JrnlStatus_Flags As Int32
        None = 0
        ''' <summary>The client's version is below the least the service takes.</summary>
        ClientVersionError = &H1
        ''' <summary>From the client: return the statistics of volumes and jobs.</summary>
        ClientHasKnownToken = &H2
    End Enum

    <DataMember(Order:=1)> Public Property Flags As JrnlStatus_Flags
    <DataMember(Order:=2)> Public Property CurrentUTCTime As DateTime
    <DataMember(Order:=3)> Public Property DBDateZero As DateTime
    <DataMember(Order:=4)> Public Property ServiceStartTime As DateTime
    <DataMember(Order:=5)> Public Property ServiceVersionString As String
    <DataMember(Order:=6)> Public Property ServiceVersion As Int32
    <DataMember(Order:=7)> Public Property ServiceRelease As Int32
    ''' <summary>Minutes from UTC of the agent's time zone.</summary>
    <DataMember(Order:=8)> Public Property TimeZoneUtcOffset As Int32
    <DataMember(Order:=9)> Public Property Volumes As List(Of JrnlVolumeStatistics)
    <DataMember(Order:=10)> Public Property Jobs As List(Of JrnlJobStatistics)

    Public Overrides Function ToString() As String
        Dim Text As New System.Text.StringBuilder
        Text.AppendFormat("JrnlServiceStatus Flags={0}, CurrentUTCTime={1}, ServiceStartTime={2}, ServiceVersionString={3}, TimeZoneUtcOffset={4}",
                          Flags, CurrentUTCTime, ServiceStartTime, ServiceVersionString, TimeZoneUtcOffset)
        If Volumes IsNot Nothing Then
            For Each Volume As JrnlVolumeStatistics In Volumes
                Text.Append(vbCrLf).Append(Volume.ToString)
            Next
        End If
        If Jobs IsNot Nothing Then
            For Each Job As JrnlJobStatistics In Jobs
                Text.Append(vbCrLf).Append(Job.ToString)
            Next
        End If
        Return Text.ToString
    End Function
End Class
