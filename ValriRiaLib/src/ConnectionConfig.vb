Option Explicit On

''' <summary>One listen port of an agent (an AgentConfigs row): its transport, address, security and flags.</summary>
Public Class ConnectionConfig
    ''' <summary>The WCF bindings that the router gives a listening endpoint, as values of the BindingType column.</summary>
    Public Enum BindingTypes
        NetTcp = MFTEnums.BindingTypes.tcp
        BasicHttp = MFTEnums.BindingTypes.HTTP
        WSHttp = MFTEnums.BindingTypes.HttpsS
        WSDualHttp = 6
        TempFileString = 7
    End Enum

    ''' <summary>The security that EncryptionTypes.Default stands for.</summary>
    Public Const DefaultEncryptionType As MFTEnums.EncryptionTypes = MFTEnums.EncryptionTypes.Windows
    ''' <summary>The security a new secured listen port is stored with.</summary>
    Public Const DefaultConfigEncryptionType As MFTEnums.EncryptionTypes = MFTEnums.EncryptionTypes.Default

    Private ReadOnly m_ServiceConfig As ServiceConfig
    Private ReadOnly m_AccessName As String
    Private ReadOnly m_PortNumber As Integer?

    ''' <param name="ServiceConfig">The configuration the port is used from.</param>
    ''' <param name="AccessName">Host name to use instead of the row's; Nothing for the row's.</param>
    ''' <param name="PortNumber">Port to use instead of the row's; Nothing for the row's.</param>
    Public Sub New(ServiceConfig As ServiceConfig, AccessName As String, PortNumber As Integer?, Row As DBAgentConfig.AgentConfigsRow)
        m_ServiceConfig = ServiceConfig
        m_AccessName = AccessName
        m_PortNumber = PortNumber
        AgentConfigsRow = Row
    End Sub

    Public ReadOnly Property AgentConfigsRow As DBAgentConfig.AgentConfigsRow

    ''' <summary>The routing rows that leave from this port, set by the router.</summary>
    Public Property AgentRoutingsRows As DataRow()

    Public ReadOnly Property Key As String
        Get
            Return AgentConfigsRow.AgentConfigId.ToString
        End Get
    End Property

    Public ReadOnly Property BindingType As MFTEnums.BindingTypes
        Get
            Return CType(AgentConfigsRow.BindingType, MFTEnums.BindingTypes)
        End Get
    End Property

    Public ReadOnly Property EncryptionType As MFTEnums.EncryptionTypes
        Get
            Return CType(AgentConfigsRow.EncryptionType, MFTEnums.EncryptionTypes)
        End Get
    End Property

    Public ReadOnly Property EncryptionTypeResolved As MFTEnums.EncryptionTypes
        Get
            Return If(EncryptionType = MFTEnums.EncryptionTypes.Default, DefaultEncryptionType, EncryptionType)
        End Get
    End Property

    Public Property Flags As MFTEnums.AgentConfig_Flags
        Get
            Return CType(AgentConfigsRow.Flags, MFTEnums.AgentConfig_Flags)
        End Get
        Set(value As MFTEnums.AgentConfig_Flags)
            AgentConfigsRow.Flags = value
        End Set
    End Property

    Public ReadOnly Property TimeoutSeconds As Integer
        Get
            Return AgentConfigsRow.TimeoutSeconds
        End Get
    End Property

    ''' <summary>The port number; port 0 stands for the binding's default port.</summary>
    Public ReadOnly Property PortResolved As Integer
        Get
            Dim Port As Integer = If(m_PortNumber, AgentConfigsRow.PortNumber)
            If Port <> 0 Then Return Port
            Select Case BindingType
                Case MFTEnums.BindingTypes.tcp, MFTEnums.BindingTypes.New
                    Return ServiceConfig.DefaultTCPPort
                Case MFTEnums.BindingTypes.HTTP
                    Return 80
                Case MFTEnums.BindingTypes.HttpsS
                    Return 443
            End Select
            Return Port
        End Get
    End Property

    ''' <summary>The port number as configured; 0 for the binding's default port (PortResolved).</summary>
    Public ReadOnly Property Port As Integer
        Get
            Return If(m_PortNumber, AgentConfigsRow.PortNumber)
        End Get
    End Property

    ''' <summary>The most bytes a millisecond the copies through the port may send; 0 for no limit.</summary>
    Public ReadOnly Property LimitBytesPerMS As Double
        Get
            Return AgentConfigsRow.LimitBytesPerMS
        End Get
    End Property

    ''' <summary>The share of the network the copies through the port may take.</summary>
    Public ReadOnly Property LimitPercentOfNet As Double
        Get
            Return AgentConfigsRow.LimitPercentOfNet
        End Get
    End Property

    ''' <summary>The host the port is reached by: the row's access name, else its agent's computer name.</summary>
    Public ReadOnly Property AccessName As String
        Get
            If Len(m_AccessName) > 0 Then Return m_AccessName
            If Len(AgentConfigsRow.ListenAccessName) > 0 Then Return AgentConfigsRow.ListenAccessName
            Dim Owner = CType(ServiceConfig.s_DB.ServiceConfigs.Rows.Find(AgentConfigsRow.ServiceConfigId), DBAgentConfig.ServiceConfigsRow)
            Return If(Owner Is Nothing, m_ServiceConfig.ComputerName, Owner.ComputerName)
        End Get
    End Property

    ''' <summary>Address of the port without a closing slash, such as net.tcp://host:port; a service's
    ''' address is this, a slash and its name.</summary>
    Public ReadOnly Property BaseUri As String
        Get
            Select Case BindingType
                Case MFTEnums.BindingTypes.namedpipe
                    Return "net.pipe://" & AccessName
                Case MFTEnums.BindingTypes.HTTP, BindingTypes.WSDualHttp
                    Return String.Format("http://{0}:{1}", AccessName, PortResolved)
                Case MFTEnums.BindingTypes.HttpsS
                    Return String.Format("https://{0}:{1}", AccessName, PortResolved)
                Case MFTEnums.BindingTypes.Udp
                    Return String.Format("soap.udp://{0}:{1}", AccessName, PortResolved)
            End Select
            Return String.Format("net.tcp://{0}:{1}", AccessName, PortResolved)
        End Get
    End Property

    ''' <summary>The short name of the port's transport, as traces and connection tests show it.</summary>
    Public ReadOnly Property BindingTypeShortName As String
        Get
            Return BindingType.ToString()
        End Get
    End Property

    ''' <summary>The base addresses the port listens on; each ends with a slash, for a service name to follow.</summary>
    Public Function BaseAddrList() As List(Of Uri)
        Return New List(Of Uri) From {New Uri(BaseUri & "/")}
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("AgentConfigId={0}, BindingType={1}, Address={2}, EncryptionType={3}, Flags={4}", Key, BindingType, BaseUri, EncryptionTypeResolved, Flags)
    End Function
End Class
