Imports System.Runtime.Serialization
''' <summary>
''' The journal service's reply to a RequestMonitor, with the error of the request or Nothing.
''' </summary>
<DataContract>
Public Class ResponseToRequest
    ''' <summary>
    ''' Aliases such as Mount and StartMonitor share one value, so the text of ToString shows only
    ''' one of their names.
    ''' </summary>
    <DataMember(Order:=1)> Public Property RequestId As Guid
    <DataMember(Order:=2)> Public Property RequestType As RequestMonitor.RequestTypes
    <DataMember(Order:=3)> Public Property JobId As Guid
    <DataMember(Order:=4)> Public Property ComServiceId As Guid
    <DataMember(Order:=5)> Public Property RelationId As Int32
    <DataMember(Order:=6)> Public Property RootIndex As Int32
    ''' <summary>
    ''' Zero when the root is keyed by RelationId and RootIndex instead, as in
    ''' RequestMonitor.RootKey.
    ''' </summary>
    <DataMember(Order:=7)> Public Property VolumeId As Int64
    <DataMember(Order:=8)> Public Property ExData As DorleTra.MELRADEXExceptionData

    Public Overrides Function ToString() As String
        Dim Text As String = String.Format("ResponseToRequest RequestType={0}, RequestId={1}, JobId={2}, ComServiceId={3}, RelationId={4}, RootIndex={5}, VolumeId={6}",
                                           RequestType, RequestId, JobId, ComServiceId, RelationId, RootIndex, MELRADEXEnumLib.MELRADEXEnums.DisplayKeyWithHubId(VolumeId))
        ' An error goes on its own line after the fields, so a reply without one stays a single
        ' line.
        If ExData IsNot Nothing Then Text &= vbCrLf & ExData.ToString(2)
        Return Text
    End Function
End Class
