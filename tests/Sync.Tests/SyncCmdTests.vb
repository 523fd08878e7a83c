''' <summary>The status service of the tests: it keeps each command it is handed.</summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class StatusServiceStandIn
    Implements ZendaTec.IMELRADEXStatus
    ''' <summary>
    ''' WCF calls may run at the same time under ConcurrencyMode.Multiple, so the queues are
    ''' concurrent.
    ''' </summary>
    Public ReadOnly Commands As New Concurrent.ConcurrentQueue(Of ZendaTec.CommandRequest)

    ''' <summary>The answers of subscribers to the commands handed them.</summary>
    Public ReadOnly Completions As New Concurrent.ConcurrentQueue(Of ZendaTec.CommandRequest)
    ''' <summary>The callback of the latest subscriber, which commands are handed to.</summary>
    Public Subscriber As ZendaTec.IMELRADEXStatusCallback

    ''' <summary>
    ''' The command is only recorded. Nothing is returned as the exception data, which means no
    ''' error.
    ''' </summary>
    Public Function SendCommand(ByRef Command As ZendaTec.CommandRequest) As MELRADEXExceptionData Implements ZendaTec.IMELRADEXStatus.SendCommand
        Commands.Enqueue(Command)
        Return Nothing
    End Function
    Public Function Subscribe(Request As ZendaTec.SubscribeRequest) As MELRADEXExceptionData Implements ZendaTec.IMELRADEXStatus.Subscribe
        ' Takes the callback channel of the calling duplex session. A later Subscribe replaces it.
        Subscriber = OperationContext.Current.GetCallbackChannel(Of ZendaTec.IMELRADEXStatusCallback)()
        Return Nothing
    End Function
    Public Function Publish(Info As ZendaTec.PublisherInfo) As MELRADEXExceptionData Implements ZendaTec.IMELRADEXStatus.Publish
        Return Nothing
    End Function
    Public Function SendCommandCompletion(Command As ZendaTec.CommandRequest) As MELRADEXExceptionData Implements ZendaTec.IMELRADEXStatus.SendCommandCompletion
        Completions.Enqueue(Command)
        Return Nothing
    End Function
    Public Function TraceRequest(Request As ZendaTec.RequestTrace) As MELRADEXExceptionData Implements ZendaTec.IMELRADEXStatus.TraceRequest
        Throw New NotImplementedException
    End Function
    Public Function MergeConfig(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData Implements ZendaTec.IMELRADEXStatus.MergeConfig
        Throw New NotImplementedException
    End Function
    Public Function GetConfiguration(Options As Integer) As String Implements ZendaTec.IMELRADEXStatus.GetConfiguration
        Throw New NotImplementedException
    End Function
    Public Function SendConfiguration(Config As String) As MELRADEXExceptionData Implements ZendaTec.IMELRADEXStatus.SendConfiguration
        Throw New NotImplementedException
    End Function
    Public Function GetCurrentUserSecurityGroups(ByRef Groups As String) As MELRADEXExceptionData Implements ZendaTec.IMELRADEXStatus.GetCurrentUserSecurityGroups
        Throw New NotImplementedException
    End Function
    Public Sub RestartService(AuthKey As String) Implements ZendaTec.IMELRADEXStatus.RestartService
        Throw New NotImplementedException
    End Sub
    Public Function GetServiceStatus() As ZendaTec.StatusServiceStatus Implements ZendaTec.IMELRADEXStatus.GetServiceStatus
        Throw New NotImplementedException
    End Function

    ''' <summary>Opens the stand-in as the status service of an agent listening on localhost at Port with Encryption.</summary>
    Public Function Open(Port As Integer, Encryption As MFTEnums.EncryptionTypes) As ServiceHost
        ' Hosting an existing instance through ServiceHost(Me) needs InstanceContextMode.Single,
        ' which the attribute sets.
        Dim Host As New ServiceHost(Me)
        ' The address is the port, the status service name, and the encryption type as an integer.
        ' Default is first resolved to ConnectionConfig.DefaultEncryptionType, so the path always
        ' ends in a concrete number.
        Host.AddServiceEndpoint(GetType(ZendaTec.IMELRADEXStatus), ServiceConfig.CreateBinding(Nothing, MFTEnums.BindingTypes.tcp, Encryption, 65536, True, 0),
                                $"net.tcp://localhost:{Port}/{ServiceConfig.ServiceName_StatusService}{CInt(If(Encryption = MFTEnums.EncryptionTypes.Default, ConnectionConfig.DefaultEncryptionType, Encryption))}")
        ' Open returns once the endpoint listens, so a program started after it can connect.
        Host.Open()
        Return Host
    End Function
