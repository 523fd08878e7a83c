''' <summary>Agent configuration files that the tests write; the classes that use them share one collection,
''' since the configuration is shared by the program.</summary>
Module AgentConfigFiles
    Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>The port of the agent's service PortOffset above the listen port Port: under Mono the file I/O service
    ''' listens at 1, the change journal service at 2; Windows shares the listen port.</summary>
    Function ServicePort(Port As Integer, PortOffset As Integer) As Integer
        Return If(Type.GetType("Mono.Runtime") Is Nothing, Port, Port + PortOffset)
    End Function

    ''' <summary>An empty agent configuration in a new file.</summary>
    Function NewConfig(Common As MELRADEXCommon) As ValriRia
        ServiceConfig.ConfigFileName = NewFolder() & "agent.config"
        Return New ValriRia(Common)
    End Function

    ''' <summary>Adds Computer's service configuration with one unsecured tcp listen port on localhost.</summary>
    Function AddAgent(Config As ValriRia, Computer As String, Port As Integer) As DBAgentConfig.AgentConfigsRow
        Dim Svc = Config.FindOrCreateServiceConfig(Computer, "", MFTEnums.AgentConfig_Flags.SQM_Server, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.None, Port)
        Dim Row = Svc.ListenPorts(0).AgentConfigsRow
        Row.ListenAccessName = "localhost"
        Return Row
    End Function
End Module

<Collection("AgentConfig")>
Public Class ValriRiaLibTests
    <Fact>
    Public Sub ServiceConfigReadsBackWhatItWrote()
        Dim Common = NewCommon()
        Dim Port = AddAgent(NewConfig(Common), MachineName.LocalMachine.ComputerName, 0)
        Dim DB = CType(Port.Table.DataSet, DBAgentConfig)
        DB.ServiceConfigs(0).TracePath = "/tmp/agenttrace"
        DB.ServiceConfigs(0).AgentOptions = MFTEnums.Server_ServiceConfigsFlags.TraceMELRADEXFileJrnl
        ServiceConfig.WriteXMLDatabase()
        DB.Clear()

        Dim Read As New ServiceConfig(Common, "Test")
        Read.LoadConfiguration()
        Assert.Equal("/tmp/agenttrace", Read.TracePath)
        Assert.Equal(MFTEnums.Server_ServiceConfigsFlags.TraceMELRADEXFileJrnl, Read.ConfigFlags)
        Dim Listen = Assert.Single(Read.ListenPorts)
        Assert.Equal(MFTEnums.BindingTypes.tcp, Listen.BindingType)
        Assert.Equal(MFTEnums.EncryptionTypes.None, Listen.EncryptionType)
        ' Port 0 stands for the default tcp port.
        Assert.Equal("net.tcp://localhost:" & ServiceConfig.DefaultTCPPort & "/", Listen.BaseAddrList()(0).ToString)
    End Sub

    <Fact>
    Public Sub FindOrCreateServiceConfigFindsTheComputerWhateverItsCase()
        Dim Config = NewConfig(NewCommon())
        AddAgent(Config, "AgentOne", 7001)
        Dim Found = Config.FindOrCreateServiceConfig("AGENTONE", "", MFTEnums.AgentConfig_Flags.SQM_Server, MFTEnums.BindingTypes.HTTP, MFTEnums.EncryptionTypes.Default, 0)
        ' The existing configuration and its port are kept; the arguments make none.
        Assert.Equal(1, Found.DBConfig.ServiceConfigs.Count)
        Assert.Equal(7001, Assert.Single(Found.ListenPorts).PortResolved)
    End Sub
End Class
