Imports System.IO
Imports System.Threading
Imports System.Transactions
Imports DorleTra
Imports MELRADEXDBLib4
Imports ZendaTec
Imports MELRADEXEnumLib
Imports ValriRiaLib
Imports SyncCommonLib
Imports SyncObjSecurityLib
Imports SyncDBLib
Imports SyncLicenseLib
Imports MELRADEXLicenseLib4
Imports QuaroTo

Partial Public Class Scheduler


  'Holds value from Status table if scheduler has been paused by administrator.
 'Holds collection of recently started jobs or subschedules.
 'KEY=ScheduleId, VALUE=Last Time Started

#Region "Scheduler Balancing"
 ''' <summary>
 ''' Computes the current balancing level, returns the number of active schedulers.
 ''' </summary>
 ''' <returns>The number of active schedules</returns>
 ''' <remarks>
 ''' This sub computes the number of sub schedules and jobs that can be 
 ''' started by this scheduler.
 ''' </remarks>
 Private Function ComputeSchedulerBalancing() As Integer
  Dim intStartSpot As Integer
  Dim colServers As New Generic.Dictionary(Of String, CountsForScheduler)
  Dim iCount As Integer
  Dim iMonitorsFound As Integer
  Dim iMonitorsNoMachine As Integer
  Dim iJobsFound As Integer
  Dim iJobsNoMachine As Integer
  Dim dtLastDue As DateTime
  Dim iMaxJobsPerScheduler As Integer

  iCount = 0
  Try
   intStartSpot = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ComputeSchedulerBalancing", -2)

   'For each server in the ServerSet with a scheduler, make an entry for it.
   For Each ServerItem As MELRADEXServerItem In ServerSet.Servers
    If ServerItem.HasScheduler Then
     ' Counts every configured scheduler, running or not; this is the return value.
     iCount += 1
     If ServerItem.SchedBusyProcessId <> 0 Then
      Dim objCounts As New CountsForScheduler
      ' Only running schedulers (SchedBusyProcessId <> 0) take part in the balancing. Add throws
      ' if two servers share an upper-cased name; the Catch then reports it and the allowances are
      ' not recomputed.
      colServers.Add(ServerItem.ServerName.ToUpperInvariant, objCounts)
     End If
    End If
   Next

   'If we have an entry for ourselves that is good since we know we are running or we would not be here.
   'If we don't have an entry for ourselves, then add it and also mark our status in the status file
   '       to indicate that we are actually running - someone else should have done this.
   If colServers.ContainsKey(DorleTra.MachineName.LocalMachine.ComputerNameUpper) Then
    'Nothing needed at this time
   Else
    Dim objCounts As New CountsForScheduler
    colServers.Add(DorleTra.MachineName.LocalMachine.ComputerNameUpper, objCounts)
    ' Ensures the local entry always exists. That keeps the lookups below from throwing and keeps
    ' colServers.Count at 1 or more for the division.
    MarkSchedulerAsBusyInDB()
   End If

   'Scan the schedule table.
   dtLastDue = DateTime.UtcNow
   ' A schedule started within the last 2 minutes counts as active even if its status has not yet
   ' changed to B or M.
   dtLastDue = dtLastDue.AddMinutes(-2)
   For Each dbrow As SyncDBLib.DBTables.SchedulesRow In cSyncDBAccess.Tables.Schedules.Rows
    With dbrow
     'Add to counters of things we are starting.
     If .ScheduleType = DBTables.SchedulesRow.ScheduleTypeEnum.Monitor Then
      If .SchedServer.Length = 0 Then
       iMonitorsNoMachine += 1
      Else
       If .SchedServer.ToUpperInvariant = DorleTra.MachineName.LocalMachine.ComputerNameUpper Then
        iMonitorsFound += 1
       End If
      End If
     Else
      If .SchedServer.Length = 0 Then
       iJobsNoMachine += 1
      Else
       If .SchedServer.ToUpperInvariant = DorleTra.MachineName.LocalMachine.ComputerNameUpper Then
        iJobsFound += 1
       End If
      End If
     End If

     'Add to counters of active schedules for each scheduler.
     If .Status = "B" OrElse .Status = "M" OrElse .LastStarted >= dtLastDue Then
      ' Rows busy on a machine without a running scheduler are not counted for anyone.
      If colServers.ContainsKey(.BusyMachine.ToUpperInvariant) Then
       colServers(.BusyMachine.ToUpperInvariant).NumActiveJobs += 1
       If .ScheduleType = DBTables.SchedulesRow.ScheduleTypeEnum.Schedule Then
        colServers(.BusyMachine.ToUpperInvariant).NumActiveSchedules += 1
       End If
      End If
     ' A W or R row counts as active here only while it is in m_StartedSchedules. ScanScheduler
     ' drops entries older than 3 minutes.
     ElseIf .Status = "W" OrElse .Status = "R" Then
      'SyncStatusDetails should stay in "Waiting" status as long as it's monitor is active.
      SyncLock m_StartedSchedules
       For Each intScheduleID As Integer In m_StartedSchedules.Keys
        If .ScheduleId = intScheduleID Then
         If colServers.ContainsKey(DorleTra.MachineName.LocalMachine.ComputerNameUpper) Then
          colServers(DorleTra.MachineName.LocalMachine.ComputerNameUpper).NumActiveJobs += 1
          If .ScheduleType = DBTables.SchedulesRow.ScheduleTypeEnum.Schedule Then
           colServers(DorleTra.MachineName.LocalMachine.ComputerNameUpper).NumActiveSchedules += 1
          End If
         End If
         Exit For
        End If
       Next
      End SyncLock
     End If
    End With
   Next

   'Determine schedule/monitor balancing.
   m_AllowedMonitors = ((iMonitorsNoMachine \ colServers.Count) + iMonitorsFound) _
                       - colServers(DorleTra.MachineName.LocalMachine.ComputerNameUpper).NumActiveJobs _
                       + 1

   'Look for the lowest Active Schedule Count. This value should be approx the same for all schedulers.
   Dim iLowestCount As Integer = Integer.MaxValue
   For Each strServerName As String In colServers.Keys
    If colServers(strServerName).NumActiveSchedules < iLowestCount Then
     iLowestCount = colServers(strServerName).NumActiveSchedules
    End If
    If colServers(strServerName).NumActiveSchedules >= iMaxJobsPerScheduler Then
     iMaxJobsPerScheduler = colServers(strServerName).NumActiveSchedules
    End If
   Next

   ' Only a scheduler whose count equals the lowest gets an allowance; ties all qualify. Every
   ' other scheduler gets 0 until the counts even out.
   If iLowestCount = colServers(DorleTra.MachineName.LocalMachine.ComputerNameUpper).NumActiveSchedules Then
    'If MaxJobs value is not set, or is explicitly set to 0, then set unlimited, otherwise use value.
    If m_optMaxJobs <= 0 Then
     m_AllowedSchedules = Integer.MaxValue
    Else
     m_AllowedSchedules = m_optMaxJobs
    End If

    'We can start more than the average, so something else can start fewer than average.
    If colServers.Count > 1 Then
     If iMaxJobsPerScheduler < m_AllowedSchedules Then
      ' Example: busiest scheduler runs 4, MaxJobs is 10, lowest count is 2. That gives 4 + 1 = 5,
      ' then 5 - 2 = 3 schedules allowed here.
      m_AllowedSchedules = iMaxJobsPerScheduler + 1
     End If
    End If
    'Adjust for the fact that so many could end if cycle finishes before next read of the table.
    m_AllowedSchedules -= iLowestCount
   Else
    'Someone is already doing something.
    m_AllowedSchedules = 0
   End If

   If colServers.Count > 1 Then
    If cSyncDBAccess.Tables.Schedules.Rows.Count > 5 Then
     ' Adding 2 lets every scheduler start up to two more schedules, even one whose allowance was
     ' 0, once there are more than five schedules and more than one active scheduler. With more
     ' than one scheduler, the allowance is already capped at the busiest count plus 1, so this
     ' addition cannot overflow Integer.MaxValue.
     m_AllowedSchedules += 2
    End If
   End If

  Catch ex As Exception
   ' On failure the allowances keep whatever values they had reached, and the count found so far
   ' is still returned.
   MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
  Finally
   If cMELRADEX.cMELRADEXLog.LogIsActive Then
    For Each strServerName As String In colServers.Keys
     With colServers(strServerName)
      cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Scheduler '{0}', NumActiveJobs={1:n0}, NumActiveSchedules={2:n0}", strServerName, .NumActiveJobs, .NumActiveSchedules), True, True)
     End With
    Next
    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} schedules and {1:n0} monitors may be started on the current scheduler. ", m_AllowedSchedules, m_AllowedMonitors), True, True)
   End If
   cMELRADEX.MELRADEX_RoutinePop(intStartSpot)
  End Try

  Return iCount
 End Function

