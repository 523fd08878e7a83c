<Collection("AgentConfig")>
Public Class VelbeViaTests
    ''' <summary>Mono's RoutingService takes only messages addressed to its endpoint itself (no prefix
    ''' addresses, no ClientViaBehavior), so the forwarding isn't reached here: the router is seen to listen
    ''' where its configuration says, and to refuse a message for which no route is configured.</summary>
    <Fact>
    Public Sub RouterListensOnItsConfiguredPortAndRefusesAnUnroutedMessage()
        Dim Common = NewCommon()
        Dim RouterPort = FreePort()
        Dim Config = NewConfig(Common)
        Dim Source = AddAgent(Config, MachineName.LocalMachine.ComputerName, RouterPort)
        Dim Target = AddAgent(Config, "AgentTwo", FreePort())
        CType(Source.Table.DataSet, DBAgentConfig).AgentRoutings.Rows.Add(Source.AgentConfigId, Target.AgentConfigId, Target.AgentConfigId, True)
        ServiceConfig.WriteXMLDatabase()

        Dim Binding = ServiceConfig.CreateBinding(Common, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.None, ServiceConfig.DefaultIOMaxBuffSize, True, 20)
        Dim Router As New Router(NewCommon())
        ' Mono's RoutingService leaves a completed TransactionScope on the calling thread, so the call runs on a thread of its own.
        Dim Fault As Exception = Nothing
        Dim Caller As New Threading.Thread(
            Sub()
                Using Factory As New ChannelFactory(Of IEcho)(Binding, String.Format("net.tcp://localhost:{0}/Router", RouterPort))
                    Try
                        Factory.CreateChannel().Echo("hello")
                    Catch ex As Exception
                        Fault = ex
                    End Try
                End Using
            End Sub)
        Try
            Caller.Start()
            Caller.Join()
        Finally
            Router.Abort()
        End Try
        Assert.IsType(Of FaultException)(Fault)
    End Sub

    <Fact>
    Public Sub EachTargetAndRelayedDestinationIsRoutedToItsOwnAddress()
        Dim Common = NewCommon()
        Dim Config = NewConfig(Common)
        Dim Source = AddAgent(Config, MachineName.LocalMachine.ComputerName, FreePort())
        ' Two agents on different hosts listen on the same port; the second relays for two more destinations.
        Dim TargetPort = FreePort()
        Dim Two = AddAgent(Config, "AgentTwo", TargetPort), Three = AddAgent(Config, "AgentThree", TargetPort)
        Two.ListenAccessName = "hosttwo" : Three.ListenAccessName = "hostthree"
        Dim Four = AddAgent(Config, "AgentFour", FreePort()), Five = AddAgent(Config, "AgentFive", FreePort())
        Dim Routings = CType(Source.Table.DataSet, DBAgentConfig).AgentRoutings
        Routings.Rows.Add(Source.AgentConfigId, Two.AgentConfigId, Two.AgentConfigId, True)
        Routings.Rows.Add(Source.AgentConfigId, Three.AgentConfigId, Three.AgentConfigId, True)
        Routings.Rows.Add(Source.AgentConfigId, Four.AgentConfigId, Three.AgentConfigId, True)
        Routings.Rows.Add(Source.AgentConfigId, Five.AgentConfigId, Three.AgentConfigId, True)
        ServiceConfig.WriteXMLDatabase()
        Dim TwoId = Two.AgentConfigId, ThreeId = Three.AgentConfigId, FiveId = Five.AgentConfigId

        Dim Router As New Router(NewCommon())
        Try
            Dim Routes = Router.Routes()
            Assert.Equal("hosttwo", Routes("/" & TwoId.ToString & "/MELRADEXStatus").Host)
            Assert.Equal("hostthree", Routes("/" & ThreeId.ToString & "/MELRADEXStatus").Host)
            Assert.Equal(String.Format("net.tcp://hostthree:{0}/Router/{1}", TargetPort, FiveId), Routes("/" & FiveId.ToString).ToString)
        Finally
            Router.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub ADestinationWithADirectPrimaryAndARelayedBackupPathHasOneRouteTryingThemInThatOrder()
        Dim Common = NewCommon()
        Dim Config = NewConfig(Common)
        Dim Source = AddAgent(Config, MachineName.LocalMachine.ComputerName, FreePort())
        Dim Two = AddAgent(Config, "AgentTwo", FreePort()), Three = AddAgent(Config, "AgentThree", FreePort())
        Two.ListenAccessName = "hosttwo" : Three.ListenAccessName = "hostthree"
        Dim Routings = CType(Source.Table.DataSet, DBAgentConfig).AgentRoutings
        Routings.Rows.Add(Source.AgentConfigId, Two.AgentConfigId, Two.AgentConfigId, True)
        Routings.Rows.Add(Source.AgentConfigId, Two.AgentConfigId, Three.AgentConfigId, False)
        ServiceConfig.WriteXMLDatabase()
        Dim Direct = String.Format("net.tcp://hosttwo:{0}/MELRADEXStatus", Two.PortNumber), Relay = String.Format("net.tcp://hostthree:{0}/Router/{1}", Three.PortNumber, Two.AgentConfigId)
        Dim TwoId = Two.AgentConfigId

        Dim Router As New Router(NewCommon())
        Try
            Dim Matched = Router.Matches("/" & TwoId.ToString & "/MELRADEXStatus")
            Assert.Equal({Direct, Relay},
                         Assert.Single(Matched).Select(Function(e) e.Address.Uri.ToString))
        Finally
            Router.Abort()
        End Try
    End Sub

    ''' <summary>Stops the router without Dispose, which would leave the program (and the other tests) without cMELRADEX.</summary>
    Private Class Router
        Inherits VelbeVia.WCFRouting
        Public Sub New(Common As MELRADEXCommon)
            MyBase.New(Common)
        End Sub
        Public Sub Abort()
            m_ServiceHost.Abort()
        End Sub

        ''' <summary>The address of the first endpoint of each filter of the routing table given to the host, by the filter's address after "/Router".</summary>
        Public Function Routes() As Dictionary(Of String, Uri)
            Return Table().ToDictionary(Function(e) CType(e.Key, Dispatcher.PrefixEndpointAddressMessageFilter).Address.Uri.AbsolutePath.Replace("/Router", ""), Function(e) e.Value.First.Address.Uri)
        End Function

        ''' <summary>The endpoint lists of the filters that a message to the router's address followed by the path matches.</summary>
        Public Function Matches(Path As String) As List(Of IEnumerable(Of Description.ServiceEndpoint))
            Dim Found As New List(Of IEnumerable(Of Description.ServiceEndpoint))
            Dim Request = Channels.Message.CreateMessage(Channels.MessageVersion.Default, "Echo")
            Request.Headers.To = New Uri(m_ServiceHost.Description.Endpoints(0).Address.Uri.ToString & Path)
            Table().GetMatchingValues(Request, Found)
            Return Found
        End Function

        Private Function Table() As Dispatcher.MessageFilterTable(Of IEnumerable(Of Description.ServiceEndpoint))
            Dim Behavior As Object = m_ServiceHost.Description.Behaviors.First(Function(b) b.GetType.Name = "RoutingBehavior")
            Dim Config As Object = Behavior.GetType.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).First(Function(f) f.FieldType.Name = "RoutingConfiguration").GetValue(Behavior)
            Return Config.FilterTable
        End Function
    End Class
End Class
