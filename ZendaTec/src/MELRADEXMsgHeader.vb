Imports System.ServiceModel
Imports System.ServiceModel.Channels
''' <summary>
''' A named value that travels in a header of a service message (JobId, SourceMachine, DestMachine,
''' SourceId). A value missing from the headers reads as Nothing.
''' </summary>
Public NotInheritable Class MELRADEXMsgHeader(Of T)
    Public Const HeaderNamespace As String = "urn:MELRADEX:headers"

    ''' <summary>Sets the header on the outgoing message of the current operation context.</summary>
    Public Shared WriteOnly Property Current(ByVal Name As String) As T
        Set(value As T)
            Dim Headers As MessageHeaders = OperationContext.Current.OutgoingMessageHeaders
            Dim Index As Integer = Headers.FindHeader(Name, HeaderNamespace)
            If Index >= 0 Then Headers.RemoveAt(Index)
            Headers.Add(MessageHeader.CreateHeader(Name, HeaderNamespace, value))
        End Set
    End Property

    Public Shared Function ValueFromHeaders(ByVal Headers As MessageHeaders, ByVal Name As String) As T
        Dim Index As Integer = Headers.FindHeader(Name, HeaderNamespace)
        If Index < 0 Then Return Nothing
        Return Headers.GetHeader(Of T)(Index)
    End Function
End Class
