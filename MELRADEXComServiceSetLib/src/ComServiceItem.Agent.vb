''' <summary>
''' What an agent's file I/O service knows of another agent or program it works with: its limits on the
''' network, its version and system, and how it was last reached.
''' </summary>
Partial Public Class ComServiceItem
    ''' <summary>The most bytes a millisecond the copies with this computer may send; 0 for no limit.</summary>
    Public Property LimitBytesPerMS As Long
    ''' <summary>The share of the network the copies with this computer may take, 1 for all of it.</summary>
    Public Property LimitPercentOfNet As Double = 1
    ''' <summary>Milliseconds the last ping of the computer took.</summary>
    Public Property Latency As Double
    ''' <summary>The version of the computer's Windows, as its agent reports it; empty while unknown.</summary>
    Public Property OSVersionString As String = ""
    ''' <summary>The block size copies with this computer should use.</summary>
    Public Property RecommendedBlockSize As Integer = 512 * 1024
    ''' <summary>True once copies may reach the computer over UDP.</summary>
    Public Property HasUdpConnection As Boolean
    ''' <summary>Set to connect to the computer's agent directly at the next chance, not through a caller.</summary>
    Public Property AttemptDirectConnect As Boolean
    Public Property NextDirectConnectAttempt As Date = #1/1/1900#

    ''' <summary>True while this program is connected to the computer's file I/O service, or the computer to this one.</summary>
    Public ReadOnly Property FileIOAnyConnectionFullyOpen As Boolean
        Get
            Return FileIOConnected OrElse m_Callbacks.Count > 0
        End Get
    End Property

    ''' <summary>Tries a connection to the computer's file I/O service; cc is the listen port tried, ex the error (Nothing when it answered).</summary>
    Public Sub FileIOTestConnection(ByVal DestConfigId As Guid, ByRef ex As MELRADEXException, ByRef cc As ValriRiaLib.ConnectionConfig,
                                    ByVal SourceId As Guid, ByVal JobDisplayId As String)
        cc = m_Set.m_Config.FindOrCreateServiceConfig(Me.MachineName.ComputerName, "", m_Flags, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.Default, 0).ListenPorts.FirstOrDefault(Function(p) p.BindingType <> MFTEnums.BindingTypes.Udp)
        If cc IsNot Nothing AndAlso FileIOConnectToService(ex) AndAlso GetIOServiceStatus() Is Nothing Then
            ex = New MELRADEXException(m_Set.m_Common, Nothing, 0, "The file I/O service on " & DisplayName & " did not answer. ", MELRADEXCommon.EventSeverity.SysError)
        End If
    End Sub

    ''' <summary>Keeps the copy block task TaskId of the computer's file I/O service alive.</summary>
    Public Sub FileIOPingCopyBlockTask(ByVal TaskId As Guid, ByVal JobId As Guid, ByVal SourceId As Guid)
        If Not FileIOConnectToService() Then Return
        SyncLock m_FileIOLock
            m_FileIOChannel.PingCopyBlockTask(TaskId)
        End SyncLock
    End Sub

    ''' <summary>Shows the computer's file I/O service that this program is still there.</summary>
    Public Sub SendRPCHeartBeat()
        GetIOServiceStatus()
    End Sub
End Class
