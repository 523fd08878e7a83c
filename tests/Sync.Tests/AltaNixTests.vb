''' <summary>
''' An echo contract with one operation, and a service for it built on AltaNix.MELRADEXServiceBase,
''' check how that base starts a WCF host from this computer's agent configuration. StartEcho writes
''' a configuration with a chosen listen port, then calls StartService. One test reaches the service
''' over net.tcp at that port, and the other checks that a second start on the same port throws and
''' also records the failure as the common object's current error. The class shares the
''' "AgentConfig" xUnit collection, so it never runs in parallel with other classes in that
''' collection, which also rewrite the configuration.
''' </summary>
<ServiceContract>
Public Interface IEcho
    <OperationContract> Function Echo(Text As String) As String
End Interface

''' <summary>An agent service of the tests.</summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class EchoService
    Inherits AltaNix.MELRADEXServiceBase
    Implements IEcho

    Public Sub New(Common As MELRADEXCommon)
        m_clsMELRADEX = Common
    End Sub

    Public Function Echo(Text As String) As String Implements IEcho.Echo
        Return "echo " & Text
    End Function
End Class

<Collection("AgentConfig")>
Public Class AltaNixTests
    ''' <summary>Writes this computer's configuration with a listen port on Port, and starts EchoService from it.</summary>
    Private Shared Function StartEcho(Common As MELRADEXCommon, Port As Integer) As ServiceHost
        ' The configuration naming this computer with Port must be written before StartService,
        ' because the test expects the host to listen on exactly that port.
        AddAgent(NewConfig(Common), MachineName.LocalMachine.ComputerName, Port)
        ServiceConfig.WriteXMLDatabase()
        Return New EchoService(Common).StartService(GetType(IEcho), "EchoService", New ValriRia(Common))
    End Function

    <Fact>
    Public Sub StartedServiceAnswersOnItsConfiguredPort()
        Dim Common = NewCommon()
        Dim Port = FreePort()
        Dim Host = StartEcho(Common, Port)
        Try
            ' The service's name carries the number of its encryption type.
            Dim Address = String.Format("net.tcp://localhost:{0}/EchoService{1}", Port, CInt(MFTEnums.EncryptionTypes.None))
            Dim Binding = ServiceConfig.CreateBinding(Common, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.None, 65536, False, 20)
            Using Factory As New ChannelFactory(Of IEcho)(Binding, Address)
                Assert.Equal("echo hello", Factory.CreateChannel().Echo("hello"))
            End Using
        Finally
            ' Abort in Finally frees the port even when an assertion fails, and it does not wait
            ' for open sessions the way Close would.
            Host.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub SecondStartOnATakenPortFailsAsTheCurrentError()
        Dim Common = NewCommon()
        Dim Port = FreePort()
        Dim Host = StartEcho(Common, Port)
        Try
            ' Host still listens here, so starting the same service name on the same port must
            ' fail; ThrowsAny accepts any exception type.
            Dim Failure = Assert.ThrowsAny(Of Exception)(Function() New EchoService(Common).StartService(GetType(IEcho), "EchoService", New ValriRia(Common)))
            ' The exception's message has to appear inside Common.MELRADEXErr_Description, so the
            ' failure is also left on the common object as its current error.
            Assert.Contains(Failure.Message, Common.MELRADEXErr_Description)
        Finally
            Host.Abort()
        End Try
    End Sub
End Class
