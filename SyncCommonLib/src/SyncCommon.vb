''' <summary>Common services of a sync program over one database: the job log, alerts, lock-file
''' paths, the database GUID, rescheduling and the SQL text of the stored queries.</summary>
Partial Public Class SyncCommon
    Implements IDisposable

    Private Const ModuleName As String = "SyncCommon"
    Private ReadOnly m_ShowMessages As Boolean
    Private m_DatabaseGUID As String = ""
    Private m_LockPathBase As String = ""
    Private m_EventNum As Integer

    ''' <summary>Status of the current run; the engine raises it as the run goes on. The values are
    ''' ordered: running states, then completion, then stops and cancels, then errors, then aborts,
    ''' so that a comparison such as SyncStatus &gt;= Canceling tests for that state or a later one.</summary>
    Public Enum SyncStsTypes
        syncAttemptCheating = 100
        None = 0
        NotSet = None
        NotSpecified = None
        Undefined = None
        Initializing = 1
        SyncRunning
        eRunning = SyncRunning
        Executing
        Processing
        Monitoring
        Watch
        SchedStarted
        SchedIdle
        SchedWaiting
        StatusIdle
        StatusPause
        CheckServices
        Backup
        Info
        jsWarn
        Complete = 20
        Completed = Complete
        CloseComplete
        WaitForCompletion
        SyncStoppingWaitForCompletion
        WaitForServiceStart = 30
        Stopping
        StopReceived
        StopNotAtCheckpoint
        SyncStoppingJob
        CancelioRequested
        Canceling
        StatusCanceling = Canceling
        Cancel
        ssCancel = Cancel
        CancelioSoft
        PartialSync
        Intact
        eJobDone
        CanceledByOperator
        CanceledByScheduleExpiration
        CancelJob
        JobCanceled
        Canceled
        StatusCanceled = Canceled
        SyncCanceled
        CancelioHard
        CancelAll
        [Error] = 60
        StatusError = [Error]
        Errors = [Error]
        ssError1 = [Error]
        SyncStsType_Error = [Error]
        ErrorComplete
        jsCrit
        Failed
        JobFailed
        eFailDone
        SyncStoppingError
        REQUIREMENT_FAILED
        SyncMissDepedency
        NotInitial_Error
        SyncErrSevereFailure
        NoJobSet
        Aborting = 80
        stAbortJob
        AbortingRttf
        StatusAborted
    End Enum

    ''' <summary>The stored queries that the database utility creates from <see cref="GetSQL"/>.</summary>
    Public Enum SureSyncSQL
        DelJobLogByExecId = 1
        DelJobLog = 2
        DelJobLogStartLines = 3
        DelObsoleteJobStatistics_46 = 46
        DelJobLogAndUnsched_47 = 47
        DelJobLogForFilter_48 = 48
        SchedulesNext_50 = 50
        JobLogSummary_53 = 53
    End Enum

    Public ReadOnly Property cSyncDBAccess As SyncDBLib.SyncDBAccess
    Public Property cAlertMessage As AlertMessage
    Public Property SyncStatus As SyncStsTypes
    ''' <summary>Schedule of the current run; 0 when none.</summary>
    Public Property ScheduleId As Integer
    ''' <summary>Execution id of the current run; it keys the job log entries.</summary>
    Public Property ExecId As Integer
    Public Property SchedLastStarted As Date
    ''' <summary>The local agent's service item (ComServiceItem), which takes status commands; Nothing when not connected.</summary>
    Public Property LocalAgent As Object
    Public Property LocalSchedulerIsActive As Boolean
    ''' <summary>The agent that logs the events of an OEM server (a ComServiceItem); Nothing when there is none.</summary>
    Public Property ServerLogAgent As Object
    ''' <summary>The highest error level the run's scripts returned; the end script runs only up to the schedule's limit.</summary>
    Public Property MaxScriptErrorLevel As Integer
    ''' <summary>The job log level of the run (control value JobLogLevel, or the schedule's LoggingLevel).</summary>
    Public Property LogEventFilter As Integer
    ''' <summary>The warnings and the severe errors counted in the run.</summary>
    Public Property WarnErrors As Integer
    Public Property SevereErrors As Integer

    ''' <summary>Raised after LogEvent has logged an event.</summary>
    Public Event EventLogged(EventSeverity As DorleTra.MELRADEXCommon.EventSeverity, EventCategory As DorleTra.MELRADEXCommon.EventCategory, CallingProgram As String)
    ''' <summary>Raised after LogEvent has logged a system failure, which fails the job.</summary>
    Public Event JobFailed(Sender As SyncCommon, Severity As DorleTra.MELRADEXCommon.EventSeverity)
    ''' <summary>The lowest severity written to the application event log (the control value NTLogLevel).</summary>
    Public Property NTLogLevel As Integer
    ''' <summary>Held while control numbers and queue rows are changed as one step.</summary>
    Public ReadOnly Property LockTables As New Threading.Mutex(False)

    ''' <param name="ShowMessages">True to tell the user of the errors given to DebugNotify; False only records them.</param>
    Public Sub New(clsMELRADEX As DorleTra.MELRADEXCommon, ShowMessages As Boolean, clsSyncDBAccess As SyncDBLib.SyncDBAccess)
        cMELRADEX = clsMELRADEX
        m_ShowMessages = ShowMessages
        cSyncDBAccess = clsSyncDBAccess
        cAlertMessage = New AlertMessage(Me)
    End Sub

    Public ReadOnly Property cADONet As MELRADEXDBLib4.MELRADEXAdoNet
        Get
            Return cSyncDBAccess.cADONet
        End Get
    End Property

    ''' <summary>Records an exception as the current error and, when this object shows messages, tells the user.</summary>
    Public Sub DebugNotify(ex As Exception, Optional Desc As String = "", Optional Style As MsgBoxStyle = MsgBoxStyle.Critical)
        MELRADEX_AssertErrAttach(ex, Desc, "")
        If m_ShowMessages Then cMELRADEX.MELRADEX_DebugNotify(Desc, Style, True)
    End Sub

    ''' <summary>Records an error as DebugNotify does, with the message, agent and file it is about;
    ''' CallErrAttach False leaves the current error as it is.</summary>
    Public Sub DebugNotify(OptMsg As String, Style As MsgBoxStyle, CallErrAttach As Boolean, AgentName As String, FileName As String, Optional ex As Exception = Nothing)
        If CallErrAttach Then MELRADEX_AssertErrAttach(ex, OptMsg, If(Len(AgentName) > 0 OrElse Len(FileName) > 0, "[" & AgentName & "]" & FileName, ""))
        If m_ShowMessages Then cMELRADEX.MELRADEX_DebugNotify(OptMsg, Style, True)
    End Sub

    ''' <summary>The GUID that names this database, from the control value DatabaseGUID; a database
    ''' without one is given a new one.</summary>
    ''' <param name="Refresh">True to read it again from the database.</param>
    Public Function GetDatabaseGUID(Optional Refresh As Boolean = False) As String
        If Refresh OrElse Len(m_DatabaseGUID) = 0 Then
            m_DatabaseGUID = cSyncDBAccess.ControlValueGet("DatabaseGUID", "")
            If Len(m_DatabaseGUID) = 0 Then
                m_DatabaseGUID = Guid.NewGuid.ToString("B").ToUpperInvariant
                cSyncDBAccess.ControlValueSet("DatabaseGUID", m_DatabaseGUID)
            End If
        End If
        Return m_DatabaseGUID
    End Function

    ''' <summary>Folder and file-name start of this database's lock files: the control value
    ''' LockFolder (by default the product's shared data folder) and the database name.</summary>
    ''' <param name="Refresh">True to read the lock folder again from the database.</param>
    Public Function LockPathBasePath(Refresh As Boolean) As String
        If Refresh OrElse Len(m_LockPathBase) = 0 Then
            Dim Folder As String = cSyncDBAccess.ControlValueGet("LockFolder", cMELRADEX.SharedDataFolderForProductVersion)
            Dim DBName As String = If(cADONet.IsSqlServer, cADONet.SQLDBName, IO.Path.GetFileNameWithoutExtension(cADONet.JetPath))
            m_LockPathBase = cMELRADEX.MELRADEX_BackslashAtEnd(Folder) & DBName
        End If
        Return m_LockPathBase
    End Function

    ''' <summary>Writes an event to the job log of the current run and, for an alert type other than
    ''' 0, an alert through <see cref="cAlertMessage"/>. A call without a message logs nothing.</summary>
    ''' <param name="EventTime">Time of the event; 1/1/1900 or earlier means now.</param>
    ''' <param name="NameSpace">The file or folder the event is about.</param>
    ''' <param name="ComService">The agent the event is about.</param>
    ''' <param name="JobId">The relation of the event; -1 for none.</param>
    ''' <param name="SkipJobLog">True to leave the job log out (the trace and the alert still get it).</param>
    ''' <param name="PathNum">The root of the event (the alert's destination root).</param>
    ''' <param name="PathName">The path of the event as shown.</param>
    Public Sub LogEvent(Optional EventSeverity As DorleTra.MELRADEXCommon.EventSeverity = 0, Optional EventCategory As DorleTra.MELRADEXCommon.EventCategory = 0, Optional Message As String = "",
                        Optional EventTime As Date = #1/1/1900#, Optional [NameSpace] As String = "", Optional IsFolder As Boolean = False,
                        Optional ComService As String = "", Optional IsDestination As Boolean = False, Optional Bytes As Long = 0,
                        Optional Seconds As Double = 0, Optional JobId As Integer = -1, Optional SkipJobLog As Boolean = False,
                        Optional AlwaysLog As Boolean = True, Optional SourceRootId As Integer = -1, Optional PathNum As Integer = -1,
                        Optional NodeId As Integer = 0, Optional PathName As String = "",
                        Optional AlertFilterId As MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes = 0)
        If Len(Message) = 0 Then Return
        Dim iLogIndent As Integer = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LogEvent", -2)
        Try
            If EventTime <= #1/1/1900# Then EventTime = Date.UtcNow
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Severity={0}, Category={1}, RelationId={2}, FileName={3}", EventSeverity, EventCategory, JobId, [NameSpace]) & vbCrLf & Message, True, True)
            If Not SkipJobLog Then
                Dim Desc2 As String = If(Len(Message) > 255, Message.Substring(255), "")
                If Len(Desc2) > 255 Then Desc2 = Desc2.Substring(0, 255)
                Dim Names = New String() {"@ExecId", "@EventNum", "@EventTime", "@EventSeverity", "@EventCategory", "@EventDesc", "@EventDesc2", "@AgentName", "@FileName", "@ScheduleId", "@RelationId", "@EventSource", "@UserId", "@BytesCopied", "@Duration"}
                Dim Values = New Object() {ExecId, Threading.Interlocked.Increment(m_EventNum), EventTime, CShort(EventSeverity), CShort(EventCategory), Left(Message, 255), Desc2,
                                           Left(ComService, 254), Left([NameSpace], 255), ScheduleId, JobId, cMELRADEX.MELRADEX_ProgramName, Left(Environment.UserDomainName & "\" & Environment.UserName, 254), CDec(Bytes), Seconds}
                Dim Marks As String = If(cADONet.IsJet, String.Join(", ", Names.Select(Function(n) "?")), String.Join(", ", Names))
                cADONet.ExecuteCmd("Insert Into JobLog (" & String.Join(", ", Names.Select(Function(n) n.Substring(1))) & ") Values (" & Marks & ")", CommandType.Text, 600, Values, Names, Nothing, False)
            End If
            If AlertFilterId <> 0 Then
                Dim Alert As SyncDBLib.DBTables.AlertsRow = cSyncDBAccess.Tables.Alerts.NewAlertsRow
                With Alert
                    .AlertType = CShort(AlertFilterId) : .ScheduleId = ScheduleId : .RelationId = JobId
                    .SourceRootId = SourceRootId : .DestRootId = PathNum : .NodeId = NodeId
                    .FileName = [NameSpace] : .DisplayPath = PathName : .Message = Message : .EventTime = EventTime
                    .EventSeverity = CByte(EventSeverity) : .EventCategory = CShort(EventCategory) : .IsResolved = False : .Flags = 0 : .LastError = 0
                End With
                cAlertMessage.WriteAlert(Alert)
            End If
            RaiseEvent EventLogged(EventSeverity, EventCategory, cMELRADEX.MELRADEX_ProgramName)
            If EventSeverity >= DorleTra.MELRADEXCommon.EventSeverity.SystemFail Then RaiseEvent JobFailed(Me, EventSeverity)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iLogIndent)
        End Try
    End Sub

    ''' <summary>Writes an error as an event, with its severity, category and message.</summary>
    Public Sub LogEvent(Ex As DorleTra.MELRADEXException, Optional ComService As String = "", Optional [NameSpace] As String = "", Optional AlwaysLog As Boolean = True,
                        Optional BytesCopied As Long = 0, Optional Duration As Double = 0, Optional JobId As Integer = -1, Optional SourceRootId As Integer = -1,
                        Optional PathNum As Integer = -1, Optional NodeId As Integer = 0, Optional PathName As String = "",
                        Optional AlertFilterId As MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes = 0)
        LogEvent(Ex.EventSeverity, Ex.EventCategory, DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(Ex), #1/1/1900#, [NameSpace], False, ComService, False,
                 BytesCopied, Duration, JobId, False, AlwaysLog, SourceRootId, PathNum, NodeId, PathName, AlertFilterId)
    End Sub

    ''' <summary>The name of a rule method (RuleMethods) as shown.</summary>
    Public Function MethodName(Method As Integer, HasArchiveRoots As Boolean) As String
        Return CType(Method, RuleMethods).ToString
    End Function

    ''' <summary>The number of root paths of a relation whose changes are monitored.</summary>
    Public Function NumPathsMonitoredByRelation(RelationId As Integer) As Integer
        Return cSyncDBAccess.Tables.RootPaths.Where(Function(r) r.RelationId = RelationId AndAlso Not r.IsEnableMonitoringNull AndAlso r.EnableMonitoring).Count
    End Function

    ''' <summary>Sets the schedule's next run (NextExecution and NextSchedExec) from its run time,
    ''' its day, week and month masks and its repeat window; a recurring schedule set done (Status
    ''' "D") waits for it again (Status "W"). A schedule past its Terminate date is put on hold, and
    ''' EventMsg, Severity and Category tell of it.</summary>
    ''' <param name="FromNow">True to search from now; False from the schedule's last NextExecution.</param>
    Public Sub Reschedule(ByRef Severity As DorleTra.MELRADEXCommon.EventSeverity, ByRef Category As DorleTra.MELRADEXCommon.EventCategory, ByRef EventMsg As String,
                          Schedule As SyncDBLib.DBTables.SchedulesRow, FromNow As Boolean)
        Dim iLogIndent As Integer = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Reschedule", -2)
        Try
            With Schedule
                Dim Start As Date = If(FromNow OrElse .NextExecution <= #1/1/1900#, Now, .NextExecution)
                Dim Day As Date = Start.Date
                Dim NextRun As Date
                Do
                    If DayIsScheduled(Schedule, Day) Then
                        NextRun = Day.AddSeconds(.RunTime)
                        If .Repeat > 0 AndAlso .RepeatInterval > 0 Then
                            ' The repeat window ends at RepeatUntil, on the next day when it is not after RunTime.
                            Dim WindowEnd As Date = Day.AddSeconds(.RepeatUntil)
                            If .RepeatUntil <= .RunTime Then WindowEnd = WindowEnd.AddDays(1)
                            Do While NextRun <= Start AndAlso NextRun < WindowEnd
                                NextRun = NextRun.AddSeconds(.RepeatInterval)
                            Loop
                            If NextRun > Start AndAlso NextRun < WindowEnd Then Exit Do
                        ElseIf NextRun > Start Then
                            Exit Do
                        End If
                    End If
                    Day = Day.AddDays(1)
                Loop While Day < Start.Date.AddYears(5)
                ' A recurring schedule that its caller set done ("D"), a missed or freed one, waits for
                ' this next run; a schedule that runs once stays done.
                If .Status = "D" AndAlso (.Repeat <> 0 OrElse .SchedInterval <> 0) Then .Status = "W"
                If .Terminate > #1/2/1900# AndAlso .Terminate <= NextRun.Date Then
                    .Repeat = 0
                    .SchedInterval = 0
                    .Status = "H"
                    .Terminate = #1/1/1900#
                    Severity = DorleTra.MELRADEXCommon.EventSeverity.Information
                    EventMsg = String.Format("Schedule '{0}' has reached its end date and is on hold. ", .ScheduleName)
                End If
                .NextExecution = New Date(NextRun.Year, NextRun.Month, NextRun.Day, NextRun.Hour, NextRun.Minute, 0)
                .NextSchedExec = .NextExecution
            End With
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iLogIndent)
        End Try
    End Sub

    ''' <summary>Reschedules a schedule that runs as two linked schedules, its source and its
    ''' destination part: the schedule as <see cref="Reschedule"/> does, and both parts to the same
    ''' next run.</summary>
    Public Sub RescheduleSQL(ByRef Severity As DorleTra.MELRADEXCommon.EventSeverity, ByRef Category As DorleTra.MELRADEXCommon.EventCategory, ByRef EventMsg As String,
                             Schedule As SyncDBLib.DBTables.SchedulesRow, SrcSchedule As SyncDBLib.DBTables.SchedulesRow,
                             DstSchedule As SyncDBLib.DBTables.SchedulesRow, FromNow As Boolean)
        Reschedule(Severity, Category, EventMsg, Schedule, FromNow)
        For Each Part As SyncDBLib.DBTables.SchedulesRow In {SrcSchedule, DstSchedule}
            Part.NextExecution = Schedule.NextExecution
            Part.NextSchedExec = Schedule.NextSchedExec
        Next
    End Sub

    ''' <summary>True when Day passes the schedule's masks: Weekdays (Sunday first), Days (32 = last
    ''' day of the month), Weeks (5 = last week) and Months. A mask of no 1s, or SchedInterval 0, passes every day.</summary>
    Private Shared Function DayIsScheduled(Schedule As SyncDBLib.DBTables.SchedulesRow, Day As Date) As Boolean
        Dim Set1 = Function(Mask As String, Index As Integer) Schedule.SchedInterval = 0 OrElse InStr(Mask, "1") = 0 OrElse Mid(Mask, Index, 1) = "1"
        Dim LastDay As Boolean = Day.AddDays(1).Month <> Day.Month
        Dim LastWeek As Boolean = Day.AddDays(7).Month <> Day.Month
        Return Set1(Schedule.Weekdays, Weekday(Day)) AndAlso
               (Set1(Schedule.Days, Day.Day) OrElse (LastDay AndAlso Mid(Schedule.Days, 32, 1) = "1")) AndAlso
               (Set1(Schedule.Weeks, (Day.Day - 1) \ 7 + 1) OrElse (LastWeek AndAlso Mid(Schedule.Weeks, 5, 1) = "1")) AndAlso
               Set1(Schedule.Months, Day.Month)
    End Function

    ''' <summary>The SQL text of a stored query, for SQL Server or for Jet as cAdoNet is.</summary>
    ''' <param name="ParamNamesGiven">True: ParamVals hold the query's parameter names (@name for SQL
    ''' Server, [name] for Jet), which are placed in the text in their order.</param>
    ''' <param name="ParamVals">Parameter names, in the order the query declares them; Nothing for none.</param>
    Public Function GetSQL(SqlStatement As SureSyncSQL, ParamNamesGiven As Boolean, ByRef ParamVals() As Object, cAdoNet As MELRADEXDBLib4.MELRADEXAdoNet) As String
        Dim SQL As String
        Select Case SqlStatement
            Case SureSyncSQL.DelJobLogByExecId
                SQL = "<DELETE *> FROM JobLog WHERE ExecId = {0}"
            Case SureSyncSQL.DelJobLog
                SQL = "<DELETE *> FROM JobLog WHERE EventTime < {0} AND EventSeverity < {1} AND NOT (EventSeverity = 20 AND EventCategory = 1)"
            Case SureSyncSQL.DelJobLogStartLines
                ' The job start markers that the log purge keeps until last.
                SQL = "<DELETE *> FROM JobLog WHERE EventTime < {0} AND EventSeverity = 20 AND EventCategory = 1"
            Case SureSyncSQL.DelObsoleteJobStatistics_46
                SQL = "<DELETE *> FROM JobStatistics WHERE CompletionTime < {0}"
            Case SureSyncSQL.DelJobLogAndUnsched_47
                ' Also the entries of runs started outside a schedule, whatever their severity.
                SQL = "<DELETE *> FROM JobLog WHERE EventTime < {0} AND (EventSeverity < {1} OR ScheduleId = 0) AND NOT (EventSeverity = 20 AND EventCategory = 1)"
            Case SureSyncSQL.DelJobLogForFilter_48
                SQL = "<DELETE *> FROM JobLog WHERE ExecId = {0} AND EventSeverity < {1}"
            Case SureSyncSQL.SchedulesNext_50
                SQL = "SELECT * FROM Schedules ORDER BY NextExecution"
            Case SureSyncSQL.JobLogSummary_53
                ' One row a run: its time span, worst severity and number of entries, for a
                ' schedule and a relation (0 for all) between two dates.
                SQL = "SELECT ExecId, MIN(ScheduleId) AS ScheduleId, MIN(RelationId) AS RelationId, MIN(EventTime) AS StartTime, MAX(EventTime) AS EndTime, " &
                      "MAX(EventSeverity) AS MaxSeverity, COUNT(*) AS NumEvents FROM JobLog " &
                      "WHERE ({0} = 0 OR ScheduleId = {0}) AND ({1} = 0 OR RelationId = {1}) AND EventTime >= {2} AND EventTime <= {3} GROUP BY ExecId"
            Case Else
                Throw New ArgumentOutOfRangeException("SqlStatement", SqlStatement, "")
        End Select
        If ParamNamesGiven AndAlso ParamVals IsNot Nothing Then SQL = String.Format(SQL, ParamVals)
        Return cAdoNet.FormatSQLCommands(SQL)
    End Function

    ''' <summary>What a scheduler does with a run it missed (control value RunMissedJobs); RunMissedJobsMax
    ''' gives the minutes within which RunImmediately still runs it.</summary>
    Public Enum JobMissedOptions
        DoNotRun = 0
        Cancel = 0
        RunNext = 1
        Run = 1
        RunImmediately = 2
        RunIfWithin = 2
        Disabled = 3
        SkipAndResetBusy = 4
    End Enum

    ''' <summary>The help file of the programs, set by SetHelpNamespace.</summary>
    Public Property HelpNamespace As String = ""

    ''' <summary>Sets HelpNamespace to the help file of the user's language in the program folder
    ''' (AppPath &amp; "de\" &amp; ProductName &amp; ".de.chm"), or without it to the language-neutral one.</summary>
    Public Sub SetHelpNamespace()
        Dim CurrentCulture As String = Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower
        HelpNamespace = AppPath & CurrentCulture & "\" & cMELRADEX.ProductName & "." & CurrentCulture & ".chm"
        If Not IO.File.Exists(HelpNamespace) Then HelpNamespace = AppPath & cMELRADEX.ProductName & ".chm"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cAlertMessage = Nothing
        LocalAgent = Nothing
    End Sub
End Class
