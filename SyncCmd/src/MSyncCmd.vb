' Runs one command-line pass that can start, stop or rescan synchronization jobs through remote
' scheduler services. It can also start and stop the local Windows services and perform
' maintenance tasks: a counter reset, adding default security and resetting server types. Main
' reads option flags and job names held in module fields, then runs each requested action in a
' fixed order. Most actions catch and report their own exceptions, so one failure does not end the
' run. Job actions refill typed tables through cSyncDBAccess and send a CommandRequest to a
' ComServiceItem chosen from ServerSet. The job-name fields are shared state: LaunchJobViaSched,
' StopRunningJob and FindRunningJob read them, while StartAllMonitors and StopAllJobs overwrite
' them for each schedule.
Imports SyncObjSecurityLib.SyncObjSecurity
Imports QuaroTo
Imports System.Runtime.InteropServices
Imports System.ServiceProcess

Module MSyncCmd
  ' objects could be marked as "friend" or private if
  '   other modules contained global/shared objects
  Friend cSyncCommon As SyncCommonLib.SyncCommon
  Friend cSyncDBAccess As SyncDBLib.SyncDBAccess
  Friend cAdoNet As MELRADEXDBLib4.MELRADEXAdoNet
  Friend WithEvents ServiceSet As MELRADEXComServiceSetLib.ComServiceSet
  ''' <summary>
  ''' Declared WithEvents so that ServerSet_ServerSet_LogEvent receives its log events. ServerSet
  ''' supplies the server list and the ComService items used to send commands, and Main's Finally
  ''' disposes it.
  ''' </summary>
  Friend WithEvents ServerSet As QuaroTo.MELRADEXServerSet
  Private Const ModuleName As String = "MSyncCmd"

  ''' <summary>
  ''' Names of the target relation, schedule or Real-Time Monitor. Routines pick the first non-empty
  ''' name, but the priority differs. DesignatedScheduler prefers schedule, then monitor, then
  ''' relation. StopRunningJob labels a monitor first. FindRunningJob and the command text in
  ''' LaunchJobViaSched check the relation first.
  ''' </summary>
  Friend m_RelationName As String
  Friend m_ScheduleName As String
  Friend m_MonitorName As String
  Friend m_ServiceServer As String
  ''' <summary>
  ''' Seconds to pause, multiplied by 1000 for MELRADEX_Sleep. The pause comes before starting a
  ''' single job or all monitors, and after a stop. Zero or a negative value skips it.
  ''' </summary>
  Friend m_parmWaitSeconds As Integer
  Friend m_UpdateAgent As Boolean
  Private m_FindData As ZendaTec.MELRADEXFindData
  Private m_FindMemberCount As Integer
  ''' <summary>
  ''' Action switches. Main checks them in this order: ClearKey, QResetName, SecurityAddKey,
  ''' ServicesStart, StartAll or StartJob, StopAll or StopJob, Rescan, UpdateAgent, ServicesStop.
  ''' StartAll wins over StartJob, and StopAll wins over StopJob.
  ''' </summary>
  Friend m_StartJob As Boolean = False
  Friend m_StartAll As Boolean = False
  Friend m_StopJob As Boolean = False
  Friend m_StopAll As Boolean = False
  Friend m_Rescan As Boolean = False
  Friend m_ServicesStart As Boolean = False
  Friend m_ServicesStop As Boolean = False
  ''' <summary>
  ''' String switches count as requested when they are non-empty. For m_QResetName, the value "*"
  ''' selects every server in ResetOSType.
  ''' </summary>
  Friend m_ClearKey As String = ""
  Friend m_SecurityAddKey As String = ""
  Friend m_UpdateSourceAgent As String = ""
  Friend m_UpdateDestAgent As String = ""
  Friend m_QResetName As String = ""

  ''' <summary>
  ''' Builds the shared cMELRADEX, lets AppInit prepare the run, then performs each requested
  ''' action. Finally tears down ServerSet, cSyncCommon, cAdoNet, ServiceSet and cMELRADEX in that
  ''' order, whatever the outcome, after first setting MELRADEX_TerminateProgram.
  ''' </summary>
  Sub Main()

    Dim cAppInitialize As New AppInitialize
    Try
      cMELRADEX = New DorleTra.MELRADEXCommon("SureSync", DorleTra.MELRADEXCommon.ProductIds.SureSync, MELRADEX_ProductVersion, MELRADEX_AssemblyFileVersion, False, DorleTra.MELRADEXCommon.MELRADEXProgramIds.SyncCmd)
      ' Switches the product name and id when the alternate product's executable is present in
      ' AppPath. Later log and message text then uses that identity.
      If System.IO.File.Exists(AppPath & "MigratePro.exe") Then
        cMELRADEX.ProductName = "MigratePro"
        cMELRADEX.MELRADEX_ProductId = DorleTra.MELRADEXCommon.ProductIds.MigratePro
      End If
      ' The trace log file name carries no date. It is the product trace prefix followed by the
      ' program name.
      cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
      cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.ProductTracePrefix & "SyncCmd"

      Dim Schedule As MELRADEXComServiceSetLib.ComServiceItem
      Dim ScheduleId As Integer
      Dim RelationId As Integer
      Dim FolderId As Integer
      Dim JobId As Guid

      ' Exit Try still runs the Finally cleanup. The action flags and names are read only after
      ' AppInit returns True.
      If Not cAppInitialize.AppInit() Then Exit Try

      If Len(m_ClearKey) > 0 Then
        ClearSerialCounters(m_ClearKey)
      End If

      If Len(m_QResetName) > 0 Then
        ResetOSType()
      End If

      If Len(m_SecurityAddKey) > 0 Then
        AddDefaultSecurity(m_SecurityAddKey)
      End If

      If m_ServicesStart Then
        ServicesStart()
      End If

      If m_StartAll Then
        StartAllMonitors()

      ElseIf m_StartJob Then
        ' wait next if requested
        If m_parmWaitSeconds > 0 Then
          cMELRADEX.MELRADEX_Sleep(m_parmWaitSeconds * 1000)
        End If

        ' start the job
        Schedule = DesignatedScheduler()
        If Schedule IsNot Nothing Then
          ' start job via designated schedule.  
          LaunchJobViaSched(Schedule)
        End If
      End If

      If m_StopAll Then
        StopAllJobs()

      ElseIf m_StopJob Then
        ' find job to be stopped and stop the job
        Schedule = FindRunningJob(JobId, FolderId, ScheduleId, RelationId)
        If JobId <> Guid.Empty Then
          ' Waiting happens only after the service accepted the stop command. A relation job is
          ' polled by RelationId; otherwise the schedule is polled by ScheduleId.
          If StopRunningJob(Schedule, JobId, FolderId, ScheduleId, RelationId) Then
            ' wait until job is in status of not busy
            WaitForJobToStop(ScheduleId, RelationId)

            ' wait next if requested
            If m_parmWaitSeconds > 0 Then
              cMELRADEX.MELRADEX_Sleep(m_parmWaitSeconds * 1000)
            End If
          End If
        End If
      End If

      ' Runs after any stop above. If the stopped job left its busy state within the wait,
      ' FindRunningJob reports it as idle, and its USN control rows are reset instead of a rescan
      ' command being sent.
      If m_Rescan Then
        RescanFiles()
      End If

      If m_UpdateAgent Then
        UpdateAgentService()
      End If

      'stop other services if requested
      If m_ServicesStop Then
        ServicesStop()
      End If

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
    Finally
      ' Set first, before the shared objects below are disposed.
      cMELRADEX.MELRADEX_TerminateProgram = True

      If ServerSet IsNot Nothing Then
        ServerSet.Dispose()
        ServerSet = Nothing
      End If

      cSyncCommon.Dispose()
      cSyncCommon = Nothing

      If cAdoNet IsNot Nothing Then
        cAdoNet.CloseDB()
        cAdoNet.Dispose()
        cAdoNet = Nothing
      End If

      If ServiceSet IsNot Nothing Then
        ServiceSet.Dispose()
        ServiceSet = Nothing
      End If

      If cAppInitialize IsNot Nothing Then
        cAppInitialize = Nothing
      End If

      cMELRADEX.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' Polls once per second for up to 30 seconds, refilling the relation or schedule table each
  ''' time. Returns as soon as BusyProcessId reads 0; on timeout it returns with no message.
  ''' Exceptions are attached to the error context and rethrown to Main's handler.
  ''' </summary>
  Private Sub WaitForJobToStop(ScheduleId As Integer, RelationId As Integer)
    Dim iRoutine As Integer

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".WaitForJobToStop", -2)

      Dim StopTime As Date = Date.UtcNow.AddSeconds(30)
      While Date.UtcNow < StopTime
        cMELRADEX.MELRADEX_Sleep(1000)
        ' A nonzero RelationId counts as True, so relation jobs are read from RelationRoots and
        ' schedule jobs (RelationId 0) from Schedules.
        If RelationId Then
          cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots)
          With cSyncDBAccess.Tables.RelationRoots.FindByRelationId(RelationId)
            ' exit when job is not busy
            If .BusyProcessId = 0 Then Exit While
          End With

        Else
          cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)
          With cSyncDBAccess.Tables.Schedules.FindByScheduleId(ScheduleId)
            ' exit when job is not busy
            If .BusyProcessId = 0 Then Exit While
          End With

        End If
      End While

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw

    Finally
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Sub

  ''' <summary>
  ''' Stops every schedule whose Status is B or M and that has a BusyAgentId. It then waits up to 30
  ''' s for those schedules to leave both states, followed by the optional pause. The count logged
  ''' in Finally is the number of stop commands accepted, not of jobs confirmed stopped.
  ''' </summary>
  Private Sub StopAllJobs()
    Dim iRoutine As Integer
    Dim StopTime As Date
    Dim nStopped As Integer
    Dim ListJobs As List(Of Integer)

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StopAllJobs", -2)

      ' don't open in transaction since will be executing a 
      '   long length command
      cAdoNet.OpenDatabase("")
      ' turn off constraints to eliminate any problems with access to related tables. 
      cSyncDBAccess.Tables.EnforceConstraints = False
      ' The adapter must be initialized before the first Fill; the refills in the wait loop below
      ' reuse it.
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)

      ListJobs = New List(Of Integer)
      For Each Schedule As SyncDBLib.DBTables.SchedulesRow In cSyncDBAccess.Tables.Schedules.Rows
        If Schedule.Status = "B" OrElse Schedule.Status = "M" Then
          If Schedule.Status = "B" OrElse Schedule.Status = "M" Then
            If Not Schedule.IsBusyAgentIdNull Then
              ' BusyAgentId holds "serverKey|jobGuid". The first part selects the ServerSet item
              ' and the second part is parsed as the job Guid; for example "3|{guid}" targets
              ' ServerSet.Item(3).
              Dim aBusyAgentId As String() = Schedule.BusyAgentId.Split("|")
              Dim Sched As QuaroTo.MELRADEXServerItem = ServerSet.Item(CInt(aBusyAgentId(0)))
              Dim JobId As Guid = New Guid(aBusyAgentId(1))

              ' The shared name fields are overwritten for each job so that StopRunningJob labels
              ' its messages, with ScheduleType 1 labelled as a Real-Time Monitor. After the loop
              ' they hold the last schedule's names, which later steps in Main read.
              m_RelationName = ""
              If Schedule.ScheduleType = 1 Then
                m_ScheduleName = ""
                m_MonitorName = Schedule.ScheduleName
              Else
                m_ScheduleName = Schedule.ScheduleName
                m_MonitorName = ""
              End If
              ' Passing RelationId 0 makes both the rights check and the stop command
              ' schedule-scoped.
              If StopRunningJob(Sched.ComService, JobId, Schedule.DesktopFolderId, Schedule.ScheduleId, 0) Then
                nStopped += 1   ' increment count 
                ListJobs.Add(Schedule.ScheduleId) ' save schedule id
              End If
            End If
          End If
        End If
      Next

      ' Exit Try skips the wait and the pause, but Finally still closes the database and logs "0
      ' jobs stopped".
      If nStopped = 0 Then Exit Try

      ' wait until all jobs are in a status of not busy
      StopTime = Date.UtcNow.AddSeconds(30)
      ' An id leaves ListJobs once its schedule's status is no longer B or M. The loop also ends
      ' after 30 s, even if some ids remain.
      While ListJobs.Count > 0 AndAlso Date.UtcNow < StopTime
        cMELRADEX.MELRADEX_Sleep(1000)
        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)
        For Each Schedule As SyncDBLib.DBTables.SchedulesRow In cSyncDBAccess.Tables.Schedules.Rows
          If ListJobs.Contains(Schedule.ScheduleId) AndAlso
              Schedule.Status <> "B" AndAlso Schedule.Status <> "M" Then
            ListJobs.Remove(Schedule.ScheduleId)
          End If
        Next
      End While

      If nStopped > 0 AndAlso m_parmWaitSeconds > 0 Then
        cMELRADEX.MELRADEX_Sleep(m_parmWaitSeconds * 1000)
      End If

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "Unable to stop all jobs. ", "", MsgBoxStyle.Critical)
    Finally
      ' The shared cAdoNet is closed but kept for the later steps in the same run.
      If cAdoNet IsNot Nothing Then
        cAdoNet.CloseDB()
      End If

      cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} jobs stopped. ", nStopped), True)
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Sub

  ''' <summary>
  ''' Launches every schedule of type 1 whose status is neither B nor M. The server is chosen by the
  ''' same rules as DesignatedScheduler but without its wait: the named server, or else the first
  ''' server with a scheduler and a nonzero SchedBusyProcessId. A schedule whose server cannot be
  ''' chosen is logged and skipped, and nLaunched counts the launch requests sent.
  ''' </summary>
  Private Sub StartAllMonitors()
    Dim iRoutine As Integer
    Dim StopTime As Date
    Dim nLaunched As Integer

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StartAllMonitors", -2)

      ' wait next if requested
      If m_parmWaitSeconds > 0 Then
        cMELRADEX.MELRADEX_Sleep(m_parmWaitSeconds * 1000)
      End If

      ' don't open in transaction since will be executing a 
      '   long length command
      cAdoNet.OpenDatabase("")
      cSyncDBAccess.Tables.EnforceConstraints = False
      StopTime = Date.UtcNow
      StopTime.AddSeconds(30)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)

      For Each Schedule As SyncDBLib.DBTables.SchedulesRow In cSyncDBAccess.Tables.Schedules.Rows
        With Schedule
          If .Status <> "B" AndAlso .Status <> "M" _
            AndAlso .ScheduleType = 1 Then

            Dim bServerRequired As Boolean
            ' Len of a non-empty name is nonzero and counts as True. Bit 64 clear means the server
            ' must be online: Flags 65 gives 65 And 64 = 64, so not required; Flags 1 gives 0, so
            ' required.
            If Len(.SchedServer) Then
              ' examine if schedule server is required to be online. 
              bServerRequired = ((.Flags And 64) = 0)
            Else
              bServerRequired = False
            End If

            ' attempt to get the servers status server.  This server is used to 
            '  send status exchange commands to the many servers and agents. 

            Dim Server As MELRADEXServerItem = Nothing
            ' if schedule has a designated server defined, attempt to use that server.  Wait for it online. 
            If Len(Schedule.SchedServer) > 0 Then
              ' Names are compared case-insensitively with the invariant culture.
              For Each SvrItem As MELRADEXServerItem In ServerSet.Servers
                ' note: if more than one server has the same server name, then too bad. 
                If SvrItem.ServerName.Equals(Schedule.SchedServer, StringComparison.InvariantCultureIgnoreCase) Then
                  Server = SvrItem
                  Exit For
                End If
              Next

              ' When the named server is optional and not found, Server stays Nothing and the
              ' schedule falls through to any available scheduler below.
              If bServerRequired AndAlso Server Is Nothing Then
                cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(3982), Schedule.ScheduleName) &
                                  String.Format(MELRADEX_Msg(3361), Schedule.SchedServer),
                                  EventLogEntryType.Warning)
                Continue For

              End If
            End If

            ' if schedule server is not defined, then launch the schedule on any available scheduler. 
            ' pick the first available scheduler. 
            If Server Is Nothing Then
              For Each SvrItem As MELRADEXServerItem In ServerSet.Servers
                With SvrItem
                  ' scheduler is ready for launching when the schedule service
                  '   is not busy and it is not in the process of stopping
                  If .HasScheduler AndAlso .SchedBusyProcessId Then
                    Server = SvrItem
                    Exit For
                  End If
                End With
              Next

              ' With no scheduler available, only this schedule is logged and skipped; the loop
              ' goes on to the next one.
              If Server Is Nothing Then
                ' scheduler not found. 
                cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(3982), Schedule.ScheduleName) &
                                  MELRADEX_Msg(3362),
                                  EventLogEntryType.Warning)
                Continue For
              End If
            End If

            ' let the scheduler know which monitor it needs to start
            ' found scheduler to start job.  
            '   get correct schedule service
            Dim SchedService As MELRADEXComServiceSetLib.ComServiceItem = ServiceSet.FindOrCreateServiceItem(Server.ServerName, "", MELRADEXEnumLib.MFTEnums.AgentConfig_Flags.Scheduler)

            ' Setting only the monitor name makes LaunchJobViaSched build a /M argument for this
            ' schedule.
            m_MonitorName = Schedule.ScheduleName
            m_ScheduleName = ""
            m_RelationName = ""

            ' The launch result is not checked, so nLaunched counts requests sent, including ones
            ' whose service reported an error in ExData.
            LaunchJobViaSched(SchedService) ' launch the schedule via existing scheduler 
            nLaunched += 1 ' increment count on the schedules that are successfully started
          End If
        End With
      Next

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "Unable to start all Real-Time Monitors. ", "", MsgBoxStyle.Critical)
    Finally
      ' The shared cAdoNet is closed but kept for the later steps in the same run.
      If cAdoNet IsNot Nothing Then
        cAdoNet.CloseDB()
      End If

      cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} jobs started. ", nLaunched), True)
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the scheduler ComServiceItem on which to launch the job named in the shared fields, or
  ''' Nothing after logging a warning. A schedule or monitor name supplies its SchedServer and the
  ''' online-required flag; a relation name has no designated server. Without a usable designated
  ''' server, it checks ServerSet once per second, for up to 15 seconds, for an available scheduler.
  ''' </summary>
  Private Function DesignatedScheduler() As MELRADEXComServiceSetLib.ComServiceItem
    Dim iRoutine As Integer
    Dim sMsg As String
    Dim Schedule As SyncDBLib.DBTables.SchedulesRow
    Dim sSchedServer As String
    Dim bServerRequired As Boolean
    Dim ComServer As QuaroTo.MELRADEXServerItem

    DesignatedScheduler = Nothing
    sMsg = ""                               ' warning message
    ComServer = Nothing

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DesignatedScheduler", -2)

      ' don't open in transaction since will be executing a 
      '   long length command
      cAdoNet.OpenDatabase("")
      cSyncDBAccess.Tables.EnforceConstraints = False
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules, True)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)

      sSchedServer = ""

      ' attempt to get the existing servers designated scheduler or the servers 
      '   status server.  This server is used to send status exchange commands 
      '   to the many servers and agents. 
      If Len(m_ScheduleName) > 0 Then
        Dim s As String = m_ScheduleName
        Dim aScheds As SyncDBLib.DBTables.SchedulesRow() = _
            cSyncDBAccess.Tables.Schedules.Select("ScheduleName = '" & Replace(m_ScheduleName, "'", "''") & "'")
        If aScheds.Length > 0 Then
          Schedule = aScheds(0)
          sSchedServer = Schedule.SchedServer
          ' examine if schedule server is required to be online. 
          If Len(sSchedServer) Then
            bServerRequired = ((Schedule.Flags And 64) = 0)
          Else
            bServerRequired = False
          End If
        End If

      ElseIf Len(m_MonitorName) > 0 Then
        Dim s As String = m_MonitorName
        Dim aScheds As SyncDBLib.DBTables.SchedulesRow() = _
            cSyncDBAccess.Tables.Schedules.Select("ScheduleName = '" & Replace(m_MonitorName, "'", "''") & "'")
        If aScheds.Length > 0 Then
          Schedule = aScheds(0)
          sSchedServer = Schedule.SchedServer
          ' examine if schedule server is required to be online. 
          If Len(sSchedServer) Then
            bServerRequired = ((Schedule.Flags And 64) = 0)
          Else
            bServerRequired = False
          End If
        End If

      ElseIf Len(m_RelationName) > 0 Then
        Dim s As String = m_RelationName
        ' only support relation if a schedule is not found. 
        sSchedServer = ""
        bServerRequired = False
      End If

      ' if schedule has a designated server defined, attempt to use that server.  Wait for it online. 
      ComServer = Nothing
      If Len(sSchedServer) > 0 Then
        For Each server As MELRADEXServerItem In ServerSet.Servers
          ' note: if more than one server has the same server name, then too bad. 
          If server.ServerName.Equals(sSchedServer, StringComparison.InvariantCultureIgnoreCase) Then
            ComServer = server
            Exit For
          End If
        Next

        ' A required server that is absent ends the search with Nothing; an optional one falls
        ' back to any scheduler.
        If bServerRequired AndAlso ComServer Is Nothing Then
          cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(3361), sSchedServer), EventLogEntryType.Warning)
          Exit Try
        End If
      End If


      ' if schedule server is not defined, then launch the schedule on any available scheduler. 
      ' wait up to 15 seconds to find an available scheduler. 
      If ComServer Is Nothing Then
        Dim StopTime As Date = Date.UtcNow.AddSeconds(15)
        ' Each pass refills Schedules and then scans ServerSet's items. The loop ends early when
        ' no server has a scheduler at all, and otherwise sleeps one second between passes until a
        ' server is picked or time runs out.
        While Date.UtcNow < StopTime
          ' wait while looking for available scheduler to launch the job
          cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)

          Dim bSchedFound As Boolean = False       ' at least one scheduler was found

          ' find an available scheduler
          For Each server As MELRADEXServerItem In ServerSet.Servers
            With server
              ' scheduler is ready for launching when the schedule service
              '   is not busy and it is not in the process of stopping
              If .HasScheduler Then
                bSchedFound = True
                If .SchedBusyProcessId Then
                  ComServer = server
                  Exit For
                End If
              End If
            End With
          Next

          ' no schedulers available, exit loop
          If Not bSchedFound Then
            Exit While
          End If

          cMELRADEX.MELRADEX_Sleep(1000)
        End While

        If ComServer Is Nothing Then
          ' scheduler not found.
          cMELRADEX.MELRADEX_LogEvent(MELRADEX_Msg(3362), EventLogEntryType.Warning)
          Exit Try
        End If
      End If

      ' found scheduler to start job.  
      '   get correct schedule service
      '   successfully found a scheduler - start the job
      DesignatedScheduler = ServiceSet.FindOrCreateServiceItem(ComServer.ServerName, "", MELRADEXEnumLib.MFTEnums.AgentConfig_Flags.Scheduler)

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
    Finally
      ' The database is closed on every exit path, including the early Exit Try returns above.
      cAdoNet.CloseDB()
      ' display only a maximum of one message at a time
      If Len(sMsg) > 0 Then
        cMELRADEX.MELRADEX_LogEvent(sMsg, EventLogEntryType.Warning)
      End If

      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Function

  ''' <summary>
  ''' Finds the named job and, when it is running, returns its server's ComService and sets JobId.
  ''' All ByRef outputs are reset first. FolderId, plus ScheduleId or RelationId, are filled as soon
  ''' as the row is found, even when the job is idle; RescanFiles relies on this. A relation name is
  ''' checked before schedule or monitor names.
  ''' </summary>
  Private Function FindRunningJob(ByRef JobId As Guid, ByRef FolderId As Integer,
                                  ByRef ScheduleId As Integer, ByRef RelationId As Integer) As MELRADEXComServiceSetLib.ComServiceItem
    Dim iRoutine As Integer
    Dim sName As String = ""
    Dim Schedule As SyncDBLib.DBTables.SchedulesRow

    FindRunningJob = Nothing
    JobId = Guid.Empty
    FolderId = 0
    ScheduleId = 0
    RelationId = 0

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FindRunningJob", -2)

      ' don't open in transaction since will be executing a 
      '   long length command
      cAdoNet.OpenDatabase("")
      cSyncDBAccess.Tables.EnforceConstraints = False

      If Len(m_RelationName) > 0 Then
        sName = m_RelationName

        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, True)
        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots)
        Dim aRelations As SyncDBLib.DBTables.RelationRootsRow() = _
            cSyncDBAccess.Tables.RelationRoots.Select("RelationName = '" & Replace(m_RelationName, "'", "''") & "'")
        If aRelations.Length = 0 Then
          Exit Try
        End If

        With aRelations(0)
          FolderId = .DesktopFolderId
          RelationId = .RelationId
          ' A relation counts as running only with a nonzero BusyProcessId and a non-null
          ' BusyAgentId.
          If .BusyProcessId = 0 OrElse .IsBusyAgentIdNull Then
            Exit Try
          End If

          ' extract the job id of the busy process,.Split("|")
          Dim aBusyAgentId As String() = .BusyAgentId.Split("|")
          ' The value must split into exactly two parts with a numeric first part, or the job is
          ' treated as not running. For example, "3|{guid}" passes, but "3" or "x|{guid}" does
          ' not.
          If aBusyAgentId.Length <> 2 OrElse Not IsNumeric(aBusyAgentId(0)) Then
            Exit Try
          End If

          Dim Sched As QuaroTo.MELRADEXServerItem = ServerSet.Item(CInt(aBusyAgentId(0)))
          FindRunningJob = Sched.ComService
          JobId = New Guid(aBusyAgentId(1))

        End With

      Else

        If Len(m_ScheduleName) > 0 Then
          sName = m_ScheduleName
        ElseIf Len(m_MonitorName) > 0 Then
          sName = m_MonitorName
        End If

        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules, True)
        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)
        Dim aScheds As SyncDBLib.DBTables.SchedulesRow() = _
            cSyncDBAccess.Tables.Schedules.Select("ScheduleName = '" & Replace(sName, "'", "''") & "'")
        If aScheds.Length = 0 Then
          Exit Try
        End If

        With aScheds(0)
          FolderId = .DesktopFolderId
          ScheduleId = .ScheduleId
          ' AndAlso binds tighter than OrElse, so this exits when the status is neither B nor M,
          ' or when BusyAgentId is null.
          If .Status <> "B" AndAlso .Status <> "M" _
              OrElse .IsBusyAgentIdNull Then
            Exit Try
          End If

          ' extract the job id of the busy process,.Split("|")
          Dim aBusyAgentId As String() = .BusyAgentId.Split("|")
          If aBusyAgentId.Length <> 2 OrElse Not IsNumeric(aBusyAgentId(0)) Then
            Exit Try
          End If

          If .Status <> "B" AndAlso .Status <> "M" Then
            Exit Try
          End If

          FindRunningJob = ServerSet.Item(CInt(aBusyAgentId(0))).ComService
          JobId = New Guid(aBusyAgentId(1))
        End With
      End If

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, String.Format("Error while trying to locate running Job '{0}'. ", sName), "", MsgBoxStyle.Critical)
    Finally
      cAdoNet.CloseDB()

      ' The not-found warning is suppressed when a rescan was requested, because RescanFiles
      ' handles a job that is not running through its own path.
      If JobId = Guid.Empty AndAlso Not m_Rescan Then
        'display only a maximum of one message at a time
        cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(5036), sName) & MELRADEX_Msg(3364), EventLogEntryType.Warning)
      End If
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Function

  ''' <summary>
  ''' Sends a LaunchScheduler command whose text names the job, the local computer and the current
  ''' user. An error returned in ExData is logged as a warning, and exceptions are reported here
  ''' rather than thrown to the caller.
  ''' </summary>
  Public Function LaunchJobViaSched(StatusServer As MELRADEXComServiceSetLib.ComServiceItem) As Boolean
    Dim iRoutine As Integer
    Dim sName As String = ""

    iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LaunchJobViaSched", -2)

    Try
      LaunchJobViaSched = False

      If Len(m_ScheduleName) > 0 Then
        sName = m_ScheduleName
      ElseIf Len(m_MonitorName) > 0 Then
        sName = m_MonitorName
      ElseIf Len(m_RelationName) > 0 Then
        sName = m_RelationName
      End If

      ' construct parameter set 
      Dim sb As New System.Text.StringBuilder
      With sb
        ' The relation name takes priority in the command text, although sName above prefers the
        ' schedule name. Embedded double quotes are doubled: a schedule named a"b yields /S"a""b".
        If Len(m_RelationName) > 0 Then
          .Append(" /R""") : .Append(Replace(m_RelationName, """", """""")) : .Append("""")
          sName = "Relation """ & m_RelationName & """" ' redefine the name of the schedule which is being started
        ElseIf Len(m_ScheduleName) > 0 Then
          .Append(" /S""") : .Append(Replace(m_ScheduleName, """", """""")) : .Append("""")
          sName = "Schedule """ & m_ScheduleName & """" ' redefine the name of the schedule which is being started
        ElseIf Len(m_MonitorName) > 0 Then
          .Append(" /M""") : .Append(Replace(m_MonitorName, """", """""")) : .Append("""")
          sName = "Real-Time Monitor """ & m_MonitorName & """" ' redefine the name of the schedule which is being started
        End If
        .Append(" /C""") : .Append(DorleTra.MachineName.LocalMachine.ComputerName) : .Append("""")
        .Append(" /U""") : .Append(Environment.UserDomainName & "\" & Environment.UserName) : .Append("""")
      End With

      Dim CmdRequest As New ZendaTec.CommandRequest
      CmdRequest.CommandText = sb.ToString
      CmdRequest.CommandType = ZendaTec.CommandRequest.CommandTypes.LaunchScheduler
      ' The job is identified only by name in CommandText, so the ids stay zero and JobId stays
      ' empty.
      CmdRequest.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
      CmdRequest.FolderId = 0
      CmdRequest.JobId = Guid.Empty
      CmdRequest.PermissionsGranted = MELRADEXEnumLib.MELRADEXEnums.PermissionGrantedFlags.None
      CmdRequest.RelationId = 0
      CmdRequest.RequestorGroups = SecurityUserGroups
      CmdRequest.ScheduleId = 0

      ' After the call, ExData is checked for an error returned by the service.
      StatusServer.StatusSendCommand(CmdRequest)
      If CmdRequest.ExData IsNot Nothing Then
        Dim ex As DorleTra.MELRADEXExceptionData = CmdRequest.ExData
        cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(5038), sName, StatusServer.DisplayName) & vbCrLf &
                          ex.Message, EventLogEntryType.Warning)
      End If
    Catch ex As Exception
      MELRADEX_AssertNotify(ex, String.Format("Unable to start Job '{0}' on '{1}'. ", sName, StatusServer.DisplayName), "", MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Function

  ''' <summary>
  ''' Sends a StopJobPackage command for JobId to StatusServer, after checking that the requester's
  ''' groups hold the Stop right on the folder, schedule or relation. Returns True only when the
  ''' command came back without ExData. A denied right, a returned error or an exception all give
  ''' False.
  ''' </summary>
  Public Function StopRunningJob(StatusServer As MELRADEXComServiceSetLib.ComServiceItem,
                                 JobId As Guid, FolderId As Integer, ScheduleId As Integer,
                                 RelationId As Integer) As Boolean
    Dim iRoutine As Integer
    Dim sName As String

    iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StopRunningJob", -2)

    Try
      sName = ""

      If Len(m_MonitorName) > 0 Then
        sName = "Real-Time Monitor """ & m_MonitorName & """"
      ElseIf Len(m_ScheduleName) > 0 Then
        sName = "Schedule """ & m_ScheduleName & """"
      ElseIf Len(m_RelationName) > 0 Then
        sName = "Relation """ & m_RelationName & """"
      End If

      ' cObjSecurity is evaluated first; on its first use it loads the Security table that is then
      ' passed as an argument.
      If Not cObjSecurity.EffectiveRights(FolderId, ScheduleId, RelationId, cSyncDBAccess.Tables.Security,
          True, SecurityUserGroups).HasFlag(MELRADEXEnumLib.MELRADEXEnums.PermissionGrantedFlags.Stop) Then
        cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(5040), sName, StatusServer.DisplayName), EventLogEntryType.Warning)
        Exit Try
      End If

      Dim CmdRequest As New ZendaTec.CommandRequest
      CmdRequest.CommandText = ""
      CmdRequest.CommandType = ZendaTec.CommandRequest.CommandTypes.StopJobPackage
      CmdRequest.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
      CmdRequest.FolderId = FolderId
      CmdRequest.JobId = JobId
      CmdRequest.PermissionsGranted = MELRADEXEnumLib.MELRADEXEnums.PermissionGrantedFlags.None
      CmdRequest.ProgramType = cMELRADEX.MELRADEXProgramId
      CmdRequest.RelationId = RelationId
      CmdRequest.RequestorGroups = SecurityUserGroups
      CmdRequest.ScheduleId = ScheduleId

      StatusServer.StatusSendCommand(CmdRequest)
      If CmdRequest.ExData IsNot Nothing Then
        Dim ex As DorleTra.MELRADEXExceptionData = CmdRequest.ExData
        cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(5041), sName, StatusServer.DisplayName) & vbCrLf &
                          ex.Message, EventLogEntryType.Warning)
      Else
        cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(5042), sName, StatusServer.DisplayName),
                          EventLogEntryType.Information)
        Return True
      End If

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, String.Format("Unable to stop Job Package '{0}' on '{1}'. ", sName, StatusServer.DisplayName), "", MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Function

  ''' <summary>
  ''' Accepts the clear key only when it is numeric and equals the Register7 value from Options.xml,
  ''' or the built-in default when the ProductId 0 row has none. It then rotates Register7, runs the
  ''' license display with the user interface suppressed, and saves the file. When Options.xml does
  ''' not exist, the success message is shown and nothing is changed.
  ''' </summary>
  Private Sub ClearSerialCounters(ClearKey As String)
    Dim iRoutine As Integer

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ClearSerialCounters", -2)

      If Not IsNumeric(ClearKey) Then
        cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEX_Msg(3981), ClearKey))
        Exit Try
      End If

      Dim sOptions As String = cMELRADEX.SharedDataFolderForProductVersion & "Options.xml"
      If System.IO.File.Exists(sOptions) Then
        ' The columns are declared before ReadXml so values load with these types, and ProductId
        ' can serve as the primary key that Rows.Find uses.
        Dim dtOptions As New DataTable("Options")
        With dtOptions
          .Columns.Add("MaxWarnErrors", GetType(System.Int32))
          .Columns.Add("MaxSevereErrors", GetType(System.Int32))
          .Columns.Add("UITraceFolder", GetType(System.String))
          .Columns.Add("TraceUserInterface", GetType(System.Boolean))
          .Columns.Add("ProductId", GetType(System.Int32))
          .Columns.Add("Register5", GetType(System.String))
          .Columns.Add("Register7", GetType(System.Int32))
          .PrimaryKey = New DataColumn() {.Columns("ProductId")}
          .ReadXml(sOptions)

          ' Rows.Find(0) looks up the ProductId 0 row by primary key. When that row is absent a
          ' new one is added, so the write below always has a row to update.
          Dim drCurent As DataRow = .Rows.Find(0)
          Dim iRegister7 As Integer = 387265
          If drCurent IsNot Nothing Then
            If Not IsDBNull(drCurent("Register7")) Then iRegister7 = CInt(drCurent("Register7"))
          Else
            drCurent = .NewRow
            drCurent("ProductId") = 0
            .Rows.Add(drCurent)
          End If

          If CInt(ClearKey) <> iRegister7 Then
            cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEX_Msg(3981), ClearKey))
            Exit Try
          End If

          ' Moves the last two digits to the front and adds the middle three digits. For 123456:
          ' "56" & "1234" gives 561234, plus 345 gives 561579. ToString("000000") pads small
          ' values, so 42 becomes "000042".
          Dim s As String = iRegister7.ToString("000000")
          iRegister7 = CInt(s.Substring(4) & s.Substring(0, 4)) + CInt(s.Substring(2, 3))
          drCurent("Register7") = iRegister7

          ' The database is closed and NoUserInterface is set before the license object runs
          ' DisplayActive with the shared objects.
          cAdoNet.CloseDB()
          cMELRADEX.NoUserInterface = True
          Dim cUserInterface As New SyncLicenseLib.SyncLicense(cMELRADEX, cSyncCommon, ServiceSet, ServerSet, Nothing)
          cUserInterface.DisplayActive()
          cUserInterface.Dispose()
          .AcceptChanges()

          ' Writes to a .tmp file first, then deletes and replaces Options.xml. An exception
          ' during the write leaves the original file in place.
          Dim sTempFile As String = sOptions & ".tmp"
          If System.IO.File.Exists(sTempFile) Then System.IO.File.Delete(sTempFile)
          MELRADEXDBLib4.MELRADEXAdoNet.ForceAllUTCTimes(dtOptions)
          .WriteXml(sTempFile, XmlWriteMode.IgnoreSchema)

          If System.IO.File.Exists(sOptions) Then System.IO.File.Delete(sOptions)
          System.IO.File.Move(sTempFile, sOptions)
        End With
        dtOptions.Dispose()
        dtOptions = Nothing
      End If

      cMELRADEX.MELRADEXMsgBox(MELRADEX_Msg(3868))
    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "Unable to clear serial counters. ", "", MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Sub

  'class to create a string indexed collection of files
  Private Class FileDataCollection
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ZendaTec.MELRADEXFindDataMember)
    ''' <summary>
    ''' Each member's key is its FileName. KeyedCollection rejects a second member with the same
    ''' key, and the default string comparer makes the keys case-sensitive.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As ZendaTec.MELRADEXFindDataMember) As String
      Return item.FileName
    End Function
  End Class

  ''' <summary>
  ''' Handles three key forms. "?" shows the database GUID and copies it to the clipboard. A key
  ''' starting with "{" computes and shows the numeric key for that GUID and an optional date that
  ''' follows the closing brace. Any other key is checked against the keys for the database GUID
  ''' over the last seven days, and only a match adds default security.
  ''' </summary>
  Private Sub AddDefaultSecurity(Key As String)
    Dim iRoutine As Integer
    Dim sGuid As String
    Dim IDate As Date = Date.Today

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AddDefaultSecurity", -2)

      ' The special literal key and the brace form require the caller's group list, lower-cased,
      ' to contain the group text tested below. The "?" and numeric forms skip this check.
      If String.Equals(Key, "SPI", StringComparison.OrdinalIgnoreCase) OrElse Key.StartsWith("{") Then
        If cObjSecurity.GetUserGroups.ToLower.IndexOf("spi-intranet/suresync tech") < 0 Then
          cMELRADEX.MELRADEXMsgBox(MELRADEX_Msg(3749))
          Exit Try
        End If
      End If

      If Key = "?" Then
        sGuid = cSyncCommon.GetDatabaseGUID(False)
        System.Windows.Forms.Clipboard.SetText(sGuid)
        cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEX_Msg(3750), sGuid) & _
            MELRADEX_Msg(3751) & MELRADEX_Msg(3752))
        Exit Try

      ElseIf Key.StartsWith("{") Then
        ' Splitting at "}" leaves the GUID text in ss(0), to which the brace is re-added, and any
        ' text after it in ss(1) as the date. With no trailing text, IDate stays today.
        Dim ss() As String = Split(Key, "}")

        sGuid = ss(0) & "}"
        If ss.Length > 1 AndAlso Len(ss(1)) > 0 Then
          If Not IsDate(ss(1)) Then
            cMELRADEX.MELRADEXMsgBox(ss(1) & MELRADEX_Msg(3753))
            Exit Try
          End If
          IDate = CDate(ss(1))
        End If
      Else
        sGuid = cSyncCommon.GetDatabaseGUID(False)
      End If

      Dim gd As Guid = New Guid(sGuid)
      ' ToByteArray stores Data1, Data2 and Data3 little-endian in bytes 0-3, 4-5 and 6-7; bytes
      ' 8-15 are read here as one UInt64.
      Dim ba As Byte() = gd.ToByteArray
      Dim Data1 As UInt32 = BitConverter.ToUInt32(ba, 0)
      Dim Data2 As UInt16 = BitConverter.ToUInt16(ba, 4)
      Dim Data3 As UInt16 = BitConverter.ToUInt16(ba, 6)
      Dim Data4 As UInt64 = BitConverter.ToUInt64(ba, 8)

      ' now encrypt the guid into an integer value,
      '   day of month is also used in the calculated key.
      Dim iD As Integer = CInt((IDate.Year * IDate.Day * 1017 \ IDate.Month \ ((IDate.Month + IDate.Day) Mod 7 + 13)) - _
          213 + (Math.Abs(CDec(Data4)) Mod 5773) + CInt(Math.Abs(CDec(Data1)) Mod 458926) - Math.Abs(Data2) - Math.Abs(Data3) * IDate.Month + (IDate.Day Mod 13))

      ' In the brace form the computed key is only copied and shown; no security records change.
      ' The key combines a date term, where \ is integer division, with remainders of Data4 and
      ' Data1, minus Data2 and minus Data3 times the month.
      If Key.StartsWith("{") Then
        System.Windows.Forms.Clipboard.SetText(iD)
        cMELRADEX.MELRADEXMsgBox(MELRADEX_Msg(3754) & iD & ControlChars.NewLine _
            & MELRADEX_Msg(3752))
        Exit Try
      End If

      ' assume that user may be asking for a security for a day in the past
      Dim ctr As Integer = 1
      Do
        If CStr(iD) = Key OrElse String.Equals(Key, "SPI", StringComparison.OrdinalIgnoreCase) Then Exit Do
        ' adjust date and recalculate iD
        IDate = IDate.AddDays(-1)
        iD = CInt((IDate.Year * IDate.Day * 1017 \ IDate.Month \ ((IDate.Month + IDate.Day) Mod 7 + 13)) - _
            213 + (Math.Abs(CDec(Data4)) Mod 5773) + CInt(Math.Abs(CDec(Data1)) Mod 458926) - Math.Abs(Data2) - Math.Abs(Data3) * IDate.Month + (IDate.Day Mod 13))
        ctr += 1
      Loop While ctr <= 7
      ' ctr reaches 8 only when all seven dates missed.
      If ctr > 7 Then
        cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEX_Msg(3755), Key))
        Exit Try
      End If

      ' re-retrieve all the records as the cobjsecurity.addDefaultSecurity function reverts
      '   all changes to services if there are no interactive guids
      '   this sub will verify that there is atleast one interactive guid in the collection
      cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Security)
      ' Free, Init and Fill reload Security from the database, so rows loaded earlier by
      ' cObjSecurity are replaced before the defaults are added.
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Security)

      ' VerifySecurityRecords runs only after AddDefaultSecurity, on the reloaded table.
      cObjSecurity.AddDefaultSecurity()
      cObjSecurity.VerifySecurityRecords()
      cMELRADEX.MELRADEXMsgBox(MELRADEX_Msg(3756))

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "Unable to add default security. ", "", MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Sub

  ''' <summary>
  ''' Shows a fixed message only; no agent is contacted and no data changes.
  ''' </summary>
  Private Sub UpdateAgentService()
    Dim iRoutine As Integer

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".UpdateAgentService", -2)

      cMELRADEX.MELRADEXMsgBox(MELRADEX_Msg(6311))

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)

    Finally
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Sub

  ' event that should never happen
  Private Sub ServerSet_ServerSet_LogEvent(EventSeverity As DorleTra.MELRADEXCommon.EventSeverity, EventCategory As DorleTra.MELRADEXCommon.EventCategory, EventDesc As String, FileName As String, ForceEntry As Boolean, AgentName As String, MELRADEXException As DorleTra.MELRADEXException) Handles ServerSet.ServerSet_LogEvent
    ' probably no need to log this event, except at the highest level of debugging and if logging is turned on
    If MELRADEXException Is Nothing Then
      ' With no exception supplied, a new one is built from the description, severity and
      ' category.
      MELRADEXException = New DorleTra.MELRADEXException(cMELRADEX, MELRADEXException, 0, EventDesc, EventSeverity, EventCategory, "")
    Else
      ' An existing exception keeps the higher of the two severities, takes the category only when
      ' its own is Notset, and appends a non-empty description. Every event is logged as a
      ' warning, whatever its severity.
      If MELRADEXException.EventSeverity < EventSeverity Then
        MELRADEXException.EventSeverity = EventSeverity
      End If
      If MELRADEXException.EventCategory = DorleTra.MELRADEXCommon.EventCategory.Notset Then
        MELRADEXException.EventCategory = EventCategory
      End If
      If Len(EventDesc) > 0 Then
        MELRADEXException.AddMessage(EventDesc)
      End If
    End If
    cMELRADEX.MELRADEX_LogEvent(MELRADEXException.Message, EventLogEntryType.Warning)
  End Sub

  ''' <summary>
  ''' Starts the two services on m_ServiceServer in a fixed order, reusing one ServiceController
  ''' whose ServiceName is switched for each call. The order is the reverse of ServicesStop. The
  ''' controller is disposed in Finally.
  ''' </summary>
  Private Sub ServicesStart()
    Dim iRoutine As Integer
    Dim ScheduledJobService As System.ServiceProcess.ServiceController = Nothing

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServicesStart", -2)

      ScheduledJobService = New System.ServiceProcess.ServiceController
      ScheduledJobService.MachineName = m_ServiceServer

      ' start my service, then the scheduler service
      ServiceStart("SPIComService8", ScheduledJobService)
      ServiceStart("SureSyncScheduler8", ScheduledJobService)

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "Unable to start service. ", "", MsgBoxStyle.Critical)
    Finally
      If ScheduledJobService IsNot Nothing Then
        ScheduledJobService.Dispose()
        ScheduledJobService = Nothing
      End If
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Sub

  ''' <summary>
  ''' Drives the service toward Running. It resumes a paused service, polls every 500 ms while a
  ''' start is pending, starts a stopped service, and then re-reads the status. Returns True once
  ''' the status is Running. An exception while reading or changing the status is logged and the
  ''' function returns False. If it issued Start, it pauses 1.5 s before returning.
  ''' </summary>
  Private Function ServiceStart(ServiceName As String, SchedCtl As System.ServiceProcess.ServiceController) As Boolean
    Dim bStarted As Boolean = False

    ' start the service
    Try
      SchedCtl.ServiceName = ServiceName
      Do
        SchedCtl.Refresh()
        Try
          If SchedCtl.Status = ServiceProcess.ServiceControllerStatus.Paused Then
            SchedCtl.Continue()
          ElseIf SchedCtl.Status = ServiceProcess.ServiceControllerStatus.Running Then
            cMELRADEX.cMELRADEXLog.InsertMsg(SchedCtl.ServiceName & " service successfully started. ", True)
            Exit Do
          ElseIf SchedCtl.Status = ServiceProcess.ServiceControllerStatus.StartPending Then
            ' wait to start up
            cMELRADEX.MELRADEX_Sleep(500)
          ElseIf SchedCtl.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
            SchedCtl.Start()
            bStarted = True ' client has made a request to start service.  Enforce a pause between starting services
          Else
            cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(5045), SchedCtl.ServiceName), EventLogEntryType.Warning)
          End If
        Catch exx As Exception
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error stopping service {0} - {1}", ServiceName, exx.Message), True)
          End If
          Exit Function
        End Try
      Loop
      If bStarted Then
        ' add a pause
        cMELRADEX.MELRADEX_Sleep(1500)
      End If
      Return True

    Catch ex As InvalidOperationException
      ' ServiceController raises InvalidOperationException, for example when the service is not
      ' installed. The exception is attached to the error context, and the message box is skipped
      ' when the text says the service does not exist, so a missing service returns False
      ' silently.
      cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, DorleTra.MELRADEXCommon.EventSeverity.Notset, DorleTra.MELRADEXCommon.EventCategory.Notset, ex, "")
      Dim sException = DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex)
      If Not sException.Contains("specified service does not exist") Then
        cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEX_Msg(5047), SchedCtl.ServiceName, SchedCtl.MachineName) & vbCrLf & sException)
      End If
    Catch ex As Exception
      MELRADEX_AssertNotify(ex, String.Format("Error attempting to start service={0} on {1}", SchedCtl.ServiceName, SchedCtl.MachineName), "", MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Stops the scheduler service before the other one. Or (not OrElse) keeps both results, and the
  ''' 2.5 s pause runs when either call returned True.
  ''' </summary>
  Private Sub ServicesStop()
    Dim bCnt As Boolean
    Dim iRoutine As Integer
    Dim ScheduledJobService As System.ServiceProcess.ServiceController = Nothing

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServicesStop", -2)

      ScheduledJobService = New System.ServiceProcess.ServiceController
      ScheduledJobService.MachineName = m_ServiceServer

      ' first stop the scheduler, then my service
      bCnt = ServiceStop("SureSyncScheduler8", ScheduledJobService)
      bCnt = ServiceStop("SPIComService8", ScheduledJobService) _
              Or bCnt
      If bCnt Then
        ' add a pause if at least one of the services was stopped. 
        cMELRADEX.MELRADEX_Sleep(2500)
      End If

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "Unable to stop Service. ", "", MsgBoxStyle.Critical)
    Finally
      If ScheduledJobService IsNot Nothing Then
        ScheduledJobService.Dispose()
        ScheduledJobService = Nothing
      End If
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Sub

  ''' <summary>
  ''' Loops until the status reads Stopped. While a stop is pending it sleeps 500 ms; in any other
  ''' state it calls Stop and checks again. Returns True whenever Stopped is reached, including a
  ''' service that was already stopped on the first check, so the caller's pause runs in that case
  ''' too.
  ''' </summary>
  Private Function ServiceStop(ServiceName As String, SchedCtl As System.ServiceProcess.ServiceController) As Boolean
    ' ServicesStop = True if at least one service was stopped
    ' stop the service
    ServiceStop = False

    Try
      SchedCtl.ServiceName = ServiceName
      Do
        SchedCtl.Refresh()
        If SchedCtl.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
          cMELRADEX.cMELRADEXLog.InsertMsg(SchedCtl.ServiceName & " service successfully stopped. ", True)
          Exit Do
        End If
        Try
          If SchedCtl.Status = ServiceProcess.ServiceControllerStatus.StopPending Then
            'wait to stop
            cMELRADEX.MELRADEX_Sleep(500)
            Continue Do
          End If
        Catch exx As Exception
          ' A failure while reading the pending state is logged when logging is active, and the
          ' loop retries with a fresh Refresh.
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error stopping service {0} - {1}", ServiceName, exx.Message), True)
          End If
          Continue Do
        End Try
        'might not always be allowed to stop services
        SchedCtl.Stop()
      Loop
      Return True

    Catch ex As InvalidOperationException
      cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, DorleTra.MELRADEXCommon.EventSeverity.Notset, DorleTra.MELRADEXCommon.EventCategory.Notset, ex, "")
      Dim sException = DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex)
      If Not sException.Contains("specified service does not exist") Then
        cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEX_Msg(5049), SchedCtl.ServiceName, SchedCtl.MachineName) & vbCrLf & sException)
      End If
    Catch ex As Exception
      MELRADEX_AssertNotify(ex, String.Format("Error attempting to stop service={0} on {1}. ", SchedCtl.ServiceName, SchedCtl.MachineName), "", MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Caches the user's group list in upper case. An empty result is fetched again on the next read.
  ''' </summary>
  Private m_sSecurityUserGroups As String
  Private ReadOnly Property SecurityUserGroups As String
    Get
      If Len(m_sSecurityUserGroups) = 0 Then
        m_sSecurityUserGroups = cObjSecurity.GetUserGroups.ToUpperInvariant
      End If
      Return m_sSecurityUserGroups
    End Get
  End Property

  Private m_SecClass As SyncObjSecurityLib.SyncObjSecurity
  ''' <summary>
  ''' Creates the security object on first use and loads the Security table at that moment. Callers
  ''' can therefore pass Tables.Security right after touching this property.
  ''' </summary>
  Private ReadOnly Property cObjSecurity As SyncObjSecurityLib.SyncObjSecurity
    Get
      If m_SecClass Is Nothing Then
        m_SecClass = New SyncObjSecurityLib.SyncObjSecurity(cMELRADEX, cSyncCommon)

        ' be sure security records are obtained from the database
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security)
        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Security)
      End If
      Return m_SecClass
    End Get
  End Property

  ''' <summary>
  ''' For a running job, sends a RescanFiles command to the job's server. For a job that is not
  ''' running, zeroes the USN control rows of its relations. Needs one of the three names; a name
  ''' not found at all is logged as a warning.
  ''' </summary>
  Private Sub RescanFiles()
    Dim iRoutine As Integer
    Dim Scheduler As MELRADEXComServiceSetLib.ComServiceItem = Nothing
    Dim iRelationId As Integer, iSchedId As Integer, iFolderId As Integer
    Dim JobId As Guid


    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RescanFiles", -2)

      ' validate parameters
      If String.IsNullOrEmpty(m_RelationName) AndAlso _
         String.IsNullOrEmpty(m_MonitorName) AndAlso _
         String.IsNullOrEmpty(m_ScheduleName) Then
        cMELRADEX.MELRADEX_LogEvent(MELRADEX_Msg(5881), EventLogEntryType.Warning)
        Exit Try
      End If

      ' Get the specified job's scheduler and jobid
      Scheduler = FindRunningJob(JobId, iFolderId, iSchedId, iRelationId)

      If Scheduler IsNot Nothing Then
        ' rescan files while job is running
        Dim iEffectiveRights As MELRADEXEnumLib.MELRADEXEnums.PermissionGrantedFlags
        iEffectiveRights = cObjSecurity.EffectiveRights(iFolderId, iSchedId, iRelationId, cSyncDBAccess.Tables.Security,
          True, SecurityUserGroups)

        Dim cCmdRequest As New ZendaTec.CommandRequest
        cCmdRequest.CommandText = ""
        cCmdRequest.CommandType = ZendaTec.CommandRequest.CommandTypes.RescanFiles
        cCmdRequest.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
        cCmdRequest.FolderId = iFolderId
        cCmdRequest.JobId = JobId
        cCmdRequest.PermissionsGranted = MELRADEXEnumLib.MELRADEXEnums.PermissionGrantedFlags.None
        cCmdRequest.ProgramType = cMELRADEX.MELRADEXProgramId
        cCmdRequest.RelationId = iRelationId
        cCmdRequest.RequestorGroups = SecurityUserGroups
        cCmdRequest.ScheduleId = iSchedId
        Scheduler.StatusSendCommand(cCmdRequest)

        If cCmdRequest.ExData IsNot Nothing Then
          ' Only ExData at Warning severity or higher counts as a failure. Lower severities still
          ' log the success message.
          If cCmdRequest.ExData.EventSeverity >= DorleTra.MELRADEXCommon.EventSeverity.Warning Then
            cMELRADEX.MELRADEX_LogEvent(cCmdRequest.ExData.Message, EventLogEntryType.Warning)
            Exit Try
          End If
        End If
        cMELRADEX.MELRADEX_LogEvent(String.Format(MELRADEX_Msg(5882), Scheduler.AccessName), EventLogEntryType.Information)

        Exit Try
      End If

      ' At this point, the specified job is not running so set the 
      '   NextRootUSN to 0, indicating that the database should be searched
      '   for unmirrored changes the next time the job runs.
      Dim sMsg As String
      Dim iCount As Integer
      Dim iRowsSet As Integer

      ' A nonzero schedule id counts as True. FindRunningJob sets iSchedId once the row is found,
      ' even when the job is idle.
      If iSchedId Then
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobDefinitions, True)
        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.JobDefinitions)
        Dim aRows() As SyncDBLib.DBTables.JobDefinitionsRow _
        = cSyncDBAccess.Tables.JobDefinitions.Select("ScheduleId=" & iSchedId)
        For iCount = 0 To aRows.Length - 1
          ' For each relation of the schedule, resets the control rows whose ItemName begins
          ' "USN.<RelationId>."; RelationId 12 matches 'USN.12.%'. iRowsSet sums ExecuteCmd's
          ' results, and a total above 0 is reported as newly marked.
          iRowsSet += _
              cAdoNet.ExecuteCmd("Update MELRADEX_Control Set IntegerValue=0, CurrencyValue=0 " & _
                                 "Where ItemName like '" & String.Format("USN.{0}.", aRows(iCount).RelationId) & "%' ")
        Next
        sMsg = String.Format("Schedule {0} ", m_ScheduleName)
        If Not String.IsNullOrEmpty(m_MonitorName) Then
          sMsg = String.Format("Monitor {0} ", m_MonitorName)
        End If

        ' Provide the appropriate log message based on whether or not the 
        '   USN archive was previously "rescanned"
        If iRowsSet > 0 Then
          cMELRADEX.MELRADEX_LogEvent(String.Format("{0} has been marked to be re-scanned on its next execution. ", sMsg), EventLogEntryType.Information)
        Else
          cMELRADEX.MELRADEX_LogEvent(String.Format("{0} was already marked to be re-scanned on its next execution. ", sMsg), EventLogEntryType.Information)
        End If
      ElseIf iRelationId Then
        If cAdoNet.ExecuteCmd("Update MELRADEX_Control Set IntegerValue=0, CurrencyValue=0 " & _
                              "Where ItemName like '" & String.Format("USN.{0}.", iRelationId) & "%' ") > 0 Then
          cMELRADEX.MELRADEX_LogEvent(String.Format("Job {0} has been marked to be re-scanned on its next execution. ", m_RelationName), EventLogEntryType.Information)
        Else
          cMELRADEX.MELRADEX_LogEvent(String.Format("Job {0} was already marked to be re-scanned on its next execution. ", m_RelationName), EventLogEntryType.Information)
        End If
      Else
        ' Both ids at 0 mean FindRunningJob did not find the name. The label defaults to the
        ' schedule name, is replaced by the monitor name when set, and otherwise by the relation
        ' name.
        sMsg = String.Format("Schedule {0} ", m_ScheduleName)
        If Not String.IsNullOrEmpty(m_MonitorName) Then
          sMsg = String.Format("Monitor {0} ", m_MonitorName)
        ElseIf Not String.IsNullOrEmpty(m_RelationName) Then
          sMsg = String.Format("Job {0} ", m_RelationName)
        End If
        cMELRADEX.MELRADEX_LogEvent(String.Format("{0} was not found. ", sMsg), EventLogEntryType.Warning)
      End If

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try
  End Sub


  <Flags()>
  Private Enum MoveFileOptions
    MOVEFILE_REPLACE_EXISTING = &H1
    MOVEFILE_COPY_ALLOWED = &H2
    MOVEFILE_DELAY_UNTIL_REBOOT = &H4
    MOVEFILE_WRITE_THROUGH = &H8
  End Enum

  ''' <summary>
  ''' Sets SV_Type to 0 on matching server rows and recomputes Security2, then saves through the
  ''' adapter and frees it. "*" matches every server; any other name matches case-insensitively,
  ''' because both sides are upper-cased.
  ''' </summary>
  Private Sub ResetOSType()
    Dim iRoutine As Integer
    Dim sQResetName As String

    Dim iServerUpdateCounter As Integer

    Try
      iRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ResetOSType", -2)

      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Servers, True)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Servers)

      sQResetName = m_QResetName.ToUpperInvariant
      For Each SvrRow As SyncDBLib.DBTables.ServersRow In cSyncDBAccess.Tables.Servers.Rows
        If m_QResetName = "*" OrElse SvrRow.ServerName.ToUpperInvariant = sQResetName Then
          ' allow for a reset to the servers test on the next pass. 
          SvrRow.SV_Type = 0
          ' SV_Type is set before Security2 is recomputed because it is one of the inputs.
          ' Reversing the order would store a value computed from the old type.
          SvrRow.Security2 = QuaroTo.MELRADEXServerSet.Servers_Security2_Calc(SvrRow.ServerId, SvrRow.NetType, SvrRow.NetSubType, SvrRow.DateChecked, SvrRow.Flags, SvrRow.VersionMajor, SvrRow.VersionMinor, SvrRow.SV_Type, SvrRow.SV_Flags, SvrRow.LicensedUse, SvrRow.ProductUse)
        End If
      Next
      ' DataAdapterUpdate returns the number of saved rows, which is logged below when logging is
      ' active.
      iServerUpdateCounter = cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Servers)
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} server records reset to unknown operating system type", iServerUpdateCounter), True)
      End If
      cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Servers)

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iRoutine)
    End Try

  End Sub

End Module
