''' <summary>SyncCommonLib through SyncCommon over the SQL Server stand-in: alerts mailed to an SMTP
''' receiver on 127.0.0.1, busy marks of jobs and schedules, and the purge of old logs.</summary>
Public Class SyncCommonLibTests
    Implements IDisposable

    Private ReadOnly Server As SqlServerStandIn.StandInServer
    Private ReadOnly Common As MELRADEXCommon = NewCommon()
    Private ReadOnly Ado As New MELRADEXDBLib4.MELRADEXAdoNet(Common)
    Private ReadOnly Sync As SyncCommonLib.SyncCommon

    Public Sub New()
        Server = StartStandInDatabase(Ado)
        Sync = New SyncCommonLib.SyncCommon(Common, True, New SyncDBLib.SyncDBAccess(Common, Ado))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ado.CloseDB(True)
        Ado.Dispose()
        Server.Stop()
    End Sub

    ''' <summary>Runs SQL whose values are @p0, @p1, ...</summary>
    Private Sub Run(Sql As String, ParamArray Values() As Object)
        Ado.ExecuteCmd(Sql, CommandType.Text, 600, Values, Values.Select(Function(v, i) "@p" & i).ToArray, Nothing, False)
    End Sub

    Private Function Value(Sql As String) As Object
        Dim Result As Object = Nothing
        ' Passing Result with True has ExecuteCmd put the query's single value into Result. The
        ' tests read it as a count, a status, an id or a date.
        Ado.ExecuteCmd(Sql, CommandType.Text, 600, Nothing, Nothing, Result, True)
        Return Result
    End Function

    Private Function NewAlert(RelationId As Integer, Message As String) As SyncDBLib.DBTables.AlertsRow
        ' The row is created from the Alerts table but never added to it; WriteAlert gets it as it
        ' is.
        Dim Alert = Sync.cSyncDBAccess.Tables.Alerts.NewAlertsRow
        With Alert
            ' The alert type is RootOffline, the same type AddFilter gives its filters, so the
            ' filters apply to these alerts.
            .AlertType = CShort(MFTEnums.AlertFilter_FilterTypes.RootOffline) : .ScheduleId = 0 : .RelationId = RelationId
            .SourceRootId = 1 : .DestRootId = 2 : .NodeId = 0 : .FileName = "" : .DisplayPath = "\\server\share" : .Message = Message
            .EventTime = Date.UtcNow : .EventSeverity = 40 : .EventCategory = 0 : .IsResolved = False : .Flags = 0 : .LastError = 0
        End With
        Return Alert
    End Function

    ''' <summary>An SMTP profile on the receiver, and one alert definition that mails ops@example.test.</summary>
    Private Sub AddAlertDefinition(SmtpPort As Integer)
        ' @p4 is used twice, as both the sender address and the reply address.
        Run("INSERT INTO SmtpProfiles (SMTPProfileId, SmtpAddress, SmtpPort, SenderName, SenderAddress, ReplyAddress, Flags) VALUES (@p0, @p1, @p2, @p3, @p4, @p4, 0)",
            "P1", "127.0.0.1", SmtpPort, "Sync", "sync@example.test")
        Run("INSERT INTO AlertDefns (AlertDefnId, AlertName, AlertAddress, SMTPProfileId, Flags) VALUES (@p0, @p1, @p2, @p3, 0)", "D1", "Operators", "ops@example.test", "P1")
    End Sub

    Private Sub AddFilter(Id As String, RelationId As Integer, FilterValue As Integer, Flags As Integer)
        ' Each filter covers RootOffline alerts of one relation. The tests vary only FilterValue
        ' and Flags: (0, 0) lets an alert through, Flags 1 excludes it, and FilterValue 15 holds
        ' it back.
        Run("INSERT INTO AlertFilters (AlertFilterId, AlertDefnId, ScheduleId, RelationId, FilterType, FilterValue, Flags) VALUES (@p0, @p1, 0, @p2, @p3, @p4, @p5)",
            Id, "D1", RelationId, CShort(MFTEnums.AlertFilter_FilterTypes.RootOffline), CShort(FilterValue), Flags)
    End Sub

    ''' <summary>The SMTP commands the receiver got, with the base64 body decoded.</summary>
    Private Shared Function MailText(Smtp As RalriViaTests.SmtpReceiver) As String
        ' FindIndex gives -1 when there is no base64 part, so BodyStart 0 means there is no body
        ' to decode and the raw lines are returned.
        Dim Lines = Smtp.Lines.ToList, BodyStart = Lines.FindIndex(Function(l) l.StartsWith("Content-Transfer-Encoding: base64")) + 1
        If BodyStart = 0 Then Return String.Join(vbLf, Lines)
        ' Takes the lines after the header up to the lone "." that ends DATA, e.g. from index 21
        ' when the header is at 20. Joining them leaves blank lines out of the base64 text.
        Dim Body = String.Concat(Lines.Skip(BodyStart).TakeWhile(Function(l) l <> "."))
        Return String.Join(vbLf, Lines) & vbLf & Text.Encoding.UTF8.GetString(Convert.FromBase64String(Body))
    End Function

    <Fact>
    Public Sub AlertOfAJobIsMailedAndAFilterThatExcludesItStopsIt()
        Using Smtp As New RalriViaTests.SmtpReceiver
            AddAlertDefinition(Smtp.Port)
            AddFilter("F7", 7, 0, 0)
            AddFilter("F8", 8, 0, 1)
            ' Called after the filter rows are inserted and before any WriteAlert.
            Sync.cAlertMessage.LoadAlertFilters(New List(Of Integer))

            ' WriteAlert returns True when it stores the alert and False when a filter excludes
            ' it.
            Assert.True(Sync.cAlertMessage.WriteAlert(NewAlert(7, "Root is offline")))
            Assert.False(Sync.cAlertMessage.WriteAlert(NewAlert(8, "Excluded alert")))
            ' The dictionary maps relation ids to job names, which is how relation 7 appears as
            ' "Job Seven" in the mail.
            Sync.cAlertMessage.SendPendingAlerts(False, "Nightly", New Dictionary(Of Integer, String) From {{7, "Job Seven"}, {8, "Job Eight"}})

            Dim Mail = MailText(Smtp)
            Assert.Contains("RCPT TO:<ops@example.test>", Mail)
            Assert.Contains("Alert from job ""Job Seven""", Mail)
            Assert.Contains("Root is offline", Mail)
            Assert.DoesNotContain("Excluded alert", Mail)
            ' Only the relation 7 alert is in Alerts; the excluded alert was never stored.
            Assert.Equal(1, CInt(Value("SELECT COUNT(*) FROM Alerts")))
        End Using
    End Sub

    <Fact>
    Public Sub DelayedAlertWaitsForItsDelayOrTheEndOfTheSchedule()
        Using Smtp As New RalriViaTests.SmtpReceiver
            AddAlertDefinition(Smtp.Port)
            AddFilter("F7", 7, 15, 0)
            Sync.cAlertMessage.LoadAlertFilters(New List(Of Integer))
            Assert.True(Sync.cAlertMessage.WriteAlert(NewAlert(7, "Root is offline")))

            ' With False, the delay still holds, so the receiver gets no connection at all.
            Sync.cAlertMessage.SendPendingAlerts(False, "Nightly", New Dictionary(Of Integer, String))
            Assert.Empty(Smtp.Lines)
            ' With True, the pending alert is mailed even though its delay hasn't passed.
            Sync.cAlertMessage.SendPendingAlerts(True, "Nightly", New Dictionary(Of Integer, String))
            Assert.Contains("Root is offline", MailText(Smtp))
        End Using
    End Sub

    <Fact>
    Public Sub BusyMarkOfAJobRefusesASecondCallerUntilReleased()
        Run("INSERT INTO RelationRoots (RelationId, RelationName, BusyScheduleId, BusyProcessId, Flags) VALUES (7, N'Job Seven', 0, 0, 0)")
        ' The busy marks take lock FileStreams under LockFolder and hand them back through the
        ' ByRef argument.
        Sync.cSyncDBAccess.ControlValueSet("LockFolder", NewFolder())
        With Sync.cSyncDBAccess
            .DataAdapterInit(.Tables.RelationRoots, True)
            .DataAdapterFill(.Tables.RelationRoots)
        End With
        Dim Row = Sync.cSyncDBAccess.Tables.RelationRoots.FindByRelationId(7)
        Dim Busy As New SyncCommonLib.MELRADEXSyncBusy(Sync), First As IO.FileStream = Nothing, Second As IO.FileStream = Nothing

        ' Marks relation 7 busy for schedule 3 and process 1. First receives the open lock.
        Assert.True(Busy.JobMakeBusy(Row, 3, 1, Guid.NewGuid, First))
        Assert.Equal(3, CInt(Value("SELECT BusyScheduleId FROM RelationRoots WHERE RelationId = 7")))
        ' A separate instance asking for schedule 4 is refused while First is held, and Second
        ' stays Nothing.
        Assert.False(New SyncCommonLib.MELRADEXSyncBusy(Sync).JobMakeBusy(Row, 4, 1, Guid.NewGuid, Second))
        Assert.Null(Second)

        ' Release closes and clears First and sets BusyScheduleId back to 0. Only after that can
        ' the second caller succeed.
        Assert.True(Busy.JobMakeAvailable(Row, First))
        Assert.Null(First)
        Assert.Equal(0, CInt(Value("SELECT BusyScheduleId FROM RelationRoots WHERE RelationId = 7")))
        Assert.True(Busy.JobMakeBusy(Row, 4, 1, Guid.NewGuid, Second))
        ' Released so the lock file isn't left open when the test ends.
        Busy.JobMakeAvailable(Row, Second)
    End Sub

    Private Function LoadSchedule(Status As String) As SyncDBLib.DBTables.SchedulesRow
        ' @p1 gives NextExecution and Terminate the same 1900 date. RunTime 7200 matters to the
        ' rescheduling test: 7200 / 3600 = 2, the hour it expects.
        Run("INSERT INTO Schedules (ScheduleId, ScheduleName, ScheduleType, Status, Flags, RunTime, SchedInterval, Repeat, RepeatInterval, RepeatUntil, " &
            "Weekdays, Days, Weeks, Months, NextExecution, Terminate, BusyProcessId) VALUES (5, N'Nightly', 2, @p0, 0, 7200, 0, 0, 0, 0, N'', N'', N'', N'', @p1, @p1, 0)",
            Status, #1/1/1900#)
        Sync.cSyncDBAccess.ControlValueSet("LockFolder", NewFolder())
        With Sync.cSyncDBAccess
            .DataAdapterInit(.Tables.Schedules, True)
            .DataAdapterFill(.Tables.Schedules)
            ' The table is refilled, so the returned row reflects the status just inserted.
            Return .Tables.Schedules.FindByScheduleId(5)
        End With
    End Function

    <Fact>
    Public Sub ScheduleBusyFromHoldReturnsToHoldWhenItsStaleMarkIsReset()
        Dim Row = LoadSchedule("H")
        Dim Lock As IO.FileStream = Nothing
        ' Status goes from H to B.
        Assert.True(New SyncCommonLib.MELRADEXSyncBusy(Sync).ScheduleMakeBusy(Row, 1, Guid.NewGuid, Lock))
        Assert.Equal("B", CStr(Value("SELECT Status FROM Schedules WHERE ScheduleId = 5")))
        ' The lock is closed without making the schedule available, so B stays in the database
        ' with no lock behind it.
        Lock.Close()
        ' Another process writes the row while it is still busy: the reset reads it again and still resets it.
        Run("UPDATE Schedules SET BusyProcessId = 2 WHERE ScheduleId = 5")

        ' The reset puts the status back to H and clears Flags to 0.
        Assert.True(New SyncCommonLib.MELRADEXSyncBusy(Sync).ScheduleResetBusy(Row))
        Assert.Equal("H", CStr(Value("SELECT Status FROM Schedules WHERE ScheduleId = 5")))
        Assert.Equal(0, CInt(Value("SELECT Flags FROM Schedules WHERE ScheduleId = 5")))
    End Sub

    <Fact>
    Public Sub ScheduleMadeAvailableIsDoneAndRescheduledToItsNextRunTime()
        Dim Row = LoadSchedule("W")
        Dim Lock As IO.FileStream = Nothing
        Dim Busy As New SyncCommonLib.MELRADEXSyncBusy(Sync)
        Assert.True(Busy.ScheduleMakeBusy(Row, 1, Guid.NewGuid, Lock))
        ' Making it available also releases Lock.
        Assert.True(Busy.ScheduleMakeAvailable(Row, Lock))

        Dim NextRun As Date = CDate(Value("SELECT NextExecution FROM Schedules WHERE ScheduleId = 5"))
        Assert.Equal("D", CStr(Value("SELECT Status FROM Schedules WHERE ScheduleId = 5")))
        ' The next run falls at hour 2, within one day of now.
        Assert.Equal(2, NextRun.Hour)
        Assert.InRange(NextRun, Now, Now.AddDays(1))
    End Sub

    <Fact>
    Public Sub PurgeRemovesLogEntriesAndAlertsPastTheirRetention()
        Dim Old As Date = Date.UtcNow.AddDays(-30), Recent As Date = Date.UtcNow.AddDays(-1)
        ' Each tuple is ExecId, EventNum, EventTime and EventSeverity. The times come from UtcNow.
        For Each Entry In {(1, 1, Old, 40), (1, 2, Old, 20), (1, 3, Recent, 40), (0, 1, Old, 40)}
            Run("INSERT INTO JobLog (ExecId, EventNum, EventTime, EventSeverity, EventCategory) VALUES (@p0, @p1, @p2, @p3, 1)", Entry.Item1, Entry.Item2, Entry.Item3, CShort(Entry.Item4))
        Next
        ' Alert 1 is 30 days old and unresolved, alert 2 is resolved and five days old, and alert
        ' 3 is one day old and unresolved.
        For Each Alert In {(1, Old, False), (2, Recent.AddDays(-4), True), (3, Recent, False)}
            Run("INSERT INTO Alerts (AlertId, ScheduleId, RelationId, SourceRootId, DestRootId, EventTime, IsResolved) VALUES (@p0, 0, 0, 0, 0, @p1, @p2)", Alert.Item1, Alert.Item2, Alert.Item3)
        Next

        ' Wait blocks until the purge task ends, so the checks see its result.
        SyncCommonLib.PurgeLogs.StartPurgeTask(Sync.cSyncDBAccess).Wait()

        ' Every 30-day-old entry is gone, whatever its severity or ExecId, while the one-day-old
        ' 1/3 stays.
        Assert.Equal({"1/3"}, Table("SELECT ExecId, EventNum FROM JobLog").Rows.Cast(Of DataRow).Select(Function(R) $"{R(0)}/{R(1)}"))
        ' Alerts 1 and 2 are removed; only the recent unresolved alert 3 remains.
        Assert.Equal({3}, Table("SELECT AlertId FROM Alerts").Rows.Cast(Of DataRow).Select(Function(R) CInt(R(0))))
    End Sub

    Private Function Table(Sql As String) As DataTable
        Dim Result As New DataTable
        ' Fills a new table with the query's rows, with a timeout of 600.
        Ado.FillDataTable(Sql, Nothing, CommandType.Text, 600, Nothing, Nothing, False, Result)
        Return Result
    End Function
End Class
