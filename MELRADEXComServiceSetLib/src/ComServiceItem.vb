''' <summary>
''' The services of one computer's agent, as this program reaches them. Until the file I/O service of
''' the agent is connected, FileIOConnected is False and its requests are answered as failed.
''' </summary>
Partial Public Class ComServiceItem
    Private Const ERROR_BAD_NETPATH As Integer = 53

    Private ReadOnly m_Set As ComServiceSet
    Private ReadOnly m_AccessName As String
    Private ReadOnly m_Flags As MFTEnums.AgentConfig_Flags

    Friend Sub New(ServiceSet As ComServiceSet, ComputerName As String, AccessName As String, Flags As MFTEnums.AgentConfig_Flags)
        Me.m_Set = ServiceSet
        Me.MachineName = New MachineName(ComputerName)
        Me.m_AccessName = AccessName
        Me.m_Flags = Flags
    End Sub

    ''' <summary>The base address of a service of the computer's agent reached at Port. Under Mono, whose net.tcp can't share a port
    ''' between two service hosts of one process, a service listens PortOffset ports above the listen port (the file I/O
    ''' service 1, the change journal service 2); Windows shares the one port.</summary>
    Private Shared Function ServiceBaseUri(Port As ValriRiaLib.ConnectionConfig, PortOffset As Integer) As String
        Dim Base As New Uri(Port.BaseUri)
        If Type.GetType("Mono.Runtime") Is Nothing OrElse Base.Scheme <> "net.tcp" Then Return Port.BaseUri
        Return New UriBuilder(Base) With {.Port = Base.Port + PortOffset}.Uri.GetLeftPart(UriPartial.Authority)
    End Function

    Public ReadOnly Property MachineName As MachineName

    Public ReadOnly Property ComServerNameUpper As String
        Get
            Return Me.MachineName.ComputerNameUpper
        End Get
    End Property

    Public ReadOnly Property ComServerName As String
        Get
            Return Me.MachineName.ComputerName
        End Get
    End Property

    ''' <summary>The computer's name as traces show it.</summary>
    Public ReadOnly Property DisplayTraceName As String
        Get
            Return DisplayName(True)
        End Get
    End Property

    ''' <summary>True for an agent found on the network rather than in the configuration (the set's AgentDiscovered).</summary>
    Public Property AutoDiscovered As Boolean

    ''' <summary>The options of the computer's service configuration; none without one.</summary>
    Public ReadOnly Property ServiceConfigsFlags As MFTEnums.Server_ServiceConfigsFlags
        Get
            Dim Config = ValriRiaLib.ServiceConfig.ServiceConfigList().FirstOrDefault(Function(c) c.ComputerName.ToUpperInvariant = ComServerNameUpper)
            Return If(Config Is Nothing, Nothing, Config.Flags)
        End Get
    End Property

    ''' <summary>The computer's name as the user knows it; in brackets, to stand before a path, when Bracketed.</summary>
    Public ReadOnly Property DisplayName(Optional Bracketed As Boolean = False) As String
        Get
            Return If(Bracketed, "[" & Me.MachineName.ComputerName & "]", Me.MachineName.ComputerName)
        End Get
    End Property

    ''' <summary>The name or address the computer's agent is reached by.</summary>
    Public ReadOnly Property AccessName As String
        Get
            Return If(Len(m_AccessName) > 0, m_AccessName, Me.MachineName.ComputerName)
        End Get
    End Property

    Public ReadOnly Property FileIOConnected As Boolean

    ''' <summary>The remote differential compression version of the agent; 0 while unknown.</summary>
    Public ReadOnly Property RDCVersion As Integer

    ''' <summary>The version of the agent's file I/O service; empty while unknown.</summary>
    Public ReadOnly Property FileSvcDLLVersion As String = ""

    ''' <summary>
    ''' Asks the agent for the details of ServerName. Without a file I/O connection the reply carries
    ''' the error of a computer that cannot be reached, and ServerVoidException says so.
    ''' </summary>
    Public Function GetServerInfo(ServerName As String, AgentReg1 As String, AgentReg2 As String, Privileges As MELRADEXEnums.TokenPrivileges,
                                  ByRef ServerVoidException As MELRADEXException) As ServerInfo
        Dim Info As New ServerInfo With {.ServerName = ServerName}
        If Not Me.FileIOConnected Then
            Info.ErrorCode = ERROR_BAD_NETPATH
            ServerVoidException = New MELRADEXException(cMELRADEX, Nothing, ERROR_BAD_NETPATH, $"{MELRADEXCommon.DecodeAPIError(ERROR_BAD_NETPATH)} {ServerName}",
                                                        MELRADEXCommon.EventSeverity.SysError, MELRADEXCommon.EventCategory.Exception, "")
        End If
        Return Info
    End Function

    ''' <summary>
    ''' A stored credential made ready for this agent. The agent reads the stored form while this
    ''' item holds no certificate of its own for it, so the value goes as it is.
    ''' </summary>
    Public Function ProcessValue(Value As String) As String
        Return Value
    End Function

    ''' <summary>
    ''' Hands Command to the status service of the computer's agent, at the first listen port of the
    ''' computer's agent configuration (its default port when it has none), and takes back the command
    ''' as the subscriber it names completed it. The service's answer, or the error that kept the
    ''' command from it, comes back in Command.ExData; Nothing when it was done.
    ''' </summary>
    Public Sub StatusSendCommand(ByRef Command As CommandRequest)
        Try
            If m_Set.m_Common.cMELRADEXLog.LogIsActive Then m_Set.m_Common.cMELRADEXLog.InsertMsg(String.Format("StatusSendCommand {0} {1} to {2}", Command.CommandType, Command.CommandText, DisplayName), True, True)
            Dim Sent As CommandRequest = Command
            Dim ExData As MELRADEXExceptionData = StatusCall(Function(c) c.SendCommand(Sent))
            Command = Sent
            Command.ExData = ExData
        Catch ex As Exception
            Command.ExData = New MELRADEXExceptionData(m_Set.m_Common, ex)
        End Try
    End Sub
End Class