End Class

''' <summary>SyncCmd run as the program, under Mono without a display, on a database of the SQL Server
''' stand-in; its console output and its trace (/T) are what it reports.</summary>
<Collection("AgentConfig")>
Public Class SyncCmdTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own database file and trace
    ''' folder.
    ''' </summary>
    Private ReadOnly Server As New SqlServerStandIn.StandInServer(NewFolder() & "sync.sqlite")
    Private ReadOnly DBSwitches As String
    Private ReadOnly Ado As New MELRADEXDBLib4.MELRADEXAdoNet(NewCommon())
    Private ReadOnly TraceFolder As String = NewFolder()

    Public Sub New()
        ' The schema script is loaded before the server starts taking connections.
        Server.LoadScript(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
        Dim SqlServer As String = "127.0.0.1," & Server.Start(0)
        ' SyncCmd gets the same server, the SyncTest database and the "sync" pair that Ado uses,
        ' so the program and the test see the same data.
        DBSwitches = "/I" & SqlServer & " /DSyncTest /$sync /#sync"
        Ado.SaveConnectionInfo(ServerName:=SqlServer, DBName:="SyncTest")
        Ado.Register1 = "sync" : Ado.Register2 = "sync"
        ' Every test starts with schedule 7, "Nightly", in status W.
        Store("Schedules", New Dictionary(Of String, Object) From {{"ScheduleId", 7}, {"ScheduleName", "Nightly"}, {"ScheduleType", CByte(2)}, {"Status", "W"}})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ado.CloseDB(True)
        Server.Stop()
    End Sub

    ''' <summary>Stores a row of Table as the program would: every column has a value, plain unless Values gives it.</summary>
    Private Sub Store(Table As String, Values As Dictionary(Of String, Object))
        ' The shared StoreRow helper writes the row through Ado.
        StoreRow(Ado, Table, Values)
    End Sub

    ''' <summary>Runs SyncCmd.exe with Args and its trace on; returns what it wrote to the console, then its trace.</summary>
    Private Function Run(Args As String) As String
        ' The test's own runtime executable is started with SyncCmd.exe as its first argument. /T
        ' and /P make the program write its trace into TraceFolder.
        Dim Info As New Diagnostics.ProcessStartInfo(Diagnostics.Process.GetCurrentProcess.MainModule.FileName,
                                                     $"""{IO.Path.Combine(AppContext.BaseDirectory, "SyncCmd.exe")}"" {Args} /T /P{TraceFolder}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' With DISPLAY removed, no window can open. MONO_IOMAP=all makes Mono accept backslashes
        ' and ignore case in paths.
        Info.EnvironmentVariables.Remove("DISPLAY")
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Program As Diagnostics.Process = Diagnostics.Process.Start(Info)
            ' The output is read to the end before WaitForExit, so a full pipe can't stall the
            ' child while the test waits.
            Dim Output As String = Program.StandardOutput.ReadToEnd
            Program.WaitForExit()
            ' Every file in TraceFolder is appended. A second Run in the same test therefore also
            ' returns the earlier run's trace.
            Return Output & String.Concat(IO.Directory.GetFiles(TraceFolder).Select(AddressOf IO.File.ReadAllText))
        End Using
    End Function

    <Fact>
    Public Sub HelpListsTheSwitchesAndEndsTheRun()
        Dim Output = Run("/?")
        ' Each help line is a switch, a tab, then its text.
        Assert.Contains("/XStartAll" & vbTab & "To request that all monitors start on the specified database.", Output)
        Assert.Contains("/Licenses" & vbTab & "Message 3374", Output)
        ' No command line is echoed, so /? ends the run before that point.
        Assert.DoesNotContain("Command Line:", Output)
    End Sub

    <Fact>
    Public Sub UnknownSwitchIsReportedAndNothingRuns()
        Dim Output = Run(DBSwitches & " /XStop /SNightly /Zq")
        ' The command line is echoed back exactly as given, unknown switch included.
        Assert.Contains("Command Line: " & DBSwitches & " /XStop /SNightly /Zq", Output)
        ' The message box of the switch errors can't be shown without a display, and that is reported.
        Assert.Contains("MsgBox: ", Output)
        ' Message 5036 is the stop refusal seen in the next test. Its absence shows /XStop was not
        ' carried out.
        Assert.DoesNotContain("Message 5036", Output)
    End Sub

    <Fact>
    Public Sub StartRequestReachesTheSchedulerAsLaunchScheduler()
        ' The localhost server row with a scheduler is where the start request has to be sent.
        Store("Servers", New Dictionary(Of String, Object) From {{"ServerId", 3}, {"ServerName", "localhost"}, {"HasScheduler", True}, {"SchedBusyProcessId", 1}})
        Dim DBGuid As Guid = Guid.NewGuid
        ' The GUID is stored in "B" form (with braces). The command must carry it back as the same
        ' Guid.
        Store("MELRADEX_Control", New Dictionary(Of String, Object) From {{"ItemName", "DatabaseGUID"}, {"StringValue", DBGuid.ToString("B")}})
        ' localhost has no agent configuration, so it is reached at the default port and security of a listen port.
        Dim StandIn As New StatusServiceStandIn
        Dim Host As ServiceHost = StandIn.Open(ServiceConfig.DefaultTCPPort, MFTEnums.EncryptionTypes.Default)
        Try
            ' Abort in Finally frees the port even if Run throws, and it doesn't wait on open
            ' sessions.
            Run(DBSwitches & " /XStart /SNightly")
        Finally
            Host.Abort()
        End Try
        ' Assert.Single fails unless exactly one command was handed over.
        Dim Command As ZendaTec.CommandRequest = Assert.Single(StandIn.Commands)
        Assert.Equal(ZendaTec.CommandRequest.CommandTypes.LaunchScheduler, Command.CommandType)
        ' CommandText begins with a space, the quoted schedule name, and the local computer name.
        Assert.StartsWith(" /S""Nightly"" /C""" & MachineName.LocalMachine.ComputerName & """", Command.CommandText)
        Assert.Equal(DBGuid, Command.DBGuid)
    End Sub

    <Fact>
    Public Sub StopOfAJobThatIsNotRunningIsRefused()
        ' Nightly is stored in status W, so it is not running.
        Dim Output = Run(DBSwitches & " /XStop /SNightly")
        Assert.Contains("Warning event 0: Message 5036Message 3364", Output)
        ' A stop of all jobs leaves the database to the rescan after it.
        Output = Run(DBSwitches & " /XStopAll /XRescan /SNightly")
        Assert.Contains("Schedule Nightly  was already marked to be re-scanned", Output)
    End Sub

    <Fact>
    Public Sub StoredLicenseIsRefusedWhenTheCountersAreCleared()
        ' Only LicenseId is given; Store fills every other column with a plain value.
        Store("Licenses", New Dictionary(Of String, Object) From {{"LicenseId", "SS-1234"}})
        ' Built on cMELRADEX but over the same Ado, so it reads this test's database.
        Dim SyncCommon As New SyncCommonLib.SyncCommon(cMELRADEX, True, New SyncDBLib.SyncDBAccess(cMELRADEX, Ado))
        Dim Shown As New IO.StringWriter, Console As IO.TextWriter = System.Console.Out
        ' DisplayActive writes to the console. Console.Out is swapped for a StringWriter and
        ' restored in Finally, so later output isn't captured.
        System.Console.SetOut(Shown)
        Try
            Call New SyncLicenseLib.SyncLicense(cMELRADEX, SyncCommon, Nothing, Nothing, Nothing).DisplayActive()
        Finally
            System.Console.SetOut(Console)
        End Try
        Assert.Contains("0 licenses in force", Shown.ToString)
        Assert.Contains("License SS-1234 refused", Shown.ToString)
    End Sub
End Class
