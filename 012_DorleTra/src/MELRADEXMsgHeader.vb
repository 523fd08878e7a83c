Imports System.ServiceModel
Imports System.ServiceModel.Channels

''' <summary>
''' A named header of the agents' messages (SourceId, SourceMachine, DestMachine): reading gives the value the
''' current incoming message carries (Nothing, the default, when it carries none); setting adds it to the
''' current outgoing message, inside an OperationContextScope.
''' </summary>
Public Class MELRADEXMsgHeader(Of T)
    Public Const HeaderNamespace As String = "urn:melradex:agent"

    Public Shared Property Current(Name As String) As T
        Get
            If OperationContext.Current Is Nothing Then Return Nothing
            Dim Index As Integer = OperationContext.Current.IncomingMessageHeaders.FindHeader(Name, HeaderNamespace)
            If Index < 0 Then Return Nothing
            Return OperationContext.Current.IncomingMessageHeaders.GetHeader(Of T)(Index)
        End Get
        Set(value As T)
            OperationContext.Current.OutgoingMessageHeaders.Add(MessageHeader.CreateHeader(Name, HeaderNamespace, value))
        End Set
    End Property
End Class
