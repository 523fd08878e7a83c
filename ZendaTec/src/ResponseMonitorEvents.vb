Imports System.Runtime.Serialization
''' <summary>
''' A batch of events of a job's monitored roots, with the job's counts of journal records read and
''' returned.
''' </summary>
<DataContract>
Public Class ResponseMonitorEvents
    <DataMember(Order:=1)> Public Property JobId As Guid
    <DataMember(Order:=2)> Public Property ComServiceId As Guid
    <DataMember(Order:=3)> Public Property NumRecsRead As Int64
    <DataMember(Order:=4)> Public Property NumRecsReturned As Int64
    <DataMember(Order:=5)> Public Property NumFRNSearchRecords As Int64
    <DataMember(Order:=6)> Public Property Events As MonitorEvent()

    ''' <summary>The size estimate of the batch without its events.</summary>
    Public ReadOnly Property ClassSize As Int32
        Get
            Return 96
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ToString(True)
    End Function

    Public Overloads Function ToString(ByVal IncludeEvents As Boolean) As String
        Dim Text As New System.Text.StringBuilder
        Text.AppendFormat("ResponseMonitorEvents JobId={0}, ComServiceId={1}, NumRecsRead={2:n0}, NumRecsReturned={3:n0}, NumFRNSearchRecords={4:n0}, Events={5:n0}",
                          JobId, ComServiceId, NumRecsRead, NumRecsReturned, NumFRNSearchRecords, If(Events Is Nothing, 0, Events.Length))
        If IncludeEvents AndAlso Events IsNot Nothing Then
            For Each MonEvent As MonitorEvent In Events
                Text.Append(vbCrLf).Append(MonEvent.ToString)
            Next
        End If
        Return Text.ToString
    End Function
End Class
