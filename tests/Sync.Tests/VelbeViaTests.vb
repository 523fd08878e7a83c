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

    ''' <summary>Stops the router without Dispose, which would leave the program (and the other tests) without cMELRADEX.</summary>
    Private Class Router
        Inherits VelbeVia.WCFRouting
        Public Sub New(Common As MELRADEXCommon)
            MyBase.New(Common)
        End Sub
        Public Sub Abort()
            m_ServiceHost.Abort()
        End Sub
    End Class
End Class
