' Tests outbound connectivity from this machine to a destination computer in three fixed stages
' (Status, Journal, then File I/O service). Each stage writes one paragraph into a shared
' StringBuilder, and the report goes back to the caller as a ConnectionStatus over the request's
' callback channel. A failed stage ends the tests with Exit Try, but the reply is still sent from
' a second Try block. UDP file requests are passed to the same queue as regular requests. The
' small private types hold per-item state: key entries with expiry, UNC path connection records,
' sortable requests, browse sessions and per-disk throttle counters.
Imports System.Collections.Generic
Imports MELRADEXEnumLib.MFTEnums
Imports DorleTra.MELRADEXCommon
Imports MELRADEXLicenseLib4
Imports DorleTra
Imports ZendaTec.FileStructures
Imports ZendaTec.ErrorStructures
Imports ZendaTec
Imports System.Security.Cryptography
Imports System.IO.Path
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.ServiceModel
Imports Microsoft.SqlServer.Management.Smo
Imports MELRADEXBrowseLib
Imports MELRADEXThrottleLib
Imports ZendaTec.SqlServerObjects
Imports MELRADEXComServiceSetLib
Imports AltaNix
Imports FenraLia
Imports ValriRiaLib
Imports RalveTec
Imports System.Runtime.InteropServices

Partial Public Class FileIOService
	Inherits MELRADEXServiceBase
	Implements IFileIOService, IUdpFileIOService