#End Region

#Region "Scanning"
 ''' <summary>
 ''' One full scan. It refreshes licenses and trace settings, takes a shared lock file so only one
 ''' scheduler processes the table, and balances the load. It then starts or defers each schedule,
 ''' re-reading the table while anything changed, and finally sets the next scan time. Each exit
 ''' sets its own retry delay.
 ''' </summary>
 Private Sub ScanScheduler()
  Static MaxAge As New TimeSpan(0, 5, 0)      'Any due date older than this number of minutes is considered in the past.
  Static MaxLogAge As New TimeSpan(0, 15, 0)  'Any due date older than this number of minutes is considered we just logged it.
  Static NextCoreLicCheck As Date = #1/1/1900# 'Earliest time at which the next scan may run
  ' Static, so deletion notices go out only during the first pass over the table in this object's
  ' lifetime.
  Static ObjectDeletedMessageSent As Boolean 'True once a full pass over the schedules has been made

  Dim intStartSpot As Integer             'Spot on the stack where we started for recovery
  Dim NumberOfCycles As Integer
  Dim fsLock As FileStream = Nothing

  'Function values.
  Dim blnDataChanged As Boolean
  Dim iNormalSchedulesDue As Integer
  Dim iSchedulers As Integer
  Dim NextAlarm As DateTime
  Dim intMissedOption As SyncCommon.JobMissedOptions
  Dim MaxMissedJobAge As TimeSpan
  Dim strLockFilePath As String
  Dim TimeCutoff1 As DateTime        'Compare with StartedSchedules values

  Try
   intStartSpot = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ScanScheduler", -2)

   'Look for licenses on shared folder that may have been added, updated, or deleted
   Try
    ' The mutex must be released on the thread that took it; Finally does so.
    m_LockLicenses.WaitOne()
    If m_NeedLicenseSave OrElse m_NeedLicenseRefresh Then
     'Refresh licenses
     RefreshLicenses()
    End If
   Catch ex As Exception
    Throw
   Finally
    m_LockLicenses.ReleaseMutex()
   End Try

   'Initialize the next run time.
   SyncLock m_LockNextScanTime
    m_NextScanTime = #1/1/1900#
   End SyncLock

   'Check that we can still access the repository. Exit if not
   If Not ConnectToStatusService() Then
    SetNextScanTime(15000, #1/1/1900#)
    Exit Sub
   End If

   'If paused, don't bother looking any further
   If m_Paused Then
    SetNextScanTime(10 * 300, #1/1/1900#)
    Exit Sub
   End If

   'Return if the earliest time for the next scan has not been reached yet
   If DateTime.UtcNow < NextCoreLicCheck Then
    SetNextScanTime(-1, NextCoreLicCheck)
    Exit Sub
   End If

   'Check if the connection to the repository is still valid.
   Static LastDbConnectionCheck As DateTime = DateTime.UtcNow
   Try
    cAdoNet.OpenDatabase("", False, True)
   Catch ex As Exception
    If (DateTime.UtcNow - LastDbConnectionCheck).TotalMinutes > 20 Then
     'If we can't reconnect after 20 minutes, terminate the scheduler.
     cMELRADEX.MELRADEX_TerminateProgram = True
    End If
    Throw
   End Try
   LastDbConnectionCheck = DateTime.UtcNow

   ' Tracing started from the command line is never changed by option settings.
   If (Not paramTrace AndAlso Not paramTraceWrap) Then
    'Start or stop logging based on option settings.
    cMELRADEX.cMELRADEXLog.LogFolder = cSyncDBAccess.ControlValueGet("TraceFolder", "")
    Dim intTraceMode As Integer
    intTraceMode = cSyncDBAccess.ControlValueGet("SchedTrace", 0)
    If intTraceMode = 1 Then
     cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
    ElseIf intTraceMode = 2 Then
     cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
    Else
     cMELRADEX.cMELRADEXLog.LogStop()
    End If
   End If

   'Only one scheduler runs at a time so only one reads the tables.
   strLockFilePath = cAdoNet.LockPath & cAdoNet.DatabaseName & "_SchedulerLock.tmp"

   'Check that the folder exists
   If Not Directory.Exists(cAdoNet.LockPath) Then
    cMELRADEX.cMELRADEXLog.InsertMsg("Locking folder is not available. Waiting to retry. ", True, True)
    SetNextScanTime(60000, #1/1/1900#)
    Exit Sub
   End If

   ' The lock is held until Finally, so all early exits below release it.
   fsLock = cMELRADEX.MELRADEX_FileLockSet(strLockFilePath)
   If fsLock Is Nothing Then
    cMELRADEX.cMELRADEXLog.InsertMsg("Scheduler Services are locked. Waiting to retry. ", True, True)

    'Wait a random amount of time so that different schedulers will not be retrying at the same time.
    Randomize()
    ' Rnd is in [0, 1), so this gives 1000 to 5000 inclusive.
    SetNextScanTime(CInt(Int(4001 * Rnd() + 1000)), #1/1/1900#)
    Exit Sub
   End If

   'We have the lock. Load main filter values
   intMissedOption = CType(cSyncDBAccess.ControlValueGet("RunMissedJobs", 0), SyncCommon.JobMissedOptions)
   MaxMissedJobAge = New TimeSpan(0, cSyncDBAccess.ControlValueGet("RunMissedJobsMax", 30), 0)

   ' The current value is the default, so a missing option keeps the last loaded MaxJobs.
   m_optMaxJobs = cSyncDBAccess.ControlValueGet("MaxJobs", m_optMaxJobs)

   If cSyncDBAccess.ControlValueGet("NextLogCleanup", #1/1/1900#) <= DateTime.UtcNow Then
    'Log Cleanup is due or overdue, time to cleanup logs
    'Start a new task only if one is not already running
    If m_LogPurgeTask Is Nothing OrElse m_LogPurgeTask.IsCompleted Then
     m_LogPurgeTask = PurgeLogs.StartPurgeTask(cSyncDBAccess)
    End If
   Else
    'Log Purge has not yet come due
    'Clear out the task if it is not running
    If m_LogPurgeTask IsNot Nothing AndAlso
      m_LogPurgeTask.Status = Threading.Tasks.TaskStatus.RanToCompletion Then
     m_LogPurgeTask = Nothing
    End If
   End If

   'Recreate the server set so we have a fresh count of balancing.
   ServerSet.InitializeFromDatabase()

   'Load alert filters here to avoid loads on each schedule
   cSyncCommon.cAlertMessage.LoadAlertFilters(New Generic.List(Of Integer))

   'Read Schedules table.
   Do
    blnDataChanged = False
    iNormalSchedulesDue = 0

    NumberOfCycles += 1
    If Not FillSchedulesTable() Then
     ' Lock and connection are released in Finally; the scan retries in 5 minutes.
     NextAlarm = DateTime.UtcNow.AddMinutes(5)
     cMELRADEX.MELRADEX_LogEvent(MELRADEX_Msg(3605) & String.Format(MELRADEX_Msg(3606), NextAlarm),
                       EventLogEntryType.Warning, 0)
     SetNextScanTime(-1, NextAlarm)
     Exit Sub
    End If

    If NumberOfCycles = 1 Then
     'Balance the load over every one. Adjust number allowed to run. Modify this each time.
     iSchedulers = ComputeSchedulerBalancing()

     If iSchedulers > 1 Then
      'When more than one scheduler exists, load is balanced, so no scheduler should run missed jobs.
      If intMissedOption = SyncCommon.JobMissedOptions.Disabled Then
       intMissedOption = SyncCommon.JobMissedOptions.SkipAndResetBusy
      End If
     End If
    End If

    'Reset the next run time.
    m_NextRun = #1/1/1900#

    'Read all rows in Schedules table. Process each. Mark any alarm.

    'Get the current due date and time in UTC internal format
    For Each dbrow As SyncDBLib.DBTables.SchedulesRow In cSyncDBAccess.Tables.Schedules.Rows
     ' Leaves without setting a next scan time; Finally still releases the lock and connection.
     If cMELRADEX.MELRADEX_TerminateProgram Then
      Exit Sub
     End If

     cSyncCommon.ScheduleId = dbrow.ScheduleId

     With dbrow
      'A deletion was requested: send the object change notice.
      If .Flags And DBTables.SchedulesRow.FlagsDef.DeleteReq Then

       If Not ObjectDeletedMessageSent Then
        SendObjChange(dbrow)
       End If

      ElseIf (.Flags And DBTables.SchedulesRow.FlagsDef.ChangeItemReq) = 0 _
      AndAlso (.Flags And DBTables.SchedulesRow.FlagsDef.ChangePwdReq) = 0 Then

       ' ToUniversalTime treats a value of Unspecified kind as local time and leaves a Utc value
       ' unchanged.
       Dim NextDue As DateTime = dbrow.NextExecution.ToUniversalTime

       If cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Processing Schedule Id={0}, Name={1}, NextExecution={2}, ScheduleStatus={3}, SchedServer={4}",
                                             .ScheduleId, .ScheduleName, .NextExecution, .Status, .SchedServer) & vbCrLf &
                               String.Format("LastStarted.ToLocalTime={0}, SchedulerUsed={1}",
                                             .LastStarted.ToLocalTime, .SchedulerUsed), True, True)
       End If

       'Validate the schedule is assigned to this server for processing
       Dim blnAssignToLocal As Boolean = False
       If .SchedServer.Length = 0 Then
        blnAssignToLocal = True
       ElseIf String.Compare(.SchedServer, cMELRADEX.MELRADEX_GetComputerName, True) = 0 Then
        blnAssignToLocal = True
       Else
        Dim blnFoundSchedServer As Boolean = False
        For Each ServerItem As MELRADEXServerItem In ServerSet.Servers
         If ServerItem.HasScheduler AndAlso ServerItem.ServerName.Equals(.SchedServer, StringComparison.InvariantCultureIgnoreCase) Then
          blnFoundSchedServer = True
          ' The named server keeps the schedule if its scheduler is running or PreferredServerReq
          ' is not set. This server takes it over only when that scheduler shows no busy process
          ' and the flag is set.
          If ServerItem.SchedBusyProcessId <> 0 OrElse (.Flags And DBTables.SchedulesRow.FlagsDef.PreferredServerReq) = 0 Then
           Exit For
          End If
          'Otherwise, this server is on line, but busy, and Preferred Server requested. Allow start here.
          blnAssignToLocal = True
          Exit For
         End If
        Next

        'Configured server is not active and not set to allow configured service to run other servers.
        'All we can do is assign to this server.
        If Not blnFoundSchedServer Then
         ' The named server has no scheduler in the set, so the schedule runs here.
         blnAssignToLocal = True
        End If
       End If

       'If ^we are not a schedule that is just started^ AND it is assigned to this solely to this server
       ' OR
       '        it has been waiting for a long time AND no one has picked it up,
       ' THEN,  start it process here.

       If Not IsJustStarted(dbrow) Then
        '"B" - Busy executing another run of this schedule, Don't assign to this server. Check again at next cycle.
        '"M" - Busy (either B or W) with a current monitor. Don't assign to this server. Check again at next cycle.
        '"R" - In repository.
        '"W" - Waiting for time elapse or monitor.
        If blnAssignToLocal Then
         Select Case .Status
          Case "W"
           '    Calculate the number missed.
           '    If we are way too old, treat as missed.
           If .ScheduleType > DBTables.SchedulesRow.ScheduleTypeEnum.Schedule Then
            If m_AllowedMonitors > 0 Then
             blnDataChanged = blnDataChanged Or RunJob(dbrow)
            Else
             'Too many monitors active. Do not start this one just yet. This monitor will start next.
             'This is an optimization strategy. We could start more if we spread the load out better
             'in which case get rid of this count variable.
             cMELRADEX.cMELRADEXLog.InsertMsg("Too many Monitors active. Monitor will not start yet. Schedule=" & .ScheduleName, True, True)
             iNormalSchedulesDue += 1
             ' Only lowers a pending retry time, never raises it.
             If m_NextRun > DateTime.UtcNow.AddMinutes(1) Then
              m_NextRun = DateTime.UtcNow.AddMinutes(1)
             End If
            End If
           ElseIf m_AllowedSchedules > 0 Then
            'Only run here if we do not have too many active schedulers
            If NextDue <= DateTime.UtcNow Then
             ' Example: due 10:00, now 10:06. 6 minutes is more than MaxAge, so the missed-job
             ' rules apply instead of RunJob.
             If DateTime.UtcNow.Subtract(NextDue) > MaxAge Then
              ProcessMissedJobs(intMissedOption, MaxMissedJobAge, NextDue, dbrow)
             Else
              'Here is where we actually mark a job to run next time.
              blnDataChanged = blnDataChanged Or RunJob(dbrow)
             End If
            Else
             SetNextRunTime(NextDue, True, dbrow)
            End If
           Else
            cMELRADEX.cMELRADEXLog.InsertMsg("Too many Job Packages active. Job Package will not start yet. Schedule=" & .ScheduleName, True, True)
            iNormalSchedulesDue += 1

            'But if others are going, set the next due.  The least important scheduier should run this job later.
            If iSchedulers > 1 Then
             If m_NextRun > DateTime.UtcNow.AddMinutes(1) Then
              m_NextRun = DateTime.UtcNow.AddMinutes(1)
             End If
            Else
             If m_NextRun > DateTime.UtcNow.AddMinutes(5) Then
              m_NextRun = DateTime.UtcNow.AddMinutes(5)
             End If
            End If
           End If

          Case "B", "M"
           'Missed because already busy. If monitor missed(but still waiting), set next run time.
           'If stuck busy then reset busy.
#Region "SyncBusy:Schedule"
           Dim busyMissed As New MELRADEXSyncBusy(cSyncCommon)

           Dim hadError As Boolean = False
           ' Status is read again after the reset. A row now back in W goes to RunJob or the
           ' missed-job path; any other status only sends a change notice.
           If busyMissed.ScheduleResetBusy(dbrow, False, hadError) Then
            If .Status = "W" Then
             If .ScheduleType > DBTables.SchedulesRow.ScheduleTypeEnum.Schedule Then
              'Here is where we actually mark a job to run next time.
              RunJob(dbrow)
             Else
              ProcessMissedJobs(intMissedOption, MaxMissedJobAge, NextDue, dbrow)
             End If
            Else
             SendObjChange(dbrow)
            End If
           End If

           If hadError Then
            'busy edit failed, error was detected
            blnDataChanged = True
            ' Setting blnDataChanged makes the Do loop re-read the whole table after a failed busy
            ' edit.
            Exit For
           End If
#End Region

          Case "R"
           'Missed because in repository. Force schedule next time.
           If m_AllowedSchedules > 0 OrElse .ScheduleType = DBTables.SchedulesRow.ScheduleTypeEnum.Monitor Then
            'Here is where we actually mark a job to run next time.
            blnDataChanged = blnDataChanged Or RunJob(dbrow)
           Else
            ' Too many schedules active. Start it up but don't bother scheduling jobs. It should be in the repository.
            cMELRADEX.cMELRADEXLog.InsertMsg("Too many Job Packages active. Job Package will not start yet. Schedule=" & .ScheduleName, True, True)
            iNormalSchedulesDue += 1
            'But if others are going, next due is no harm because nothing is due yet - we started it (or others did).
            If (iSchedulers > 1) Then
             If (m_NextRun > DateTime.UtcNow.AddMinutes(1)) Then
              m_NextRun = DateTime.UtcNow.AddMinutes(1)
             End If
            Else
             'But if no one is going, then set it up.  This one should run this schedule.
             If m_NextRun > DateTime.UtcNow.AddMinutes(5) Then
              m_NextRun = DateTime.UtcNow.AddMinutes(5)
             End If
            End If
           End If
         End Select
        Else
         'This schedule action is not assigned to this server.
         If .Status = "W" Then
          'Check missed time here
          If DateTime.UtcNow.Subtract(NextDue) > MaxAge AndAlso .ScheduleType = DBTables.SchedulesRow.ScheduleTypeEnum.Schedule Then
           cMELRADEX.MELRADEX_ErrClear()
           If .Flags And DBTables.SchedulesRow.FlagsDef.PreferredServerReq Then
            cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(300), .ScheduleName, MachineName.LocalMachine.ComputerName, .SchedServer), EventLogEntryType.Information, 0)
            blnDataChanged = blnDataChanged Or RunJob(dbrow)
           Else
            'Count this as an error if it is way past due and no one is starting it.
            cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(3607) & MELRADEX_Msg(3608), .ScheduleName, .SchedServer), EventLogEntryType.Warning, 0)
           End If
          Else
           SetNextRunTime(NextDue, False, dbrow)
          End If
         ElseIf (.Status = "B") OrElse (.Status = "M") Then
