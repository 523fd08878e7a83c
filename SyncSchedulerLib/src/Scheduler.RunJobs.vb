' Decides whether a due schedule may start, starts it as a separate SyncFiles process, and handles
' missed runs and failed starts. Duplicate starts are blocked in two ways: the in-process map
' m_StartedSchedules (locked on each access) and the LastStarted/SchedulerUsed columns shared by
' machines through the Schedules table. RunJob claims a row with a conditional UPDATE before
' launching, and sends failures to RescheduleOrHold. ScheduleWasMissed and RescheduleOrHold save
' the row and then call SendObjChange to publish its state. SetNextRunTime keeps m_NextRun at the
' earliest wake-up, with 1900-01-01 meaning unset.
Imports System.Text
Imports DorleTra
Imports MELRADEXLicenseLib4
Imports SyncCommonLib
Imports SyncLicenseLib
Imports SyncObjSecurityLib
Imports SyncUtilLib
Imports MELRADEXEnumLib
Imports ZendaTec
Imports MELRADEXComServiceSetLib
Imports QuaroTo

Partial Public Class Scheduler

    ''' <summary>
    ''' Returns True when a due schedule should be skipped because it started recently. The check
    ''' only runs when NextExecution is at or before local Now; otherwise the result is False.
    ''' </summary>
    Private Function IsJustStarted(ByVal ScheduleItem As SyncDBLib.DBTables.SchedulesRow) As Boolean
        Dim JustStarted As Boolean = False
        With ScheduleItem

            If .NextExecution <= Now Then
                SyncLock m_StartedSchedules
                    If m_StartedSchedules.ContainsKey(ScheduleItem.ScheduleId) Then
                        ' Entries in this map are UTC start times written by RunJob. Example:
                        ' started 10:00 UTC, checked at 10:02 gives a skip; checked at 10:04, the
                        ' entry is older than 3 minutes and is dropped.
                        If m_StartedSchedules(ScheduleItem.ScheduleId) >= DateTime.UtcNow.AddMinutes(-3) Then
                            JustStarted = True
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Schedule was recently started and will be skipped for now. Schedule={0}, LastStarted.ToLocalTime={1} on {2}",
                                        .ScheduleName, .LastStarted.ToLocalTime, .SchedulerUsed), True, True)
                            Return JustStarted
                        Else
                            ' Removing the stale entry also lets RunJob start the schedule, since
                            ' RunJob refuses any id still present in the map.
                            m_StartedSchedules.Remove(ScheduleItem.ScheduleId)
                        End If
                    End If
                End SyncLock
                ' A start recorded by another machine is honoured for 5 minutes of LastStarted,
                ' which RunJob stores as UTC.
                If .SchedulerUsed <> MachineName.LocalMachine.ComputerName Then
                    If .LastStarted > DateTime.UtcNow.AddMinutes(-5) Then
                        JustStarted = True
                        ' Moves the wake-up to the end of the other machine's window when that is
                        ' earlier or m_NextRun is unset. Example: LastStarted 10:00 and m_NextRun
                        ' 10:30 give m_NextRun 10:05.
                        If m_NextRun > .LastStarted.AddMinutes(5) OrElse m_NextRun = #1/1/1900# Then m_NextRun = .LastStarted.AddMinutes(5)
                    End If
                End If
                If JustStarted Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Schedule was recently started and will be skipped for now. Schedule={0}, LastStarted.ToLocalTime={1} on {2}",
                                        .ScheduleName, .LastStarted.ToLocalTime, .SchedulerUsed), True, True)
            End If
        End With

        Return JustStarted
    End Function

    ''' <summary>
    ''' Builds a PublisherInfo for one schedule and sends it to the status service. If
    ''' ConnectToStatusService returns False, nothing is sent; exceptions are reported, not
    ''' rethrown.
    ''' </summary>
    Private Sub SendObjChange(ByVal ScheduleItem As SyncDBLib.DBTables.SchedulesRow)
        Dim MELRADEXRoutine As Integer
        Try
            MELRADEXRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.SendObjChange", -2)
            Dim JetToken As Integer = 0
            ' A token is drawn only for Jet databases; otherwise the ObjectChange carries 0.
            If cAdoNet.IsJet Then JetToken = GetNewControlNum("Token", 1)
            Dim Publish As New PublisherInfo
            With Publish
                .DBGuid = m_OurDBGUID
                .JobId = ServiceSet.JobId
                .ObjectChange = New ObjectChange
                .ScheduleId = ScheduleItem.ScheduleId
                .StatusChange = PublisherInfo.StatusChangeFlags.JobObject
                With .ObjectChange
                    .DBGuid = m_OurDBGUID
                    .Flags = ObjectChange.ObjChangeFlags.Source
                    .FolderId = ScheduleItem.DesktopFolderId
                    .JetToken = JetToken
                    .JobId = ServiceSet.JobId
                    .JobName = ScheduleItem.ScheduleName
                    ' Maps the one-letter Status to the enum. Any other letter, including "W" set
                    ' by RescheduleOrHold, publishes as Undefined.
                    Select Case ScheduleItem.Status
                        Case "H"
                            .NewStatus = MELRADEXEnumLib.MELRADEXEnums.JobObjectStatus.Hold
                        Case "B"
                            .NewStatus = MELRADEXEnumLib.MELRADEXEnums.JobObjectStatus.Bad
                        Case "D"
                            .NewStatus = MELRADEXEnumLib.MELRADEXEnums.JobObjectStatus.Disabled
                        Case "M"
                            .NewStatus = MELRADEXEnumLib.MELRADEXEnums.JobObjectStatus.Missed
                        Case "R"
                            .NewStatus = MELRADEXEnumLib.MELRADEXEnums.JobObjectStatus.Ready
                        Case Else
                            .NewStatus = MELRADEXEnumLib.MELRADEXEnums.JobObjectStatus.Undefined
                    End Select
                    .NextExecution = ScheduleItem.NextExecution
                    ' ScheduleType 1 is treated as a monitor here, as in RunJob's /M switch and
                    ' counter.
                    If ScheduleItem.ScheduleType = 1 Then
                        .PropertyType = MELRADEXEnumLib.MELRADEXEnums.PropertyPageTypes.Monitor
                    Else
                        .PropertyType = MELRADEXEnumLib.MELRADEXEnums.PropertyPageTypes.Schedule
                    End If
                    .RelationId = 0
                    .RuleNumber = 0
                    .ScheduleId = ScheduleItem.ScheduleId
                End With
                .Flags = StatusPackage.StatusPkg_Flags.None
                ' When this flag bit is set, a JobStatus block is added. Times it does not know
                ' are filled with 1900-01-01, and its status copies the ObjectChange status above.
                If (ScheduleItem.Flags And 16777216) <> 0 Then
                    .Flags = .Flags Or StatusPackage.StatusPkg_Flags.ScheduledJob
                    .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.Schedule
                    .JobStatus = New JobStatus
                    With .JobStatus
                        .DBGuid = m_OurDBGUID
                        .ExecId = ScheduleItem.ExecId
                        .JobCompletedTime = New DateTime(1900, 1, 1)
                        .JobDisplayId = ""
                        .JobName = ScheduleItem.ScheduleName
                        .JobStartTime = ScheduleItem.LastStarted
                        .JobStatus = Publish.ObjectChange.NewStatus
                        .JobType = MELRADEXEnums.SyncObjectTypes.Schedule
                        .NextExecution = New DateTime(1900, 1, 1)
                        .NumSteps = 1
                        .RelationId = 0
                        .RelationName = ""
                        .RelationStartTime = New DateTime(1900, 1, 1)
                        .ScheduleId = ScheduleItem.ScheduleId
                        .ServerName = MachineName.LocalMachine.ComputerName
                    End With
                ElseIf (ScheduleItem.Flags And 100925440) <> 0 Then
                    ' Checked only when the bit above is clear, so a row matching both masks is
                    ' published as a scheduled job.
                    .Flags = .Flags Or StatusPackage.StatusPkg_Flags.ScheduledMonitor
                End If
            End With
            If ConnectToStatusService() Then StatusServer.StatusPublish(Publish)
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXRoutine)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the missed-run option and returns True only when the schedule was rescheduled
    ''' instead of run. Run and the in-window case return False even if RunJob fails.
    ''' </summary>
    Private Function ProcessMissedJobs(ByVal optMissedJob As SyncCommonLib.SyncCommon.JobMissedOptions, ByVal OptMissedJobMax As TimeSpan, ByVal NextExecution As DateTime, ByVal ScheduleItem As SyncDBLib.DBTables.SchedulesRow) As Boolean
        Dim SchedRescheduled As Boolean = False
        Dim MELRADEXRoutine As Integer = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ProcessMissedJobs", -2)
        Try

            Select Case optMissedJob

                Case SyncCommonLib.SyncCommon.JobMissedOptions.Cancel
                    ScheduleWasMissed(ScheduleItem)
                    ' ScheduleWasMissed first sets Status to "D". The new time reaches the wake-up
                    ' only if rescheduling leaves the row at "W". Cancel returns True either way.
                    If ScheduleItem.Status = "W" Then SetNextRunTime(ScheduleItem.NextExecution.ToUniversalTime, True, ScheduleItem)
                    SchedRescheduled = True

                Case SyncCommonLib.SyncCommon.JobMissedOptions.Run
                    RunJob(ScheduleItem)

                Case SyncCommonLib.SyncCommon.JobMissedOptions.RunIfWithin
                    ' Lateness is measured against UtcNow. Example: NextExecution 09:00 UTC, now
                    ' 09:20, maximum 15 minutes: 20 > 15, so the run is treated as missed.
                    If DateTime.UtcNow.Subtract(NextExecution) > OptMissedJobMax Then
                        ScheduleWasMissed(ScheduleItem)
                        If ScheduleItem.Status = "W" Then
                            SetNextRunTime(ScheduleItem.NextExecution.ToUniversalTime, True, ScheduleItem)
                            SchedRescheduled = True
                        End If
                    Else
                        RunJob(ScheduleItem)
                    End If

            End Select

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXRoutine)
        End Try

        Return SchedRescheduled

    End Function

    ''' <summary>
    ''' Starts one schedule and returns True only after the process is launched and counted. ByRef
    ''' lets the caller see the LastStarted, SchedulerUsed and Status changes made here or by
    ''' RescheduleOrHold.
    ''' </summary>
    Private Function RunJob(ByRef ScheduleItem As SyncDBLib.DBTables.SchedulesRow) As Boolean
        Dim MELRADEXRoutine As Integer
        Dim JobStarted As Boolean = False
        Try
            MELRADEXRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.RunJob", -2)

            ' Any id still in the map blocks a start here; IsJustStarted is what removes entries
            ' older than 3 minutes. Exit Function still runs the Finally pop and returns False.
            SyncLock m_StartedSchedules
                If m_StartedSchedules.ContainsKey(ScheduleItem.ScheduleId) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Job Package start skipped because Job Package was recently started. ", True, True)
                    Exit Function
                End If
            End SyncLock

            ' The UPDATE acts as a claim. It matches only while SchedulerUsed still holds the
            ' value this process read, so when two machines race, only one updates a row and the
            ' other sees 0 rows and stops.
            If Not cAdoNet.IsJet Then
                'update schedule info only if scheduler used is unchanged
                If cAdoNet.ExecuteCmd("Update Schedules Set LastStarted=@NewStartTime, SchedulerUsed=@NewSchedulerUsed Where ScheduleId=@ScheduleId and SchedulerUsed=@SchedulerUsed ",
                                 CommandType.Text, 600, New Object() {DateTime.UtcNow, MachineName.LocalMachine.ComputerNameUpper, ScheduleItem.ScheduleId, ScheduleItem.SchedulerUsed},
                                 New String() {"@NewStartTime", "@NewSchedulerUsed", "@ScheduleId", "@SchedulerUsed"}, Nothing, False) = 0 Then

                    cMELRADEX.cMELRADEXLog.InsertMsg("Job Package start skipped because Job Package was recently started on another machine. ", True, True)
                    Exit Function
                End If
            Else
                'update schedule info only if scheduler used is unchanged
                If cAdoNet.ExecuteCmd("Update Schedules Set LastStarted=?, SchedulerUsed=? Where ScheduleId=? and SchedulerUsed=? ",
                                 CommandType.Text, 600, New Object() {DateTime.UtcNow, MachineName.LocalMachine.ComputerNameUpper, ScheduleItem.ScheduleId, ScheduleItem.SchedulerUsed},
                                 New String() {"@NewStartTime", "@NewSchedulerUsed", "@ScheduleId", "@SchedulerUsed"}, Nothing, False) = 0 Then

                    cMELRADEX.cMELRADEXLog.InsertMsg("Job Package start skipped because Job Package was recently started on another machine. ", True, True)
                    Exit Function
                End If
            End If

            ' Mirrors the values just written. AcceptChanges marks the row unchanged so a later
            ' DataAdapterUpdate does not send them again as edits.
            ScheduleItem.LastStarted = DateTime.UtcNow
            ScheduleItem.SchedulerUsed = MachineName.LocalMachine.ComputerNameUpper
            ScheduleItem.AcceptChanges()

            Dim args As New StringBuilder
            args.Append("/Q")
            ' Each argument is wrapped in quotes with embedded quotes doubled. Example: a schedule
            ' named A"B becomes /S"A""B".
            args.Append(" /C""" & Replace(MachineName.LocalMachine.ComputerName, """", """""") & """")
            If ScheduleItem.ScheduleType = 0 Then
                args.Append(" /S""")
            Else
                args.Append(" /M""")
            End If
            args.Append(Replace(ScheduleItem.ScheduleName, """", """""") & """")
            args.Append(" /U""" & Replace(Environment.UserDomainName & "\" & Environment.UserName, """", """""") & """")
            If cAdoNet.IsJet Then
                args.Append(" /J""" & cAdoNet.DatabasePath & """")
            Else
                args.AppendFormat(" /I""{0}"" /H""{1}"" /D""{2}"" ", cAdoNet.SQLServerName, cAdoNet.SQLFailoverPartner, cAdoNet.DatabaseName)
            End If
            If Not String.IsNullOrEmpty(cAdoNet.Register1) Then
                args.AppendFormat(" /$""{0}"" ", cAdoNet.Register1)
            End If

            Dim AppName As String = AppPath
            ' The 64-bit executable is used only when all four conditions hold; every other case
            ' uses SyncFiles.exe.
            If cAdoNet.IsSqlServer AndAlso cMELRADEX.MELRADEX_IsVista AndAlso (ScheduleItem.Flags And SyncDBLib.DBTables.SchedulesRow.FlagsDef.Is64BitJob) <> 0 AndAlso cMELRADEX.Is_x64 Then
                AppName &= "SyncFiles64.exe "
            Else
                AppName &= "SyncFiles.exe "
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Starting Job Package: " & AppName & args.ToString, True, True)

            ' With Wait False the call returns once the process is created, so the job runs on
            ' while this loop continues.
            Shell(AppName & args.ToString, AppWinStyle.NormalFocus, False, -1)
            SyncLock m_StartedSchedules
                ' Recorded only after a successful launch, so a failed Shell leaves no entry and
                ' goes to RescheduleOrHold.
                m_StartedSchedules(ScheduleItem.ScheduleId) = DateTime.UtcNow
            End SyncLock

            ' One allowance is used per launched job, split by ScheduleType in the same way as the
            ' /S and /M switch.
            If ScheduleItem.ScheduleType = 1 Then
                m_AllowedMonitors -= 1
            Else
                m_AllowedSchedules -= 1
            End If

            JobStarted = True

            PublishScheduleStatus(ScheduleItem.ScheduleId, False)

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
            ' Any failure after the claim, including a failed launch, is turned into a retry or a
            ' hold on the same row.
            RescheduleOrHold(ScheduleItem)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXRoutine)
        End Try
        Return JobStarted
    End Function

    ''' <summary>
    ''' Reloads desktop folders, then the Schedules table from the SchedulesNext stored procedure.
    ''' It returns False after reporting an error; the routine pop sits after the Try, so it runs in
    ''' both cases.
    ''' </summary>
    Private Function FillSchedulesTable() As Boolean
        Dim FillOK As Boolean = False
        Dim MELRADEXRoutine As Integer
        Try
            MELRADEXRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.FillSchedulesTable", -2)

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.DesktopFolders, False, False, "")
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False, 0)


            cAdoNet.FillDataTable("SchedulesNext", Nothing, CommandType.StoredProcedure, 600, Nothing, Nothing, False, cSyncDBAccess.Tables.Schedules, 0, Nothing, Nothing, False)

            FillOK = True

        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "Error filling Schedules Table. ", "", MsgBoxStyle.Critical)
        End Try
        cMELRADEX.MELRADEX_RoutinePop(MELRADEXRoutine)
        Return FillOK

    End Function

    ''' <summary>
    ''' Marks a schedule as missed, moves it to its next time, saves and publishes it, and writes
    ''' the event and alert messages. Errors are reported and stop the rest of the steps.
    ''' </summary>
    Private Sub ScheduleWasMissed(ByVal ScheduleItem As SyncDBLib.DBTables.SchedulesRow)
        Dim JobSeverity As DorleTra.MELRADEXCommon.EventSeverity
        Dim EventCategory As DorleTra.MELRADEXCommon.EventCategory
        Dim EventMessage As String = ""
        Dim MELRADEXRoutine As Integer = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ScheduleWasMissed", -2)
        Try
            ' Kept before rescheduling so the log message can show both the missed time and the
            ' new one.
            Dim SchedNextExecuted As DateTime = ScheduleItem.NextExecution
            ScheduleItem.Status = "D"
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", ScheduleItem.Status, ScheduleItem.ScheduleName), True, True)
            ' With this bit clear, the row is rescheduled alone. With it set, rescheduling needs
            ' the two linked rows whose NextSecurityId points at this schedule.
            If (ScheduleItem.Flags And 262144) = 0 Then
                cSyncCommon.Reschedule(JobSeverity, EventCategory, EventMessage, ScheduleItem, True)
            Else
                Dim SrcResched, DstResched As SyncDBLib.DBTables.SchedulesRow
                SrcResched = Nothing : DstResched = Nothing
                If cAdoNet.IsJet Then
                    cAdoNet.FillDataTable("Select * From Schedules Where NextSecurityId=?", Nothing, CommandType.Text, 600, New Object() {ScheduleItem.ScheduleId}, New String() {"@ScheduleId"}, True, cSyncDBAccess.Tables.Schedules, 0, Nothing, Nothing, False)
                Else
                    cAdoNet.FillDataTable("Select * From Schedules Where NextSecurityId=@ScheduleId", Nothing, CommandType.Text, 600, New Object() {ScheduleItem.ScheduleId}, New String() {"@ScheduleId"}, True, cSyncDBAccess.Tables.Schedules, 0, Nothing, Nothing, False)
                End If


                ' Filters in memory by the same key as the query. A row with both bits counts as
                ' source; if several rows match, the last one found fills each slot.
                For Each drSched In cSyncDBAccess.Tables.Schedules.Where(Function(r) r.NextSecurityId = ScheduleItem.ScheduleId)
                    If (drSched.Flags And 33554432) <> 0 Then
                        SrcResched = drSched
                    ElseIf (drSched.Flags And 67108864) <> 0 Then
                        DstResched = drSched
                    End If
                Next
                ' Both linked rows are required; if either is absent, an exception goes to the
                ' Catch and nothing is saved.
                If SrcResched Is Nothing OrElse DstResched Is Nothing Then Throw New Exception(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(6136), cSyncCommon.ScheduleId))
                cSyncCommon.RescheduleSQL(JobSeverity, EventCategory, EventMessage, ScheduleItem, SrcResched, DstResched, True)
            End If

            ' The row is saved before publishing, so subscribers and the database agree on the new
            ' status and time.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
            SendObjChange(ScheduleItem)

            If JobSeverity <> DorleTra.MELRADEXCommon.EventSeverity.NoLog Then
                ' Event-log severity comes from the reschedule result: Severe and above is written
                ' as a warning, lower levels as information, and NoLog writes nothing.
                cMELRADEX.MELRADEX_LogEvent(EventMessage, If(JobSeverity >= DorleTra.MELRADEXCommon.EventSeverity.Severe, System.Diagnostics.EventLogEntryType.Warning, System.Diagnostics.EventLogEntryType.Information), 0)
            End If

            cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.Success, DorleTra.MELRADEXCommon.EventCategory.Schedule,
                                 String.Format("Schedule '{0}' missed its scheduled execution date and time of {1} and has been rescheduled to run {2}. ", ScheduleItem.ScheduleName, SchedNextExecuted.ToString, ScheduleItem.NextExecution.ToString),
                                 New DateTime(1900, 1, 1), "", False, "", False, 0L, 0.0, -1, False, True, -1, -1, 0, "", MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.All)
            cSyncCommon.cAlertMessage.SendPendingAlerts(True, ScheduleItem.ScheduleName, New Dictionary(Of Integer, String))
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, MELRADEXMsgManager4.MELRADEX_Msg(3612), MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXRoutine)
        End Try
    End Sub


    ''' <summary>
    ''' Keeps m_NextRun at the earliest pending wake-up. OurJob wakes exactly at NextExecution;
    ''' otherwise it wakes 5 minutes later, to leave room for another machine's start.
    ''' </summary>
    Private Sub SetNextRunTime(ByVal NextExecution As DateTime, ByVal OurJob As Boolean, ByVal ScheduleItem As SyncDBLib.DBTables.SchedulesRow)
        Dim MELRADEXRoutine As Integer = cMELRADEX.MELRADEX_RoutinePush("Scheduler.SetNextRunTime", -2)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Original NextRun.ToLocalTime= " & m_NextRun.ToLocalTime.ToString & ", NextExecution.ToLocalTime= " & NextExecution.ToLocalTime.ToString, True, True)
        ' A later time never replaces an earlier m_NextRun, but the unset value 1900-01-01 always
        ' allows an update.
        If m_NextRun = #1/1/1900# OrElse NextExecution < m_NextRun Then
            If OurJob Then
                m_NextRun = NextExecution
            Else
                ' Example: m_NextRun 10:30 and NextExecution 10:20 give 10:25. With m_NextRun
                ' 10:22 the result 10:25 is not earlier, so nothing changes.
                If NextExecution.AddMinutes(5) < m_NextRun Then m_NextRun = NextExecution.AddMinutes(5)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("New      NextRun.ToLocalTime= " & m_NextRun.ToLocalTime.ToString & ", NextExecution.ToLocalTime= " & NextExecution.ToLocalTime.ToString, True, True)
        End If
        cMELRADEX.MELRADEX_RoutinePop(MELRADEXRoutine)
    End Sub

    ''' <summary>
    ''' Handles a failed start by retrying in 10 minutes or, after repeated failures, putting the
    ''' schedule on hold. It then saves and publishes the row like ScheduleWasMissed.
    ''' </summary>
    Private Sub RescheduleOrHold(ByRef ScheduleItem As SyncDBLib.DBTables.SchedulesRow)
        Dim MELRADEXRoutine As Integer
        Try
            MELRADEXRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.RescheduleOrHold", -2)
            ' With flag 4 set, the schedule is held once LastNumFilesScanned exceeds 14. At 14 or
            ' below it is retried again and the count goes up by one.
            If (ScheduleItem.Flags And 4) <> 0 AndAlso ScheduleItem.LastNumFilesScanned > 14 Then
                cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(313), ScheduleItem.ScheduleName), EventLogEntryType.Warning, 0)
                ScheduleItem.Status = "H"
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", ScheduleItem.Status, ScheduleItem.ScheduleName), True, True)
            Else
                cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(3614) & MELRADEXMsgManager4.MELRADEX_Msg(3615), ScheduleItem.ScheduleName), EventLogEntryType.Information, 0)
                ScheduleItem.Status = "W"
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", ScheduleItem.Status, ScheduleItem.ScheduleName), True, True)
                ' The first failure sets the flag and resets the counter, so it ends at 1.
                ' Counting up from there, the hold happens on the 16th failure in a row.
                If (ScheduleItem.Flags And 4) = 0 Then
                    ScheduleItem.Flags = ScheduleItem.Flags Or 4
                    ScheduleItem.LastNumFilesScanned = 0
                End If
                ScheduleItem.LastNumFilesScanned += 1
                ' The retry uses local Now, the same clock IsJustStarted compares NextExecution
                ' against.
                ScheduleItem.NextExecution = Now.AddMinutes(10)
            End If
            ' Both branches save and publish, so a held schedule shows "H" and a retried one shows
            ' "W" (published as Undefined).
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
            SendObjChange(ScheduleItem)
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        End Try
        cMELRADEX.MELRADEX_RoutinePop(MELRADEXRoutine)
    End Sub

End Class