#Region "1--Udp FileIO Functionality"
	''' <summary>
	''' KeySave is a name/value pair, where the name is typically the PrivateIP and the value is an expiration timestamp
	''' </summary>
	''' <remarks></remarks>
	Private Class KeySave
		''' <summary>
		''' Time after which the saved entry is stale; SymKeyData is the symmetric key data kept
		''' under the same name.
		''' </summary>
		Public Property ExpireTime As DateTime
		Public Property SymKeyData As MELRADEXCrypto.Data
	End Class

	''' <summary>
	''' Test an outbound connection from current computer console to specified destination
	''' </summary>
	''' <param name="RequestId">User generated key to test.</param>
	''' <param name="DestComputerName">Computer name to connect.</param>
	''' <param name="DestConfigId">The destconfigid to test service level on.</param>
	''' <param name="Context">Context from call</param>
	Public Sub TestOutboundConnection2(ByVal RequestId As Guid, ByVal JobDisplayId As String, ByVal DestComputerName As String, ByVal DestConfigId As Guid, ByVal Options As TestConnection_Options,
										  ByVal Context As OperationContext, ByVal SourceAgent As ComServiceItem)
		' Token from RoutinePush, handed back to RoutinePop in the final Finally so the trace
		' stack stays balanced even when the callback throws.
		Dim iTrace As Integer
		' The returned status starts Inactive and nothing here changes it, so the outcome reaches
		' the caller through exData's severity and message text.
		Dim s1 As New ConnectionStatus

		' Starts with Mixed severity and is raised to Error when the Status test fails or an
		' exception is caught; its single message is the text built in sb.
		Dim tex As New MELRADEXException(MELRADEXMsgManager4.cMELRADEX, Nothing, 0, "", EventSeverity.Mixed, EventCategory.Service, "")
		' Holds one paragraph per stage, separated by blank lines, plus any caught exception text.
		Dim sb As New StringBuilder(2048)
		Try
			' Tags this call's log entries with the job's display id.
			MELRADEXMsgManager4.cMELRADEX.LogTaskId = JobDisplayId
			iTrace = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TestOutboundConnection2", -2)
			s1.ClientMachineName = MachineName.LocalMachine.ComputerName
			s1.ConnectionStatus = ConnectionStatus.ConnectionStatuses.Inactive
			s1.DestMachineName = DestComputerName
			s1.RequestId = RequestId
			s1.ViaMachineName = ""
			Dim cc As ConnectionConfig = Nothing
			' Looks up or creates the destination's service entry with the ActiveCallback flag;
			' the same srvrItem, ex and cc are reused by all three tests.
			Dim srvrItem As ComServiceItem = m_ServiceSet.FindOrCreateServiceItem(DestComputerName, "", AgentConfig_Flags.ActiveCallback)
			Dim ex As MELRADEXException = Nothing

			' The error and the resolved connection config come back by reference; cc can be
			' Nothing on failure, which selects the shorter message without transport details.
			srvrItem.StatusTestConnection(DestConfigId, ex, cc)
			If ex IsNot Nothing Then
				tex.EventSeverity = EventSeverity.Error
				If sb.Length > 0 Then sb.Append(Environment.NewLine & Environment.NewLine)
				If cc Is Nothing Then
					sb.AppendFormat("{0} failed to connect to the Status Service on {1}. ", MachineName.LocalMachine.ComputerName, DestComputerName)
				Else
					If cc.BindingType = BindingTypes.NamedPipes Then
						sb.AppendFormat("{0} failed to connect to the Status Service on {1} via local Named Pipes. ", MachineName.LocalMachine.ComputerName, DestComputerName)
					Else
						' The access name is shown only when it differs from the requested name,
						' ignoring case. Example: "srv01" with AccessName "SRV01" prints "srv01";
						' "srv01" with AccessName "ALIAS1" prints "srv01(ALIAS1)".
						sb.AppendFormat("{0} failed to connect to the Status Service on {1} via {2} Port {3}, {4}. ", MachineName.LocalMachine.ComputerName, If(DestComputerName.ToUpperInvariant = cc.AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & cc.AccessName & ")"),
										cc.BindingTypeShortName, cc.PortResolved, cc.EncryptionTypeResolved)
					End If
				End If
				sb.Append("The Communications Service may not be running, communications may be blocked, or you may have specified the DNS name or IP address incorrectly. ")
				sb.Append(Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex))
				' Leaves the first Try, skipping the Journal and File I/O tests; control continues
				' into the second Try, so the partial report is still sent.
				Exit Try
			Else
				If sb.Length > 0 Then sb.Append(Environment.NewLine & Environment.NewLine)
				' The success path reads cc without a null check, so it relies on the test filling
				' cc whenever ex stays Nothing.
				With cc
					If .BindingType = BindingTypes.NamedPipes Then
						sb.AppendFormat("{0} successfully connected to the Status Service on {1} via local Named Pipes. ", MachineName.LocalMachine.ComputerName, DestComputerName)
					Else
						sb.AppendFormat("{0} successfully connected to the Status Service on {1} via {2} Port {3}, {4}. ", MachineName.LocalMachine.ComputerName, If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
										.BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
					End If
				End With
			End If

			' ex is Nothing on arrival, because the Status failure path exits the Try; a value
			' afterward therefore comes from this call.
			srvrItem.JrnlTestConnection(DestConfigId, ex, cc)
			If ex IsNot Nothing Then
				If sb.Length > 0 Then sb.Append(Environment.NewLine & Environment.NewLine)
				If cc Is Nothing Then
					sb.AppendFormat("{0} failed to connect to the Journal Service on {1}. ", MachineName.LocalMachine.ComputerName, DestComputerName)
				Else
					With cc
						If .BindingType = BindingTypes.NamedPipes Then
							sb.AppendFormat("{0} failed to connect to the Journal Service on {1} via local Named Pipes. ", MachineName.LocalMachine.ComputerName, DestComputerName)
						Else
							sb.AppendFormat("{0} failed to connect to the Journal Service on {1} via {2} Port {3}, {4}. ", MachineName.LocalMachine.ComputerName, If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
											.BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
						End If
					End With
				End If
				sb.Append("The Communications Service may not be running, communications may be blocked, or you may have specified the DNS name or IP address incorrectly. ")
				sb.Append(Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex))
				Exit Try
			Else
				If sb.Length > 0 Then sb.Append(Environment.NewLine & Environment.NewLine)
				With cc
					If .BindingType = BindingTypes.NamedPipes Then
						sb.AppendFormat("{0} successfully connected to the Journal Service on {1} via local Named Pipes. ", MachineName.LocalMachine.ComputerName, DestComputerName)
					Else
						sb.AppendFormat("{0} successfully connected to the Journal Service on {1} via {2} Port {3}, {4}. ", MachineName.LocalMachine.ComputerName, If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
											.BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
					End If
				End With
			End If

			' The File I/O test also receives Guid.Empty and the job display id; its result is
			' reported in the same failure and success formats as the other stages.
			srvrItem.FileIOTestConnection(DestConfigId, ex, cc, Guid.Empty, JobDisplayId)
			If ex IsNot Nothing Then
				If sb.Length > 0 Then sb.Append(Environment.NewLine & Environment.NewLine)
				If cc Is Nothing Then
					sb.AppendFormat("{0} failed to connect to the File I/O Service on {1}. ", MachineName.LocalMachine.ComputerName, DestComputerName)
				Else
					With cc
						If .BindingType = BindingTypes.NamedPipes Then
							sb.AppendFormat("{0} failed to connect to the File I/O Service on {1} via local Named Pipes. ", MachineName.LocalMachine.ComputerName, DestComputerName)
						Else
							sb.AppendFormat("{0} failed to connect to the File I/O Service on {1} via {2} Port {3}, {4}. ", MachineName.LocalMachine.ComputerName, If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
											.BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
						End If
					End With
				End If
				sb.Append("The Communications Service may not be running, communications may be blocked, or you may have specified the DNS name or IP address incorrectly. ")
				sb.Append(Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex))
				Exit Try
			Else
				If sb.Length > 0 Then sb.Append(Environment.NewLine & Environment.NewLine)
				With cc
					If .BindingType = BindingTypes.NamedPipes Then
						sb.AppendFormat("{0} successfully connected to the File I/O Service on {1} via local Named Pipes. ", MachineName.LocalMachine.ComputerName, DestComputerName)
					Else
						sb.AppendFormat("{0} successfully connected to the File I/O Service on {1} via {2} Port {3}, {4}. ", MachineName.LocalMachine.ComputerName, If(DestComputerName.ToUpperInvariant = .AccessName.ToUpperInvariant, DestComputerName, DestComputerName & "(" & .AccessName & ")"),
											.BindingTypeShortName, .PortResolved, .EncryptionTypeResolved)
					End If
				End With
			End If
		Catch ex2 As Exception
			' Any unexpected exception is attached to the error manager and appended after one
			' newline, not the blank line used between stages.
			MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex2, "", "")
			tex.EventSeverity = EventSeverity.Error
			If sb.Length > 0 Then sb.Append(Environment.NewLine)
			sb.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex2))
		End Try
		Try
			' Runs after every outcome of the first Try, so the caller gets a reply even after a
			' failed stage or an exception.
			tex.AddMessage(sb.ToString)
			s1.exData = New MELRADEXExceptionData(tex)
			' The callback channel and the scope both come from the passed Context, so the reply
			' goes back to the client that made the request.
			Dim cb As IFileIOCallback = Context.GetCallbackChannel(Of IFileIOCallback)()
			Using scope = New OperationContextScope(Context.Channel)
				' Headers set inside the OperationContextScope apply to the outgoing callback.
				' They name this service as source and the requesting agent's server as
				' destination.
				MELRADEXMsgHeader(Of String).Current("SourceMachine") = m_ServiceSet.LocalServiceItem.ComServerNameUpper
				MELRADEXMsgHeader(Of String).Current("DestMachine") = SourceAgent.ComServerNameUpper
				MELRADEXMsgHeader(Of Guid).Current("SourceId") = m_ServiceSet.SourceId
				' The reply is copied to the log only while logging is active.
				If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
					MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Response test to {0}, RequestId={1}", DestComputerName, RequestId) & Environment.NewLine & s1.ToString, True, True)
				End If
				cb.CallbackConnectionStatus(s1)
			End Using
		Catch ex1 As Exception
			' A failed callback is logged and not rethrown; in that case the caller gets no
			' status.
			MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex1, "", "")
		Finally
			MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iTrace)
		End Try

	End Sub

	''' <summary>
	''' Udp file i/o request, handled as a regular file i/o request.
	''' </summary>
	''' <param name="Request"></param>
	''' <remarks>IUdpFileIOService Interface Method</remarks>
	Public Sub UdpFileIORequest(Request As FileTaskRequest) Implements IUdpFileIOService.UdpFileIORequest
		' UDP requests share QueueReceivedRequest, so they follow the same rules as any other
		' request.
		QueueReceivedRequest(Request)
	End Sub

	''' <summary>
	''' UNCPathConnection is a name/value pair, where the name is UNCPath and the value is the ConnectionResult object
	''' </summary>
	''' <remarks></remarks>
	Private Class UNCPathConnection
		''' <summary>
		''' PathKey is the UNC path. JobKeys and ThreadIds are sets, so adding the same job or
		''' thread twice records it once.
		''' </summary>
		Public Property PathKey As String
		Public Property Reg1e As String
		Public Property Reg2e As String
		Public Property ConnectionResult As MELRADEXException
		Public Property JobKeys As New HashSet(Of Guid)
		Public Property ThreadIds As New HashSet(Of Integer)
	End Class

