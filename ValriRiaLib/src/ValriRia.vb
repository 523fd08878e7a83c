Option Explicit On

''' <summary>The agent configuration as the agent services use it: their service configurations,
''' message sizes and bindings.</summary>
Public Class ValriRia
    Public Const ServiceName_UdpFileIOService As String = "UdpFileIOService"
    Public Const ServiceName_JrnlService As String = "MELRADEXFileJrnl"

    Private ReadOnly m_Common As MELRADEXCommon

    ''' <summary>Reads the agent configuration file for the program of clsMELRADEX.</summary>
    Public Sub New(clsMELRADEX As MELRADEXCommon)
        m_Common = clsMELRADEX
        ServiceConfig.InitServiceConfig1(clsMELRADEX)
    End Sub

    Public ReadOnly Property DefaultMaxBuffSize As Integer
        Get
            Return ServiceConfig.DefaultMaxBuffSize
        End Get
    End Property

    Public ReadOnly Property DefaultIOMaxBuffSize As Integer
        Get
            Return ServiceConfig.DefaultIOMaxBuffSize
        End Get
    End Property

    ''' <summary>The service configuration of MachineName. A computer without one gets one, and a
    ''' configuration without listen ports gets one of Binding, Encryption and PortNo, with Flags.</summary>
    ''' <param name="Program">Not used; every program of a computer shares its configuration.</param>
    ''' <param name="ConfigFlags">The options of a service configuration made here.</param>
    Public Function FindOrCreateServiceConfig(MachineName As String, Program As String, Flags As MFTEnums.AgentConfig_Flags,
                                              Binding As MFTEnums.BindingTypes, Encryption As MFTEnums.EncryptionTypes, PortNo As Integer,
                                              Optional ConfigFlags As MFTEnums.Server_ServiceConfigsFlags = MFTEnums.Server_ServiceConfigsFlags.None) As ServiceConfig
        Dim DB As DBAgentConfig = ServiceConfig.s_DB
        SyncLock DB
            Dim Row As DBAgentConfig.ServiceConfigsRow = ServiceConfig.FindRow(MachineName)
            If Row Is Nothing Then
                Row = DB.ServiceConfigs.NewServiceConfigsRow
                Row.ServiceConfigId = Guid.NewGuid
                Row.ComputerName = MachineName
                Row.AgentOptions = ConfigFlags
                DB.ServiceConfigs.AddServiceConfigsRow(Row)
            End If
            Dim RowId As Guid = Row.ServiceConfigId
            If Not DB.AgentConfigs.Any(Function(a) a.ServiceConfigId = RowId) Then
                Dim Port As DBAgentConfig.AgentConfigsRow = DB.AgentConfigs.NewAgentConfigsRow
                Port.AgentConfigId = Guid.NewGuid
                Port.ServiceConfigId = RowId
                Port.BindingType = Binding
                Port.EncryptionType = Encryption
                Port.PortNumber = PortNo
                Port.Flags = Flags
                DB.AgentConfigs.AddAgentConfigsRow(Port)
            End If
            Return New ServiceConfig(m_Common, Row)
        End SyncLock
    End Function

    ''' <summary>ServiceConfig.CreateBinding for this program.</summary>
    Public Function CreateBinding(BindingType As MFTEnums.BindingTypes, EncryptionType As MFTEnums.EncryptionTypes,
                                  MaxMessageSize As Integer, MaxQuotas As Boolean, TimeoutSeconds As Integer) As Binding
        Return ServiceConfig.CreateBinding(m_Common, BindingType, EncryptionType, MaxMessageSize, MaxQuotas, TimeoutSeconds)
    End Function

    ''' <summary>Readies the transport of a listening tcp binding for busy sockets: as many pending
    ''' connections and accepts as the service host's throttle lets instances run.</summary>
    Public Sub UpdateBinding(Binding As CustomBinding, BindingType As MFTEnums.BindingTypes)
        If BindingType <> MFTEnums.BindingTypes.tcp AndAlso BindingType <> MFTEnums.BindingTypes.New Then Exit Sub
        Dim Tcp As TcpTransportBindingElement = Binding.Elements.Find(Of TcpTransportBindingElement)()
        If Tcp Is Nothing Then Exit Sub
        Tcp.ListenBacklog = 1000
        Tcp.MaxPendingConnections = 1000
        Tcp.MaxPendingAccepts = 10
    End Sub
End Class
