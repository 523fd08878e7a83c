''' <summary>
''' One run of the scheduler service, SyncScheduler.exe under mono-service, on a database of the SQL
''' Server stand-in with the status service of the tests on this computer's default port: its first
''' scan over six schedules, then three JobStart commands handed to it, and a sync endpoint's request for
''' its job definitions before and after its Servers flags allow it. The engine is not beside the
''' program during the scan; for the commands, a script in its place keeps the arguments it is given.
''' The Servers flags of the endpoint's computer are written by a server set loaded before the start,
''' as an engine holds one, onto the row the scheduler marks busy.
''' </summary>
Public Class SchedulerRun
    Implements IDisposable

    ''' <summary>
    ''' The whole run goes through this connection, including the tests' queries through Read;
    ''' Dispose closes it.
    ''' </summary>
    Public ReadOnly Ado As New MELRADEXDBLib4.MELRADEXAdoNet(NewCommon())
    Public ReadOnly StandIn As New StatusServiceStandIn
    Public ReadOnly Trace As String = ""
    Public ReadOnly EngineArgs As String = ""
    ''' <summary>
    ''' This is SchedBusyProcessId of server 1, read while the scheduler still runs and after
    ''' EngineSet's three flag writes.
    ''' </summary>
    Public ReadOnly BusyAfterEngineWrite As Integer
    Private ReadOnly Db As SqlServerStandIn.StandInServer
    ''' <summary>
    ''' The launch line in the trace names this path. During the scan no file is here, which gives
    ''' the FileNotFoundException the first test looks for; later a script is written in its place.
    ''' </summary>
    Private ReadOnly Engine As String = IO.Path.Combine(AppContext.BaseDirectory, "SyncFiles.exe")

    Public Sub New()
        Db = StartStandInDatabase(Ado)
        ' The same folder is stored as TraceFolder in MELRADEX_Control and passed as /P, and its
        ' files become Trace at the end.
        Dim Machine As String = MachineName.LocalMachineName, TraceFolder As String = NewFolder()
        ' The Security and Security2 values are made by the same library calls the program uses,
        ' not written out as literals.
        StoreRow(Ado, "Servers", New Dictionary(Of String, Object) From {{"ServerId", 1}, {"ServerName", Machine}, {"HasScheduler", True},
            {"Security", MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Machine, 3)}, {"Security2", QuaroTo.MELRADEXServerSet.Servers_Security2_Calc(1, 0, 0, #1/1/2020#, 0, 0, 0, 0, 0, 0, 0)}})
        ' Each tuple is an item name and its StringValue, so LockFolder gets a fresh empty folder
        ' of its own.
        For Each Value In {("LockFolder", NewFolder()), ("TraceFolder", TraceFolder)}
            StoreRow(Ado, "MELRADEX_Control", New Dictionary(Of String, Object) From {{"ItemName", Value.Item1}, {"StringValue", Value.Item2}})
        Next
        ' With this option, Recent (10 minutes late) is launched by the scan and Stale (2 hours
        ' late) is not, as MissedRunIsMadeOnlyWithinItsMaximumAge asserts.
        StoreRow(Ado, "MELRADEX_Control", New Dictionary(Of String, Object) From {{"ItemName", "RunMissedJobs"}, {"IntegerValue", CInt(SyncCommonLib.SyncCommon.JobMissedOptions.RunIfWithin)}})
        ' Daily schedules: due a minute ago, the same on hold, due 10 minutes ago, due 2 hours ago and due tomorrow.
        For Each Schedule In {(7, "Nightly", "W", -1), (8, "Held", "H", -1), (9, "Recent", "W", -10), (10, "Stale", "W", -120), (12, "A""B", "W", 1440)}
            ' Each tuple is (ScheduleId, ScheduleName, Status, minutes from Now to NextExecution).
            ' The VB literal "A""B" stores the name A"B, which is due tomorrow, so only the later
            ' JobStart command starts it.
            StoreRow(Ado, "Schedules", New Dictionary(Of String, Object) From {{"ScheduleId", Schedule.Item1}, {"ScheduleName", Schedule.Item2},
                {"Status", Schedule.Item3}, {"NextExecution", Now.AddMinutes(Schedule.Item4)}, {"SchedInterval", CByte(1)}, {"RunTime", 7200.0}, {"Terminate", #1/1/1900#}})
        Next
        ' A daily schedule due two minutes ago whose start has failed three times.
        StoreRow(Ado, "Schedules", New Dictionary(Of String, Object) From {{"ScheduleId", 13}, {"ScheduleName", "Retried"}, {"Status", "W"}, {"NextExecution", Now.AddMinutes(-2)},
            {"SchedInterval", CByte(1)}, {"RunTime", 7200.0}, {"Terminate", #1/1/1900#}, {"Flags", 4}, {"LastNumFilesScanned", 3}})
        ' An enabled endpoint schedule whose job has a client path on this computer.
        StoreRow(Ado, "Schedules", New Dictionary(Of String, Object) From {{"ScheduleId", 11}, {"ScheduleName", "Endpoint"}, {"Status", "R"}, {"ScheduleType", CByte(1)}, {"Flags", 16777216}, {"Terminate", #1/1/1900#}})
        ' StoreRow fills every column the tuple leaves out. Schedule 11's step 1 points at
        ' relation 5, whose root C:\Docs is on server 1, and these rows are what the
        ' RequestJobDefs answer carries.
        StoreRow(Ado, "DesktopFolders", New Dictionary(Of String, Object) From {{"DesktopFolderId", 0}})
        StoreRow(Ado, "RelationRoots", New Dictionary(Of String, Object) From {{"RelationId", 5}, {"RelationName", "Docs"}})
        StoreRow(Ado, "JobDefinitions", New Dictionary(Of String, Object) From {{"ScheduleId", 11}, {"JobStep", 1S}, {"RelationId", 5}})
        StoreRow(Ado, "RootPaths", New Dictionary(Of String, Object) From {{"RelationId", 5}, {"RootNumber", 1S}, {"RootPath", "C:\Docs"}, {"AgentId", 1}, {"ServerId", 1}, {"Flags", 268435456}})
        ' Only group dom/ops holds the JobStart permission, so the dom/guests request is expected
        ' to come back with an error message.
        StoreRow(Ado, "Security", New Dictionary(Of String, Object) From {{"SecurityId", 1}, {"GroupName", "dom/ops"}, {"Permissions", CInt(MELRADEXEnumLib.MELRADEXEnums.PermissionGrantedFlags.JobStart)}})
        ' Schedule 7 gets one unresolved alert (id 1) and one resolved alert (id 2), so the
        ' NotResolved query should return only alert 1.
        For Each Alert In {(1, False), (2, True)}
            StoreRow(Ado, "Alerts", New Dictionary(Of String, Object) From {{"AlertId", Alert.Item1}, {"ScheduleId", 7}, {"IsResolved", Alert.Item2}, {"EventTime", Now.AddHours(-1)}})
        Next

        Dim EngineSet As New QuaroTo.MELRADEXServerSet(cMELRADEX, New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX), Ado)
        EngineSet.InitializeFromDatabase()
        Dim Host As ServiceHost = StandIn.Open(ServiceConfig.DefaultTCPPort, MFTEnums.EncryptionTypes.Default)
        ' With --no-daemon the service stays in the started process, so its Id is what Finally
        ' kills. The lock file sits in a fresh folder. /$ and /# are given plainly as sync, and
        ' the launch line carries /$ encoded.
        Dim Info As New Diagnostics.ProcessStartInfo("mono-service", $"--no-daemon -l:{NewFolder()}scheduler.lock -d:{AppContext.BaseDirectory} SyncScheduler.exe /I{Ado.SQLServerName} /DSyncTest /$sync /#sync /T /P{TraceFolder} /W0") With {.UseShellExecute = False}
        ' MONO_IOMAP=all makes Mono resolve paths without regard to case or backslash separators.
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim Scheduler As Diagnostics.Process = Diagnostics.Process.Start(Info)
        Try
            ' The scan handles the schedules by their time; Nightly comes last.
            Until(Function() CInt(Read("SELECT LastNumFilesScanned FROM Schedules WHERE ScheduleId = 7")) = 1)
            ' The script is written only after the scan, so scan launches find no engine while
            ' JobStart launches run it. printf with "$*" appends all of a launch's arguments as
            ' one line to SyncFiles.exe.args.
            IO.File.WriteAllText(Engine, "#!/bin/sh" & vbLf & "printf '%s\n' ""$*"" >> ""$0.args""" & vbLf)
            ' File.WriteAllText does not set the execute bit, and WaitForExit makes sure the
            ' script can run before the first command is sent.
            Diagnostics.Process.Start("chmod", $"+x ""{Engine}""").WaitForExit()
            ' The command text as SyncCmd builds it, quotes inside a name doubled; one start at a time, as each SyncCmd sends one.
            For Each Request In {("dom/ops", "Nightly"), ("dom/guests", "Nightly"), ("dom/ops", "A""""B")}
                ' Each command waits for its own completion before the next is sent, so the starts
                ' never overlap.
                Dim Started As Integer = StandIn.Completions.Count + 1
                ' RequestorUserId is the same for all three requests; only RequestorGroups
                ' differs, and that decides whether the start is allowed.
                StandIn.Subscriber.CallbackCommand(New ZendaTec.CommandRequest With {.CommandType = ZendaTec.CommandRequest.CommandTypes.JobStart,
                    .CommandText = $" /S""{Request.Item2}"" /C""{Machine}"" /U""{Environment.UserDomainName}\{Environment.UserName}""", .RequestorGroups = Request.Item1, .RequestorMachine = Machine, .RequestorUserId = "dom\ops"})
                Until(Function() StandIn.Completions.Count = Started)
            Next
            StandIn.Subscriber.CallbackCommand(New ZendaTec.CommandRequest With {.CommandType = ZendaTec.CommandRequest.CommandTypes.JobAlertQuery, .ScheduleId = 7,
                .StatusAlertQuery = New ZendaTec.StatusAlertQuery With {.Flags = ZendaTec.SubscribeRequest.StatusAlertFlags.NotResolved}})
            ' The job activity a sync endpoint reports: its start message, then a line of its log.
            StandIn.Subscriber.CallbackCommand(New ZendaTec.CommandRequest With {.CommandType = ZendaTec.CommandRequest.CommandTypes.JobActivityQuery, .ScheduleId = 7,
                .RequestorMachine = Machine, .RequestorUserId = "dom\ops", .CommandText = "Starting SureSync Endpoint log OS= 6.2, Ver=8.1.2." & vbCrLf & "Copied a.txt"})
            ' Waiting for the two JobLog rows of the endpoint activity (its start message and its
            ' log line) ensures the version is stored before the RequestJobDefs loop.
            Until(Function() StandIn.Completions.Count = 4)
            Until(Function() CInt(Read("SELECT count(*) FROM JobLog WHERE ScheduleId = 7 AND UserId = 'dom\ops'")) = 2)
            ' The endpoint's request as it sends it, once the job activity has stored this computer's version: refused while this computer is no endpoint client, then answered.
            ' A computer the Servers table doesn't hold is refused as unknown.
            For Each Request In {(0, Machine), (3072, Machine), (3072, "NOSUCHPC")}
                ' Each tuple is (flags for this computer's row, requesting machine). The third
                ' request keeps the same flags but names a computer the Servers table doesn't
                ' hold.
                EngineSet.LocalServer.Flags = CType(Request.Item1, QuaroTo.MELRADEXServerItem.ServersFlags)
                ' EngineSet writes from the state it loaded before the scheduler started, and the
                ' read after the loop checks that the busy mark on the row is still nonzero.
                EngineSet.UpdateDatabase()
                Dim Answered As Integer = StandIn.Completions.Count + 1
                StandIn.Subscriber.CallbackCommand(New ZendaTec.CommandRequest With {.CommandType = ZendaTec.CommandRequest.CommandTypes.RequestJobDefs, .RequestorGroups = "", .RequestorMachine = Request.Item2})
                Until(Function() StandIn.Completions.Count = Answered)
            Next
            ' This must be read now; once the scheduler stops, the last test expects this column
            ' to be 0.
            BusyAfterEngineWrite = CInt(Read("SELECT SchedBusyProcessId FROM Servers WHERE ServerId = 1"))
            ' Two lines are expected, one for each allowed start (Nightly and A"B, both for
            ' dom/ops); the refused dom/guests start adds none.
            Until(Function() IO.File.Exists(Engine & ".args") AndAlso IO.File.ReadAllLines(Engine & ".args").Length = 2)
            EngineArgs = IO.File.ReadAllText(Engine & ".args")
        Finally
            ' kill sends SIGTERM, letting mono-service stop the scheduler its own way; Kill is
            ' used only if it hasn't exited within 60 s.
            Diagnostics.Process.Start("kill", Scheduler.Id.ToString).WaitForExit()
            If Not Scheduler.WaitForExit(60000) Then Scheduler.Kill()
            Host.Abort()
            ' File.Delete does not throw when the file is absent, so this cleanup also holds when
            ' the run failed before the script was written.
            IO.File.Delete(Engine)
            IO.File.Delete(Engine & ".args")
        End Try
        ' The trace is read only after the process has ended. Because GetFiles gives no set order,
        ' the tests search Trace rather than relying on positions.
        Trace = String.Concat(IO.Directory.GetFiles(TraceFolder).Select(AddressOf IO.File.ReadAllText))
    End Sub

    ''' <summary>
    ''' Polls every 250 ms for up to 60 s; the TimeoutException fails the constructor, and with it
    ''' every test of the fixture, after Finally has stopped the scheduler.
    ''' </summary>
    Private Shared Sub Until(Condition As Func(Of Boolean))
        Dim GiveUp As Date = Now.AddSeconds(60)
        Do Until Condition()
            If Now > GiveUp Then Throw New TimeoutException
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    ''' <summary>
    ''' Callers convert the result with CInt, CStr or CDate, so each query must yield a single
    ''' value.
    ''' </summary>
    Public Function Read(SQL As String) As Object
        Dim Result As Object = Nothing
        Ado.ExecuteCmd(SQL, CommandType.Text, 600, Nothing, Nothing, Result, True)
        Return Result
    End Function

    ''' <summary>
    ''' xUnit calls this once, after every test of the class has run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Ado.CloseDB(True)
        Db.Stop()
    End Sub
End Class

''' <summary>
''' Shares the AgentConfig collection with the status window tests, so xUnit runs them one after
''' another.
''' </summary>
<Collection("AgentConfig")>
Public Class SyncSchedulerLibTests
    Implements IClassFixture(Of SchedulerRun)

    ''' <summary>
    ''' One SchedulerRun is built for the class and shared; tests only read its results, so their
    ''' order doesn't matter.
    ''' </summary>
    Private ReadOnly Run As SchedulerRun

    Public Sub New(Run As SchedulerRun)
        Me.Run = Run
    End Sub

    ''' <summary>The launch of the engine for schedule Name in the trace; Login is the SQL login it hands on, encoded.</summary>
    Private Function Launch(Name As String) As Text.RegularExpressions.Match
        ' The expected launch line is escaped whole, then the Login group takes the /$ value up to
        ' its closing quote. The two spaces before /$ and the empty /H"" must match exactly.
        Return Text.RegularExpressions.Regex.Match(Run.Trace, Text.RegularExpressions.Regex.Escape(
            $"Starting Job Package: {IO.Path.Combine(AppContext.BaseDirectory, "SyncFiles.exe")} /Q /C""{MachineName.LocalMachineName}"" /S""{Name}"" " &
            $"/U""{Environment.UserDomainName}\{Environment.UserName}"" /I""{Run.Ado.SQLServerName}"" /H"""" /D""SyncTest""  /$""") & "(?<Login>[^""]+)"" ")
    End Function

    <Fact>
    Public Sub DueScheduleStartsTheEngineWithItsSwitchesAndRetriesWhenTheEngineIsMissing()
        ' Decoding with key 1 yields sync, the /$ value given to the scheduler, so the engine
        ' receives the login encoded.
        Assert.Equal("sync", MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(Launch("Nightly").Groups("Login").Value, 1))
        Assert.Contains("System.IO.FileNotFoundException", Run.Trace)
        Assert.Equal("W", CStr(Run.Read("SELECT Status FROM Schedules WHERE ScheduleId = 7")))
        ' Nightly, which had never failed, ends with LastNumFilesScanned 1 (awaited by the
        ' constructor) and Flags 4; Retried goes from 3 to 4.
        Assert.Equal(4, CInt(Run.Read("SELECT Flags FROM Schedules WHERE ScheduleId = 7")))
        Assert.InRange(CDate(Run.Read("SELECT NextExecution FROM Schedules WHERE ScheduleId = 7")), Now.AddMinutes(8), Now.AddMinutes(10))
        ' A start that fails again counts one more retry.
        Assert.Equal(4, CInt(Run.Read("SELECT LastNumFilesScanned FROM Schedules WHERE ScheduleId = 13")))
        Assert.InRange(CDate(Run.Read("SELECT NextExecution FROM Schedules WHERE ScheduleId = 13")), Now.AddMinutes(8), Now.AddMinutes(10))
    End Sub

    <Fact>
    Public Sub HeldScheduleIsNotStarted()
        ' Name=Held shows that the scan reached the held schedule, while the absence of a launch
        ' line shows it was not started.
        Assert.Contains("Name=Held", Run.Trace)
        Assert.False(Launch("Held").Success)
        Assert.Equal("H", CStr(Run.Read("SELECT Status FROM Schedules WHERE ScheduleId = 8")))
    End Sub

    <Fact>
    Public Sub MissedRunIsMadeOnlyWithinItsMaximumAge()
        Assert.True(Launch("Recent").Success)
        Assert.False(Launch("Stale").Success)
        ' Stale stays waiting, its NextExecution moves within the next day, and a single JobLog
        ' row records the missed run.
        Assert.Equal("W", CStr(Run.Read("SELECT Status FROM Schedules WHERE ScheduleId = 10")))
        Assert.InRange(CDate(Run.Read("SELECT NextExecution FROM Schedules WHERE ScheduleId = 10")), Now, Now.AddDays(1))
        ' The single quotes around Stale are doubled for SQL, and % matches the rest of the
        ' message.
        Assert.Equal(1, CInt(Run.Read("SELECT count(*) FROM JobLog WHERE EventDesc LIKE 'Schedule ''Stale'' missed its scheduled execution%'")))
    End Sub

    <Fact>
    Public Sub AlertQueryAnswersWithTheUnresolvedAlertsOfTheSchedule()
        ' Single also checks that exactly one alert query was answered.
        Dim Answer = Run.StandIn.Completions.Single(Function(c) c.CommandType = ZendaTec.CommandRequest.CommandTypes.JobAlertQuery)
        Assert.Equal(1, Assert.Single(Answer.StatusAlerts).AlertId)
    End Sub

    <Fact>
    Public Sub EndpointJobActivityIsLoggedAsANewRunAndItsVersionStored()
        Dim Start As Date = CDate(Run.Read("SELECT min(EventTime) FROM JobLog WHERE ScheduleId = 7 AND UserId = 'dom\ops'"))
        Assert.Equal(20, CInt(Run.Read($"SELECT EventSeverity FROM JobLog WHERE ScheduleId = 7 AND EventNum = 1 AND UserId = 'dom\ops'")))
        ' Both activity rows share one positive ExecId, so the activity counts as a single new
        ' run.
        Assert.Equal(1, CInt(Run.Read("SELECT count(DISTINCT ExecId) FROM JobLog WHERE ScheduleId = 7 AND UserId = 'dom\ops' AND ExecId > 0")))
        Assert.Equal("Copied a.txt", CStr(Run.Read("SELECT EventDesc FROM JobLog WHERE ScheduleId = 7 AND EventNum = 2 AND UserId = 'dom\ops'")))
        ' 8.1.2 comes from the Ver= part of the endpoint's start message.
        Assert.Equal("8.1.2", CStr(Run.Read("SELECT ServiceVersion FROM Servers WHERE ServerId = 1")))
    End Sub

    <Fact>
    Public Sub EndpointGetsTheJobDefinitionsOfItsEnabledScheduleOnlyWhenItsServersFlagsAllowIt()
        ' The answers are taken in the order the requests were sent: flags 0, flags 3072, then the
        ' unknown machine.
        Dim Answers = Run.StandIn.Completions.Where(Function(c) c.CommandType = ZendaTec.CommandRequest.CommandTypes.RequestJobDefs).ToArray
        Assert.Equal("Message 6460Message 6221", Answers(0).ExData.Message)
        Assert.Null(Answers(0).CommandText)
        Assert.Null(Answers(1).ExData)
        ' With EnforceConstraints off, XML that holds only some tables loads without constraint
        ' errors, and IgnoreSchema reads the data into the DBTables schema.
        Dim JobDefs As New SyncDBLib.DBTables With {.EnforceConstraints = False}
        JobDefs.ReadXml(New IO.StringReader(Answers(1).CommandText), XmlReadMode.IgnoreSchema)
        Assert.Equal("Endpoint", Assert.Single(JobDefs.Schedules).ScheduleName)
        Assert.Equal("C:\Docs", Assert.Single(JobDefs.RootPaths).RootPath)
        ' Answering also marks schedule 11 as busy with this computer.
        Assert.Equal(MachineName.LocalMachineName, CStr(Run.Read("SELECT BusyMachine FROM Schedules WHERE ScheduleId = 11")))
        Assert.Equal("Message 6219Message 6216", Answers(2).ExData.Message)
    End Sub

    <Fact>
    Public Sub JobStartStartsTheEngineWithTheRequestedSwitchesForARequestorWithTheRight()
        ' The quotes of the command text are gone by the time the script sees the arguments, and
        ' vbLf ties the match to the end of the line.
        Assert.Contains($"/SNightly /C{MachineName.LocalMachineName} /U{Environment.UserDomainName}\{Environment.UserName}" & vbLf, Run.EngineArgs)
        Dim Answers = Run.StandIn.Completions.Where(Function(c) c.CommandType = ZendaTec.CommandRequest.CommandTypes.JobStart).ToArray
        Assert.Null(Answers.Single(Function(c) c.RequestorGroups = "dom/ops" AndAlso c.ScheduleId = 7).ExData)
        ' The A"B request is found by its ScheduleId, 12.
        Assert.Null(Answers.Single(Function(c) c.ScheduleId = 12).ExData)
        Assert.Equal("Message 5503", Answers.Single(Function(c) c.RequestorGroups = "dom/guests").ExData.Message)
        Assert.Equal(MachineName.LocalMachineName, CStr(Run.Read("SELECT SchedulerUsed FROM Schedules WHERE ScheduleId = 7")))
        Assert.Equal(MachineName.LocalMachineName, CStr(Run.Read("SELECT SchedulerUsed FROM Schedules WHERE ScheduleId = 12")))
    End Sub

    <Fact>
    Public Sub ServersRowKeepsWhatTheSchedulerAndAnEngineEachWrote()
        Assert.NotEqual(0, Run.BusyAfterEngineWrite)
        Dim Reloaded As New QuaroTo.MELRADEXServerSet(cMELRADEX, New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX), Run.Ado)
        Reloaded.InitializeFromDatabase()
        ' The flags read here are the ones EngineSet wrote last, and SchedBusyProcessId is back to
        ' 0 once the scheduler has stopped.
        Assert.False(Reloaded.LocalServer.ServerVoid)
        Assert.True(Reloaded.LocalServer.IsSyncEndpointClientEnabled)
        Assert.Equal(0, Reloaded.LocalServer.SchedBusyProcessId)
    End Sub
End Class
