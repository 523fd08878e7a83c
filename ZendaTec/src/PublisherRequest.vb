Imports System.Runtime.Serialization
''' <summary>What the subscribers of a publishing job need from it; ComServiceId is the publisher's ComServiceItem.</summary>
<DataContract>
Public Class PublisherRequest
    <DataMember(Order:=1)> Public Property ComServiceId As Guid
    <DataMember(Order:=2)> Public Property DetailsNeeded As SubscribeRequest.StatusDetailFlags
End Class