#End Region

	Private Class RequestToReturn
		Implements IComparable(Of RequestToReturn)

		Public Property Request As FileTaskRequest

		''' <summary>
		''' Ordering defers entirely to FileTaskRequest.CompareTo, so sorting these wrappers sorts
		''' by their requests.
		''' </summary>
		Public Function CompareTo(other As RequestToReturn) As Integer Implements IComparable(Of RequestToReturn).CompareTo
			Return Request.CompareTo(other.Request)
		End Function
	End Class

	Private Class BrowseItem
		Public Property BrowseCls As MELRADEXBrowseLib.Browse
		Public Property SQLCls As MELRADEXSql
		''' <summary>The request that started the browse: its replies go back to its SourceMachine and SourceId.</summary>
		Public Property Requester As BrowseRequest

	End Class

#Region "2--Throttle Cloud Physical Drive I/O"
	''' <summary>
	''' Per-disk pacing state: the counter name and performance counter read, a mutex for the drive,
	''' and the interval start, target milliseconds per I/O, transfer ceiling and transfers counted
	''' in the current interval.
	''' </summary>
	Private Class PhysicalDiskThrottleInfo
		Public Property CounterName As String
		Public Property WMICounter As PerformanceCounter
		''' <summary>
		''' Created without initial ownership, so the first thread to wait on it acquires it.
		''' </summary>
		Public Property LockDrive As New Threading.Mutex(False)
		Public Property IntervalStart As Double
		Public Property DesiredMsPerIO As Double
		Public Property MaxTransfersPerSec As Double
		Public Property TransfersInInterval As Integer
	End Class
#End Region

	''' <summary>
	''' Request and error are passed by reference, so a send invoked through this delegate can
	''' return a changed request and an error as well as its Boolean result.
	''' </summary>
	Friend Delegate Function AsyncSendRequestToRemotes(ByRef Request As FileTaskRequest, ByRef MELRADEXEx As MELRADEXException, ByVal ParentSourceId As Guid, ByVal ParentSourceAgent As ComServiceItem, ByVal ForwardingRequest As Boolean) As Boolean

	''' <summary>
	''' Values match the Win32 SetThreadPriority constants: background mode begin and end (0x10000
	''' and 0x20000) and the priority levels from idle (-15) to time critical (15).
	''' </summary>
	Friend Enum SetThreadPriorities As Integer
		THREAD_MODE_BACKGROUND_BEGIN = 65536
		THREAD_MODE_BACKGROUND_END = 131072
		THREAD_PRIORITY_IDLE = -15
		THREAD_PRIORITY_LOWEST = -2
		THREAD_PRIORITY_BELOW_NORMAL = -1
		THREAD_PRIORITY_NORMAL = 0
		THREAD_PRIORITY_ABOVE_NORMAL = 1
		THREAD_PRIORITY_HIGHEST = 2
		THREAD_PRIORITY_TIME_CRITICAL = 15
	End Enum

End Class
