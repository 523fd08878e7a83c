''' <summary>
''' The services of one computer's agent, as this program reaches them. Until the file I/O service of
''' the agent is connected, FileIOConnected is False and its requests are answered as failed.
''' </summary>
Public Class ComServiceItem
    Private Const ERROR_BAD_NETPATH As Integer = 53

    Friend Sub New(ComputerName As String)
        Me.MachineName = New MachineName(ComputerName)
    End Sub

    Public ReadOnly Property MachineName As MachineName

    Public ReadOnly Property ComServerNameUpper As String
        Get
            Return Me.MachineName.ComputerNameUpper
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
End Class
