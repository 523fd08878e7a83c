Option Explicit On

''' <summary>One agent's service configuration (options, trace folder, listen ports), and the machine's
''' agent configuration file (a DBAgentConfig in XML) that holds every agent's.</summary>
Public Class ServiceConfig
    Public Const DefaultTCPPort As Integer = 9032
    Public Const DefaultMaxBuffSize As Integer = 4 * 1024 * 1024
    Public Const DefaultIOMaxBuffSize As Integer = 16 * 1024 * 1024
    ''' <summary>The name an agent's status service is hosted under, before the number of its encryption.</summary>
    Public Const ServiceName_StatusService As String = "MELRADEXStatus"
    ''' <summary>The name an agent's file I/O service is hosted under, before the number of its encryption.</summary>
    Public Const ServiceName_FileIOService As String = "FileIOService"

    Friend Shared ReadOnly s_DB As New DBAgentConfig

    ''' <summary>Path of the agent configuration file; InitServiceConfig1 sets it when it is empty.</summary>
    Public Shared Property ConfigFileName As String = ""

    Private ReadOnly m_Common As MELRADEXCommon
    Private ReadOnly m_ServiceName As String = ""
    Private m_Row As DBAgentConfig.ServiceConfigsRow
    Private ReadOnly m_ListenPorts As New List(Of ConnectionConfig)

    ''' <summary>The configuration of this computer's service ServiceName; LoadConfiguration fills it.</summary>
    Public Sub New(clsMELRADEX As MELRADEXCommon, ServiceName As String)
        m_Common = clsMELRADEX
        m_ServiceName = ServiceName
    End Sub

    Friend Sub New(clsMELRADEX As MELRADEXCommon, Row As DBAgentConfig.ServiceConfigsRow)
        m_Common = clsMELRADEX
        Bind(Row)
    End Sub

    ''' <summary>Reads the agent configuration file, when there is one, in the shared data folder of
    ''' clsMELRADEX's product unless ConfigFileName names another.</summary>
    Public Shared Sub InitServiceConfig1(clsMELRADEX As MELRADEXCommon)
        If Len(ConfigFileName) = 0 Then ConfigFileName = clsMELRADEX.SharedDataFolderForProductVersion & "MELRADEXComServiceAgent.config"
        SyncLock s_DB
            s_DB.Clear()
            If IO.File.Exists(ConfigFileName) Then s_DB.ReadXml(ConfigFileName, XmlReadMode.IgnoreSchema)
            s_DB.AcceptChanges()
        End SyncLock
    End Sub

    ''' <summary>True in the local configuration utility.</summary>
    Public Shared Property ForLocalConfigUtility As Boolean

    ''' <summary>Reads the agent configuration file for the program of cMELRADEX when ReadConfigFile.</summary>
    ''' <param name="ForService">Not used; a service and a program read the same file.</param>
    Public Shared Sub InitServiceConfig2(ForService As Boolean, ReadConfigFile As Boolean)
        If ReadConfigFile Then InitServiceConfig1(MELRADEXMsgManager4.cMELRADEX)
    End Sub

    ''' <summary>The service configuration of every computer of the agent configuration.</summary>
    Public Shared Function ServiceConfigList() As List(Of ServiceConfig)
        SyncLock s_DB
            Return s_DB.ServiceConfigs.Select(Function(r) New ServiceConfig(MELRADEXMsgManager4.cMELRADEX, r)).ToList
        End SyncLock
    End Function

    ''' <summary>Writes the agent configuration to its file.</summary>
    Public Shared Sub WriteXMLDatabase()
        SyncLock s_DB
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ConfigFileName))
            s_DB.WriteXml(ConfigFileName)
            s_DB.AcceptChanges()
        End SyncLock
    End Sub

    ''' <summary>Reads the agent configuration file and takes this computer's service configuration from it.</summary>
    Public Sub LoadConfiguration()
        InitServiceConfig1(m_Common)
        Dim Row As DBAgentConfig.ServiceConfigsRow = FindRow(MachineName.LocalMachine.ComputerName)
        If Row IsNot Nothing Then Bind(Row)
        If m_Common.cMELRADEXLog.LogIsActive Then
            m_Common.cMELRADEXLog.InsertMsg(String.Format("{0}: {1} listen ports, {2} routings from {3}", m_ServiceName, m_ListenPorts.Count, s_DB.AgentRoutings.Rows.Count, ConfigFileName), True, True)
        End If
    End Sub

    ''' <summary>The service configuration row of ComputerName, or Nothing.</summary>
    Friend Shared Function FindRow(ComputerName As String) As DBAgentConfig.ServiceConfigsRow
        Return s_DB.ServiceConfigs.FirstOrDefault(Function(r) String.Equals(r.ComputerName, ComputerName, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Sub Bind(Row As DBAgentConfig.ServiceConfigsRow)
        m_Row = Row
        m_ListenPorts.Clear()
        For Each Port As DBAgentConfig.AgentConfigsRow In s_DB.AgentConfigs.Where(Function(a) a.ServiceConfigId = Row.ServiceConfigId)
            m_ListenPorts.Add(New ConnectionConfig(Me, Nothing, Nothing, Port))
        Next
    End Sub

    ''' <summary>The agent configuration of every computer.</summary>
    Public ReadOnly Property DBConfig As DBAgentConfig
        Get
            Return s_DB
        End Get
    End Property

    Public ReadOnly Property ListenPorts As List(Of ConnectionConfig)
        Get
            Return m_ListenPorts
        End Get
    End Property

    ''' <summary>ListenPorts: the ports the computer's services are reached at.</summary>
    Public ReadOnly Property DestinationConfigs As List(Of ConnectionConfig)
        Get
            Return m_ListenPorts
        End Get
    End Property

    Public ReadOnly Property ComputerName As String
        Get
            Return If(m_Row Is Nothing, MachineName.LocalMachine.ComputerName, m_Row.ComputerName)
        End Get
    End Property

    Public ReadOnly Property TracePath As String
        Get
            Return If(m_Row Is Nothing, "", m_Row.TracePath)
        End Get
    End Property

    Public ReadOnly Property ConfigFlags As MFTEnums.Server_ServiceConfigsFlags
        Get
            Return If(m_Row Is Nothing, 0, CType(m_Row.AgentOptions, MFTEnums.Server_ServiceConfigsFlags))
        End Get
    End Property

    ''' <summary>ConfigFlags, to be changed.</summary>
    Public Property Flags As MFTEnums.Server_ServiceConfigsFlags
        Get
            Return ConfigFlags
        End Get
        Set(value As MFTEnums.Server_ServiceConfigsFlags)
            m_Row.AgentOptions = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Flags"))
        End Set
    End Property

    Public ReadOnly Property HasScheduler As Boolean
        Get
            Return (ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.Scheduler) <> 0
        End Get
    End Property

    Public ReadOnly Property TraceDriver As Boolean
        Get
            Return (ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceDriver) <> 0
        End Get
    End Property

    Public ReadOnly Property TraceTrayApp As Boolean
        Get
            Return (ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceTrayApp) <> 0
        End Get
    End Property

    ''' <summary>Base addresses of the service host of ServiceName: in debug mode the http address
    ''' its metadata is published at, else none (each endpoint's address is absolute).</summary>
    Public Function BaseAddresses(ServiceName As String, DebugMode As Boolean) As Uri()
        If DebugMode Then Return {New Uri("http://localhost:8000/" & ServiceName)}
        Return {}
    End Function

    ''' <summary>The WCF binding of a transport and security, for messages up to MaxMessageSize bytes.</summary>
    ''' <param name="MaxQuotas">True lifts the reader quotas (string, array and depth limits) to their maximum.</param>
    ''' <param name="TimeoutSeconds">Open, close, send and receive timeout; 0 keeps the binding's own.</param>
    Public Shared Function CreateBinding(clsMELRADEX As MELRADEXCommon, BindingType As MFTEnums.BindingTypes, EncryptionType As MFTEnums.EncryptionTypes,
                                         MaxMessageSize As Integer, MaxQuotas As Boolean, TimeoutSeconds As Integer) As Binding
        If EncryptionType = MFTEnums.EncryptionTypes.Default Then EncryptionType = ConnectionConfig.DefaultEncryptionType
        Dim Windows As Boolean = EncryptionType = MFTEnums.EncryptionTypes.Windows
        Dim SSL As Boolean = EncryptionType = MFTEnums.EncryptionTypes.SSL
        Dim Quotas As Xml.XmlDictionaryReaderQuotas = If(MaxQuotas, Xml.XmlDictionaryReaderQuotas.Max, New Xml.XmlDictionaryReaderQuotas)
        Dim Result As Binding
        Select Case BindingType
            Case MFTEnums.BindingTypes.tcp, MFTEnums.BindingTypes.New
                Dim Tcp As New NetTcpBinding(If(Windows OrElse SSL, SecurityMode.Transport, SecurityMode.None))
                If SSL Then Tcp.Security.Transport.ClientCredentialType = TcpClientCredentialType.None
                Tcp.MaxReceivedMessageSize = MaxMessageSize
                Tcp.MaxBufferSize = MaxMessageSize
                Quotas.CopyTo(Tcp.ReaderQuotas)
                Result = Tcp
            Case MFTEnums.BindingTypes.namedpipe
                Dim Pipe As New NetNamedPipeBinding(If(Windows OrElse SSL, NetNamedPipeSecurityMode.Transport, NetNamedPipeSecurityMode.None))
                Pipe.MaxReceivedMessageSize = MaxMessageSize
                Pipe.MaxBufferSize = MaxMessageSize
                Quotas.CopyTo(Pipe.ReaderQuotas)
                Result = Pipe
            Case MFTEnums.BindingTypes.HTTP
                Dim Http As New BasicHttpBinding(If(SSL, BasicHttpSecurityMode.Transport, If(Windows, BasicHttpSecurityMode.TransportCredentialOnly, BasicHttpSecurityMode.None)))
                If Windows Then Http.Security.Transport.ClientCredentialType = HttpClientCredentialType.Windows
                Http.MaxReceivedMessageSize = MaxMessageSize
                Http.MaxBufferSize = MaxMessageSize
                Quotas.CopyTo(Http.ReaderQuotas)
                Result = Http
            Case MFTEnums.BindingTypes.HttpsS
                Dim Https As New WSHttpBinding(SecurityMode.Transport)
                Https.Security.Transport.ClientCredentialType = HttpClientCredentialType.None
                Https.MaxReceivedMessageSize = MaxMessageSize
                Quotas.CopyTo(Https.ReaderQuotas)
                Result = Https
            Case MFTEnums.BindingTypes.Udp
                Result = CreateUdpBinding(MaxMessageSize, Quotas)
            Case ConnectionConfig.BindingTypes.WSDualHttp
                Dim Dual As New WSDualHttpBinding(If(Windows OrElse SSL, WSDualHttpSecurityMode.Message, WSDualHttpSecurityMode.None))
                Dual.MaxReceivedMessageSize = MaxMessageSize
                Quotas.CopyTo(Dual.ReaderQuotas)
                Result = Dual
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(BindingType), BindingType, Nothing)
        End Select
        If TimeoutSeconds > 0 Then
            Result.OpenTimeout = TimeSpan.FromSeconds(TimeoutSeconds)
            Result.CloseTimeout = Result.OpenTimeout
            Result.SendTimeout = Result.OpenTimeout
            Result.ReceiveTimeout = Result.OpenTimeout
        End If
        If clsMELRADEX IsNot Nothing AndAlso clsMELRADEX.cMELRADEXLog.LogIsActive Then
            clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CreateBinding BindingType={0}, EncryptionType={1}, MaxMessageSize={2:n0}: {3}", BindingType, EncryptionType, MaxMessageSize, Result.GetType.Name), True, True)
        End If
        Return Result
    End Function

    ''' <summary>Kept apart so that a framework without UdpBinding still builds the other bindings.</summary>
    Private Shared Function CreateUdpBinding(MaxMessageSize As Integer, Quotas As Xml.XmlDictionaryReaderQuotas) As Binding
        Dim Udp As New UdpBinding
        Udp.MaxReceivedMessageSize = MaxMessageSize
        Quotas.CopyTo(Udp.ReaderQuotas)
        Return Udp
    End Function
End Class