#Region "SyncBusy:Schedule:W"

          'missed start because busy.
          Dim busyMissed As New MELRADEXSyncBusy(cSyncCommon)

          Dim hadError As Boolean = False
          If busyMissed.ScheduleResetBusy(dbrow, False, hadError) Then

           If .Status = "W" Then
            If .ScheduleType > DBTables.SchedulesRow.ScheduleTypeEnum.Schedule Then
             'Here is where we actually mark a job to run next time.
             RunJob(dbrow)
            Else
             ProcessMissedJobs(intMissedOption, MaxMissedJobAge, NextDue, dbrow)
            End If
           Else
            SendObjChange(dbrow)
           End If
          End If

          If hadError Then
           'busy edit failed, error was detected
           blnDataChanged = True
           Exit For
          End If
#End Region
         End If 'should we monitor missed time
        End If 'should we run it here
       End If 'is it just now starting up

      End If 'is it marked busy
     End With 'readthedatabase
    Next

    ObjectDeletedMessageSent = True

    'If anything changed, start the cycle over to re-read the schedule table
    'so that all jobs that were due are picked up from up to date data.
   Loop While blnDataChanged

   'At this point, we went through the entire schedule table and made
   'no change at all. Check to see how many jobs could not run and set
   'the next alarm time so the scheduler can call us back soon enough.

   'Track the number of schedulers we have and if actively processing something
   'to get an idea of how frequently we can scan.
   'When only 1 scheduler is configured, and it is not actively doing stuff
   '  then we can scan every 30 minutes without worry.
   'Purge Entries in M_StartedSchedules that are older than 3 minutes.
   'This space should not be considered busy anymore.
   TimeCutoff1 = DateTime.UtcNow.AddMinutes(-3)

   SyncLock m_StartedSchedules
    Dim Key As Integer

    ' Runs by position from last to first while removing. Expired entries also stop counting as
    ' active in ComputeSchedulerBalancing.
    For Key = m_StartedSchedules.Count - 1 To 0 Step -1
     If m_StartedSchedules.Values(Key) < TimeCutoff1 Then
      'Entry is too old.
      m_StartedSchedules.Remove(m_StartedSchedules.Keys(Key))
     End If
    Next

    ' Five minutes when other schedulers exist or recent starts are pending, else thirty.
    If iSchedulers > 1 OrElse m_StartedSchedules.Count > 0 Then
     'Check every 5 minutes.
     NextAlarm = DateTime.UtcNow.AddMinutes(5)
    Else
     'Check every 30 minutes.
     NextAlarm = DateTime.UtcNow.AddMinutes(30)
    End If
   End SyncLock

   If m_NextRun < NextAlarm AndAlso m_NextRun <> #1/1/1900# Then
    'Scan again when the next run is due.
    NextAlarm = m_NextRun
   End If

   ' Example: now 10:00:00, next run 10:00:05 gives an alarm at 10:00:15. This is also the
   ' earliest time the early return above lets the next scan proceed.
   NextCoreLicCheck = DateTime.UtcNow.AddSeconds(15)
   If NextAlarm < NextCoreLicCheck Then
    NextAlarm = NextCoreLicCheck
   End If

   If cMELRADEX.cMELRADEXLog.LogIsActive Then
    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NextRun.ToLocalTime={0}, NextAlarm.ToLocalTime={1}, NumPendingStarts={2:n0}", m_NextRun.ToLocalTime, NextAlarm.ToLocalTime, iNormalSchedulesDue), True, True)
   End If

   SetNextScanTime(-1, NextAlarm)

  Catch ex As Exception
   ' The error is reported and swallowed; on this path no new scan time is set here.
   cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
  Finally
   'Wrap things up
   If fsLock IsNot Nothing Then
    ' Closing the lock file lets another scheduler scan; it runs on every exit path.
    fsLock.Close()
    fsLock.Dispose()
    fsLock = Nothing
   End If

   cAdoNet.CloseDB(False)
   cMELRADEX.MELRADEX_RoutinePop(intStartSpot)
  End Try
 End Sub

#End Region

End Class
