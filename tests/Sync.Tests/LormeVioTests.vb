''' <summary>
''' Exercises the agent status service on this computer from start to finish. Each test starts the
''' service through StartStatus, then talks to it through ComServiceSet clients built on the same
''' common object, or calls the status object directly. Publish and subscribe, command forwarding to
''' a subscribed scheduler and back, configuration merging and export, trace starting and
''' security-group lookup are each judged by their visible result. Every test holds the status
''' object in a Using block, so it is disposed before the next test. The AgentConfig collection
''' keeps these tests from running in parallel with the other tests that write the agent
''' configuration.
''' </summary>
<Collection("AgentConfig")>
Public Class LormeVioTests
    ''' <summary>Starts the status service of this computer from an agent configuration with a listen port on Port, a free port unless given.</summary>
    Friend Shared Function StartStatus(Common As MELRADEXCommon, Optional Port As Integer = 0) As LormeVio.MELRADEXStatus
        ' NewConfig gives the configuration the service is started with. The local computer's
        ' agent is added to it with the given port or, when Port is 0, with one from FreePort.
        Dim Config = NewConfig(Common)
        AddAgent(Config, MachineName.LocalMachine.ComputerName, If(Port = 0, FreePort(), Port))
        ' The configuration is written out before the status object is made and its service
        ' started, so the stored configuration already holds the agent.
        ServiceConfig.WriteXMLDatabase()
        Dim Status As New LormeVio.MELRADEXStatus(Common, Config)
        ' The service is started under the IMELRADEXStatus contract and the status service name.
        ' Callers own the returned object and dispose it with Using.
        Status.StartService(GetType(ZendaTec.IMELRADEXStatus), ServiceConfig.ServiceName_StatusService, Config)
        Return Status
    End Function

    <Fact>
    Public Sub SubscriberReceivesTheStatusAnotherClientPublishes()
        Dim Common = NewCommon()
        Using StartStatus(Common)
            ' Filled from the callback, so the test can wait for a package with a timeout instead
            ' of polling.
            Dim Received As New Concurrent.BlockingCollection(Of ZendaTec.StatusPackage)
            Dim Subscriber As New MELRADEXComServiceSetLib.ComServiceSet(Common)
            ' Each package of a callback batch is added to Received on its own.
            AddHandler Subscriber.StatusPackages, Sub(Packages, ComServiceId) Array.ForEach(Packages, AddressOf Received.Add)
            ' The subscriber connects before anything is published, so the subscription already
            ' exists when the status is sent.
            Assert.True(Subscriber.LocalServiceItem.StatusConnectToService())
            Dim Publisher As New MELRADEXComServiceSetLib.ComServiceSet(Common)
            ' StatusChange marks only the messages as changed. The package must still arrive
            ' carrying the publisher's JobId and the text Scanning.
            Publisher.LocalServiceItem.StatusPublish(New ZendaTec.PublisherInfo With {.JobId = Publisher.JobId, .Messages = "Scanning", .StatusChange = ZendaTec.PublisherInfo.StatusChangeFlags.Msgs})
            Dim Package As ZendaTec.StatusPackage = Nothing
            ' Waits up to 10000 milliseconds. A timeout fails the test rather than hanging it.
            Assert.True(Received.TryTake(Package, 10000))
            Assert.Equal(Publisher.JobId, Package.JobId)
            Assert.Equal("Scanning", Package.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub EndpointWithoutLicencesIsRefused()
        Using StartStatus(NewCommon())
            ' A common object for the ProductLicense program with an undefined product. Its
            ' license-check subscription must be refused with a MELRADEXException that names
            ' endpoint licenses.
            Dim Endpoint As New MELRADEXCommon("SyncTest", MELRADEXCommon.ProductIds.Undefined, "1.0.0", "1.0.0.0", False, MELRADEXCommon.MELRADEXProgramIds.ProductLicense)
            Dim Item = New MELRADEXComServiceSetLib.ComServiceSet(Endpoint).LocalServiceItem
            Dim Refused = Assert.Throws(Of MELRADEXException)(Sub() Item.StatusSubscribe(New ZendaTec.SubscribeRequest With {.DetailsNeeded = ZendaTec.SubscribeRequest.StatusDetailFlags.LicenseCheck}))
            Assert.Contains("Endpoint licenses were found", Refused.Message)
        End Using
    End Sub

    <Fact>
    Public Sub CommandReachesTheSchedulerAndItsAnswerComesBack()
        Dim Common = NewCommon()
        Using StartStatus(Common)
            Dim Scheduler As New MELRADEXComServiceSetLib.ComServiceSet(Common)
            ' Acts as the scheduler. It appends " started" to the command text and returns the
            ' command as a completion through the item whose id came with it.
            AddHandler Scheduler.StatusCommand, Sub(Received, ComServiceId)
                                                    Received.CommandText &= " started"
                                                    Scheduler.Item(ComServiceId).StatusSendCommandCompletion(Received)
                                                End Sub
            ' With a scheduler-status subscription in place, the command sent next is expected to
            ' reach the handler above.
            Scheduler.LocalServiceItem.StatusSubscribe(New ZendaTec.SubscribeRequest With {.DetailsNeeded = ZendaTec.SubscribeRequest.StatusDetailFlags.SchedulerStatus})
            Dim Command As New ZendaTec.CommandRequest With {.CommandType = ZendaTec.CommandRequest.CommandTypes.LaunchScheduler, .CommandText = "/S""Nightly"""}
            ' A separate client sends the command, and StatusSendCommand fills the same Command
            ' object from the answer. "/S""Nightly""" therefore comes back as "/S""Nightly""
            ' started", with ExData left Nothing.
            Call New MELRADEXComServiceSetLib.ComServiceSet(Common).LocalServiceItem.StatusSendCommand(Command)
            Assert.Null(Command.ExData)
            Assert.Equal("/S""Nightly"" started", Command.CommandText)
        End Using
    End Sub

    <Fact>
    Public Sub CommandWithoutSchedulerComesBackWithTheServicesError()
        Dim Common = NewCommon()
        Using StartStatus(Common)
            ' No set has subscribed for scheduler status, so the answer carries the service's
            ' error in ExData instead of throwing.
            Dim Command As New ZendaTec.CommandRequest With {.CommandType = ZendaTec.CommandRequest.CommandTypes.LaunchScheduler}
            Call New MELRADEXComServiceSetLib.ComServiceSet(Common).LocalServiceItem.StatusSendCommand(Command)
            Assert.Contains("No job or scheduler", Command.ExData.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationMergedFromAnotherComputerIsKept()
        Dim Common = NewCommon()
        Using StartStatus(Common)
            ' A configuration holding one service config row, for a computer named AGENT2.
            Dim Sent As New DBAgentConfig
            Dim Row = Sent.ServiceConfigs.NewServiceConfigsRow
            Row.ServiceConfigId = Guid.NewGuid : Row.ComputerName = "AGENT2"
            Sent.ServiceConfigs.AddServiceConfigsRow(Row)
            Dim Xml As New IO.StringWriter
            ' IgnoreSchema writes the rows alone, and this row-only XML is what StatusMergeConfig
            ' receives.
            Sent.WriteXml(Xml, XmlWriteMode.IgnoreSchema)
            Call New MELRADEXComServiceSetLib.ComServiceSet(Common).LocalServiceItem.StatusMergeConfig(Xml.ToString)
            ' The merged row must reach the configuration file on disk, not only the service's
            ' memory.
            Assert.Contains("AGENT2", IO.File.ReadAllText(ServiceConfig.ConfigFileName))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationHoldsThisComputersService()
        Using Status = StartStatus(NewCommon())
            ' The Everything export must name this computer, whose agent StartStatus added.
            Assert.Contains(MachineName.LocalMachine.ComputerName, Status.GetConfiguration(ZendaTec.GetConfigurationOptions.Everything))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionsToAnotherComputerShareTheCopyOfItsServiceConfig()
        Dim Common = NewCommon()
        Using Status = StartStatus(Common)
            Dim Config As New ValriRia(Common)
            ' Route is this computer's agent with port 0, and Dest is an agent on AGENT2. Both are
            ' added through a fresh ValriRia on the same common object.
            Dim Route = AddAgent(Config, MachineName.LocalMachine.ComputerName, 0), Dest = AddAgent(Config, "AGENT2", FreePort())
            Dim DB = CType(Route.Table.DataSet, DBAgentConfig)
            Route.Flags = Route.Flags Or DBAgentConfig.AgentConfigsRow.Flags_Columns.LocalServiceConfig
            ' Dest's service config is flagged as the primary service for its computer.
            DB.ServiceConfigs.First(Function(s) s.ServiceConfigId = Dest.ServiceConfigId).Flags = DBAgentConfig.ServiceConfigsRow.Flags_Columns.PrimaryServiceForComputer
            ' Two connections from Route to Dest refer to the same service config. The
            ' LocalConnection export must still hold AGENT2's service config once, as the single
            ' regex match checks.
            For i = 1 To 2
                DB.AgentConnections.Rows.Add(Guid.NewGuid, Guid.NewGuid, Route.ServiceConfigId, Dest.ServiceConfigId, Route.ServiceConfigId, Route.AgentConfigId, "")
            Next
            Dim Xml = Status.GetConfiguration(ZendaTec.GetConfigurationOptions.LocalConnection)
            Assert.Single(Text.RegularExpressions.Regex.Matches(Xml, "<ComputerName>AGENT2</ComputerName>"))
        End Using
    End Sub

    <Fact>
    Public Sub TraceRequestStartsTheServicesTraceInItsFolder()
        Dim Common = NewCommon()
        Using Status = StartStatus(Common)
            Dim Folder = NewFolder()
            ' A Nothing result means the trace request was accepted. The log must then be active
            ' and, once stopped, must have left files in Folder.
            Assert.Null(Status.TraceRequest(New ZendaTec.RequestTrace With {.RequestType = ZendaTec.RequestTrace.RequestTypes.LogTraceStartLine, .TraceFolder = Folder}))
            Assert.True(Common.cMELRADEXLog.LogIsActive)
            Common.cMELRADEXLog.LogStop()
            Assert.NotEmpty(IO.Directory.GetFiles(Folder))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationSentIsMergedIntoTheSharedFile()
        Dim Common = NewCommon()
        Using Status = StartStatus(Common)
            ' The shared file sits in the product-version shared data folder, which is created
            ' here in case it does not exist yet.
            Dim SharedFile = Common.SharedDataFolderForProductVersion & "MELRADEXComServiceAgent.config"
            IO.Directory.CreateDirectory(Common.SharedDataFolderForProductVersion)
            Dim Sent As New DBAgentConfig
            Dim Source = Sent.SourceDatabases.NewSourceDatabasesRow
            Source.DBGUID = Guid.NewGuid : Source.Description = "Sales"
            Sent.SourceDatabases.AddSourceDatabasesRow(Source)
            Dim Xml As New IO.StringWriter
            Sent.WriteXml(Xml, XmlWriteMode.IgnoreSchema)
            ' The first configuration sent finds no shared file and makes it.
            IO.File.Delete(SharedFile)
            ' Nothing means success. The newly made file must hold the Sales source database.
            Assert.Null(Status.SendConfiguration(Xml.ToString))
            Assert.Contains("Sales", IO.File.ReadAllText(SharedFile))
            ' An empty configuration is written over the shared file, so the second send must
            ' merge Sales back in rather than find it already there.
            Call New DBAgentConfig().WriteXml(SharedFile)
            Assert.Null(Status.SendConfiguration(Xml.ToString))
            Assert.Contains("Sales", IO.File.ReadAllText(SharedFile))
        End Using
    End Sub

    <Fact>
    Public Sub SecurityGroupsWithoutACallersIdentityAreAnError()
        Using Status = StartStatus(NewCommon())
            ' Starts non-empty to show that the call clears the value it hands back even when it
            ' fails.
            Dim Groups As String = "old"
            ' Called outside any service operation, so there is no caller identity to read groups
            ' from, and the error is returned rather than thrown.
            Assert.Contains("ServiceSecurityContext is nothing", Status.GetCurrentUserSecurityGroups(Groups).Message)
            Assert.Equal("", Groups)
        End Using
    End Sub
End Class
