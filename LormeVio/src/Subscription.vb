' Holds the state the service keeps for one subscriber: its fixed Key, the SubscribeRequest it
' sent, the WCF OperationContext and status callback, queues of pending commands and object
' changes, per-publisher status and lock tables, and several timestamps.
' ClientSupportsTwoWayCallbacks is derived from the stored request's ClientVersion. Every
' collection except PartialCommands starts as Nothing, so callers must assign them before use.
' ToString renders all of this as one multi-line text and skips any member still Nothing.
Imports System.ServiceModel
Imports ZendaTec

Friend Class Subscription

#Region "General Settings"

    ''' <summary>Generates a subscription object, with the Key set as you specify
    ''' </summary>
    Public Sub New(ByVal Key As Guid)
        _Key = Key
    End Sub

#End Region

#Region "General Properties"

    Friend ReadOnly Property Key As Guid

    Friend Property PublishersJobKey As Guid

    ''' <summary>
    ''' These timestamps start at a fixed tick count instead of Date.MinValue, and
    ''' EndpointCounterClearTime uses the same value.
    ''' </summary>
    Friend Property LastMsgSent As New Date(599266080000000000)
    Friend Property LastUpdateTime As New Date(599266080000000000)

    Friend Property ChangesPending As Boolean
    Friend Property ReportingEndpointSummary As Boolean

    Friend Property Request As SubscribeRequest

    Friend ReadOnly Property ClientSupportsTwoWayCallbacks As Boolean
        Get
            ' A subscription with no stored request never reports two-way support.
            If Request Is Nothing Then Return False
            ' Only versions strictly below the minimum fail, so a client whose version equals it
            ' is accepted.
            If Request.ClientVersion < _SupportsTwoWayCallsMinVersion Then Return False
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Shared, so it is computed once for the type from a fixed four-element array through
    ''' BytesToInt and compared with every subscription's ClientVersion.
    ''' </summary>
    Private Shared _SupportsTwoWayCallsMinVersion As Integer = MELRADEXMsgManager4.cMELRADEX.BytesToInt({7, 2, 10, 21})

    Friend Property OpContext As OperationContext

    Friend Property CallbackContext As IMELRADEXStatusCallback

    Friend Property Commands As Queue(Of CommandRequest)
    ''' <summary>
    ''' The only collection created up front. Each Guid maps to a SortedList that keeps its
    ''' CommandRequest entries ordered by their Short key, whatever order they were added in.
    ''' </summary>
    Friend Property PartialCommands As New Dictionary(Of Guid, SortedList(Of Short, CommandRequest))

    Friend Property PublisherStatus As Dictionary(Of Guid, StatusPackage)

    Friend Property PublisherLockStatus As Dictionary(Of Guid, LockStatus)

    Friend Property PublisherCurrentStatus As PublisherInfo

    Friend Property EndpointClientStatus As Dictionary(Of String, PublisherInfo)

    Friend Property LastClientReported As String = ""

    Friend Property LastClientMachineListReported As String = ""

    Friend Property EndpointCounterClearTime As New Date(599266080000000000)

    Friend Property PublisherDetailLevel As SubscribeRequest.StatusDetailFlags

    Friend Property PublisherNeedsRefresh As Boolean

    Friend Property ObjectChanges As Queue(Of ObjectChange)

    Public Overrides Function ToString() As String


        Dim bs As New System.Text.StringBuilder(8192)
        ' Any exception while building, for example from enumerating a Queue or Dictionary that
        ' another thread changes meanwhile, stops the output at that point, and the text built so
        ' far is still returned.
        Try
            bs.AppendFormat("Subscription Key={0}", Key)
            bs.AppendFormat(", PublishersJobKey={0}", PublishersJobKey)
            ' Both message times are shown in local time, but EndpointCounterClearTime below is
            ' printed as stored.
            bs.AppendFormat(", LastMsgSent.ToLocalTime={0}", LastMsgSent.ToLocalTime())
            bs.AppendFormat(", LastUpdateTime.ToLocalTime={0}", LastUpdateTime.ToLocalTime())
            bs.Append(Environment.NewLine)
            bs.AppendFormat("ChangesPending={0}", ChangesPending)
            bs.AppendFormat(", PublisherNeedsRefresh={0}", PublisherNeedsRefresh)
            bs.AppendFormat(", PublisherDetailLevel={0}", PublisherDetailLevel.ToString)
            bs.AppendFormat(", EndpointCounterClearTime={0}", EndpointCounterClearTime)
            If Request IsNot Nothing Then
                bs.Append(Environment.NewLine)
                bs.Append(Environment.NewLine)
                bs.Append("Request: ")
                bs.Append(Request.ToString)
            End If
            If Commands IsNot Nothing Then
                bs.Append(Environment.NewLine)
                For Each item In Commands
                    bs.Append(Environment.NewLine)
                    bs.Append(item.ToString)
                Next
            End If
            If PublisherStatus IsNot Nothing Then
                bs.Append(Environment.NewLine)
                bs.Append(Environment.NewLine)
                bs.Append("PublisherStatus: ")
                For Each p In PublisherStatus
                    bs.Append(Environment.NewLine)
                    bs.AppendFormat("Key={0}", p.Key)
                    bs.Append(Environment.NewLine)
                    bs.Append(p.Value.ToString)
                Next
            End If
            If PublisherCurrentStatus IsNot Nothing Then
                bs.Append(Environment.NewLine)
                bs.Append(Environment.NewLine)
                bs.Append("PublisherCurrentStatus: ")
                bs.Append(PublisherCurrentStatus.ToString)
            End If
            If PublisherLockStatus IsNot Nothing Then
                bs.Append(Environment.NewLine)
                bs.Append(Environment.NewLine)
                bs.Append("PublisherLockStatus: ")
                For Each item In PublisherLockStatus
                    bs.Append(Environment.NewLine)
                    bs.AppendFormat("Key={0}", item.Key)
                    bs.Append(Environment.NewLine)
                    bs.Append(item.Value.ToString)
                Next
            End If
            If ObjectChanges IsNot Nothing Then
                bs.Append(Environment.NewLine)
                For Each item In ObjectChanges
                    bs.Append(Environment.NewLine)
                    bs.Append(item.ToString)
                Next
            End If
            If EndpointClientStatus IsNot Nothing Then
                bs.Append(Environment.NewLine)
                ' Only the PublisherInfo values are printed, so the string keys of this dictionary
                ' do not appear in the output.
                For Each item In EndpointClientStatus.Values
                    bs.Append(Environment.NewLine)
                    bs.Append("EndpointClientStatus: ")
                    bs.Append(item.ToString)
                Next
            End If

        Catch ex As Exception
        End Try

        Return bs.ToString

    End Function

#End Region

End Class
