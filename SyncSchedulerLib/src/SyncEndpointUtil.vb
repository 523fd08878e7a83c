Imports System.IO
Imports DorleTra
Imports MELRADEXDBLib4
Imports ZendaTec
Imports QuaroTo
Imports SyncDBLib
Imports SyncObjSecurityLib

''' <summary>
''' Builds the job package a sync endpoint asks for: loads its schedules and related rows, trims
''' them to its scope, fills in per-machine values and returns the result as XML.
''' </summary>
Friend Class SyncEndpointUtil
  Private Const ModuleName As String = "SyncEndpointUtil"

  ''' <summary>
  ''' On success the XML goes in Command.CommandText and the schedules are marked busy. When nothing
  ''' is left to run, Command.ExData gets an error and the method returns before either step.
  ''' </summary>
  Friend Sub ProcessSyncEndpointJobRequest(cAdoNet As MELRADEXAdoNet, Command As CommandRequest, ServerId As Integer, ServiceSet As MELRADEXComServiceSetLib.ComServiceSet, ServerSet As MELRADEXServerSet)
    Dim iTrapId As Integer
    ' Create a data table
    Dim cTbls As New DBTables
    Dim sWhere As String
    Dim sServerIdList As String
    Dim sClientComputer As String
    Dim sRelationIdList As String
    Dim sAlertDefnIdList As String
    Dim sSmtpProfileIdList As String
    Dim sErrorMsg As String
    Dim sAgentIdList As String
    Dim sRelationList As String
    Dim sScheduleList As String

    Try
      ' The Finally block pops this with iTrapId, so the pop runs on every exit, including the
      ' early Exit Sub paths.
      iTrapId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessSyncEndpointJobRequest", -2)

      ' Here we don't want this table to do any referential integrity checks as SureSync Endpoint
      ' schedules and jobs are filtered here based upon the server they will go to which means
      ' there will be critial data having to be removed from the expected.
      cTbls.EnforceConstraints = False

      ' Get the DesktopFolders to avoid script errors.
      cAdoNet.FillDataTable("select * from DesktopFolders as df where df.DesktopFolderId=0 ", , , , , , False, cTbls.DesktopFolders, , , , False)

      ' Next get the universe of all Schedules for SureSync Endpoints...
      cAdoNet.FillDataTable(String.Format("select s.* from Schedules as s " +
                                          "where s.ScheduleType = 1 " +
                                          "and s.ScheduleId in " +
                                          "(select distinct jd.ScheduleId from JobDefinitions as jd " +
                                          "inner join RootPaths as rp on rp.RelationId = jd.RelationId " +
                                          "where rp.AgentId = {0})", ServerId), , , , , , False, cTbls.Schedules, , , , False)

      ' Walk backwards because RemoveAt shifts later rows down; a forward walk would skip the row
      ' after each removal.
      For I As Integer = cTbls.Schedules.Rows.Count - 1 To 0 Step -1
        Dim Sched As DBTables.SchedulesRow = cTbls.Schedules(I)
        If (Sched.Flags And 16777216) = 0 Then
          cTbls.Schedules.Rows.RemoveAt(I)
        Else
          ' Zero matches the only DesktopFolders row loaded above.
          Sched.DesktopFolderId = 0
          Sched.LogPath = ""
        End If
        Sched = Nothing
      Next

      ' At this stage if there aren't any schedules for the SureSync endpoint then we need to stop otherwise scripts will fail with table not exists
      If (cTbls.Schedules.Count = 0) Then
        ' The requestor's machine name fills the placeholder in the joined messages. CommandText
        ' is left unset and no schedule is marked busy.
        Command.ExData = New MELRADEXExceptionData(0, String.Format(MELRADEX_Msg(6462) & MELRADEX_Msg(6463) & MELRADEX_Msg(6464), Command.RequestorMachine), MELRADEXCommon.EventSeverity.MsgError, CType(12, MELRADEXCommon.EventCategory))
        Exit Sub
      End If

      ' Comma list of the surviving schedule ids for the IN clauses below, e.g. ids 3, 7 and 12
      ' give "3,7,12". It is never empty here because of the count check above.
      sWhere = ""
      For Each Sched In cTbls.Schedules
        If Len(sWhere) > 0 Then
          sWhere = sWhere & ","
        End If
        sWhere = sWhere & Sched.ScheduleId.ToString
      Next

      ' Get all of the relations that are potentially required by these jobs.
      cAdoNet.FillDataTable(String.Format("select rp.* from RootPaths as rp " +
                               "where rp.RelationId in (select distinct jd.RelationId from JobDefinitions as jd where jd.ScheduleId In ({0})) ",
                               sWhere),
                               , , , , , False, cTbls.RootPaths, , , , False)
      ' Now remove any relations or jobs that should not be in this Sync Endpoints scope.
      For I As Integer = cTbls.RootPaths.Count - 1 To 0 Step -1
        Dim RootPath As DBTables.RootPathsRow = cTbls.RootPaths(I)
        ' A path is dropped when bit 131072 is set, or when bit 268435456 is set and the path
        ' belongs to another agent. Paths with bit 268435456 therefore survive only for the
        ' requesting agent.
        If (RootPath.Flags And 131072) <> 0 OrElse
           ((RootPath.Flags And 268435456) <> 0 AndAlso RootPath.AgentId <> ServerId) Then
          cTbls.RootPaths.Rows.RemoveAt(I)
        End If
        RootPath = Nothing
      Next

      ' Get all of the servers with their replacement values...
      sServerIdList = String.Join(",", (From r As DBTables.RootPathsRow In cTbls.RootPaths
                                        Select CStr(r.ServerId)).Distinct.ToArray)
      cAdoNet.FillDataTable(String.Format("select s.* from Servers as s where s.ServerId in ({0}) ", sServerIdList), , , , , , False, cTbls.Servers, , , , False)
      ' A server with bit 2048 clear and bit 1024 set is removed together with all of its root
      ' paths. The walk runs backwards for the same reason as above.
      For I As Integer = cTbls.Servers.Count - 1 To 0 Step -1
        Dim ServerRow As DBTables.ServersRow = cTbls.Servers(I)
        If (ServerRow.Flags And 2048) = 0 Then
          If (ServerRow.Flags And 1024) <> 0 Then
            ' Remove RootPaths for this server
            For J As Integer = cTbls.RootPaths.Count - 1 To 0 Step -1
              If cTbls.RootPaths(J).ServerId = ServerRow.ServerId Then
                cTbls.RootPaths.Rows.RemoveAt(J)
              End If
            Next
            ' Remove Server
            cTbls.Servers.Rows.RemoveAt(I)
          End If
        End If
        ServerRow = Nothing
      Next

      ' Now to be sure let's get the machine's server since it's also in the Servers table.
      sClientComputer = (From s As DBTables.ServersRow In cTbls.Servers
                         Where s.ServerId = ServerId
                         Select s.ServerName).FirstOrDefault
      ' Now if the SyncEndpoint job acts upon the endpoint machine then we need to replace all occurences of %ClientComputer% with actual computer name.
      If Len(sClientComputer) > 0 Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Processing SureSync Endpoint request from ClientComputer={0}", sClientComputer), True, True)
        For Each RootPath As DBTables.RootPathsRow In cTbls.RootPaths
          ' This will actually replace any occurences of %ClientComputer% in the scripting values with the actually client machine's name.
          RootPath.RootPath = Replace(RootPath.RootPath, "%ClientComputer%", sClientComputer, 1, -1, CompareMethod.Text)
        Next
      End If

      ' Accept the changes to this point.
      cTbls.AcceptChanges()

      ' Ensure that this server is in our table.
      If (From s In cTbls.Servers
          Where s.ServerName.ToUpperInvariant = MachineName.LocalMachine.ComputerNameUpper
          Select s).FirstOrDefault Is Nothing Then
        ' Need to acquire my records.
        cAdoNet.FillDataTable(String.Format("select s.* from Servers as s where s.ServerName='{0}' ", Replace(MachineName.LocalMachine.ComputerName, "'", "''")),
                              , , , , , True, cTbls.Servers, , , , False)
      End If

      ' Then get the Job Definitions
      cAdoNet.FillDataTable(String.Format("select * from JobDefinitions as jd where jd.ScheduleId In ({0}) ", sWhere),
                            , , , , , False, cTbls.JobDefinitions, , , , False)

      ' Then get the relations....
      cAdoNet.FillDataTable(String.Format("select rr.* from RelationRoots as rr " +
                                          "where rr.RelationId in (select distinct jd.RelationId from JobDefinitions as jd where jd.ScheduleId In ({0})) ", sWhere),
                            , , , , , False, cTbls.RelationRoots, , , , False)

      For Each RelationRoot As DBTables.RelationRootsRow In cTbls.RelationRoots
        RelationRoot.DesktopFolderId = 0
      Next

      ' Now get the alert filters for this table
      sRelationIdList = String.Join(",", (From r As DBTables.RelationRootsRow In cTbls.RelationRoots
                                          Select r.RelationId).ToArray)
      ' When there are no relations, no alert filters load at all, including the global ones with
      ' ScheduleId=0 and RelationId=0.
      If Len(sRelationIdList) > 0 Then
        cAdoNet.FillDataTable(String.Format("select * from AlertFilters where (ScheduleId=0 and RelationId=0) or ScheduleId in ({0}) or RelationId in ({1}) ",
                              sWhere, sRelationIdList),
                              , , , , , False, cTbls.AlertFilters, , , , False)
      End If
      sAlertDefnIdList = String.Join(",", (From f As DBTables.AlertFiltersRow In cTbls.AlertFilters
                                           Select f.AlertDefnId).Distinct.ToArray)
      If Len(sAlertDefnIdList) > 0 Then
        cAdoNet.FillDataTable(String.Format("select * from AlertDefns where AlertDefnId in ({0}) ", sAlertDefnIdList),
                              , , , , , False, cTbls.AlertDefns, , , , False)
      End If
      ' SMTP profile ids are strings, so each is quoted with its apostrophes doubled, e.g. O'Neil
      ' becomes 'O''Neil'.
      sSmtpProfileIdList = String.Join(",", (From ad As DBTables.AlertDefnsRow In cTbls.AlertDefns
                                             Where Len(ad.SMTPProfileId) > 0).Select(Function(ad) "'" & Replace(ad.SMTPProfileId, "'", "''") & "'").Distinct.ToArray)
      If Len(sSmtpProfileIdList) > 0 Then
        cAdoNet.FillDataTable(String.Format("select * from SmtpProfiles where SMTPProfileId in ({0}) ", sSmtpProfileIdList),
                              , , , , , False, cTbls.SmtpProfiles, , , , False)
      End If

      ' Get a list of the relations that have no rootpaths for the same reason it is done in SyncSchUtil.
      ' //////////////////////////////////////////////////////////
      ' Due to Agent limitations remove any Relations that have
      ' zero paths.
      ' //////////////////////////////////////////////////////////
      Dim NewRelations As List(Of DBTables.RelationRootsRow) = (From rr As DBTables.RelationRootsRow In cTbls.RelationRoots
                                                                Group Join rp As DBTables.RootPathsRow In (From x As DBTables.RootPathsRow In cTbls.RootPaths
                                                                                                          Where x.ServerId = ServerId And (x.Flags And 268435456) <> 0)
                                                                On rr.RelationId Equals rp.RelationId
                                                                Into NumPaths = Count()
                                                                Where NumPaths = 0
                                                                Select rr).ToList

      ' Clean up any Relations that have no paths. Cannot actually delete them as still have a schedule id.
      ' So just remove all of their RootPaths, report it and let the script process handle them.
      cTbls.EnforceConstraints = True
      sErrorMsg = ""
      For Each Relation As DBTables.RelationRootsRow In NewRelations
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Job '{0}' is being skipped because it has no enabled client paths. ", Relation.RelationName), True, True)
        ' In RelationRootsDeleteTrigger RootPaths are deleted.
        Dim Paths = (From r As DBTables.RootPathsRow In cTbls.RootPaths
                     Where r.RelationId = Relation.RelationId
                     Select r).ToList
        For Each Root As DBTables.RootPathsRow In Paths
          Root.Delete()
        Next
        ' Child paths are committed away before their relation is deleted.
        cTbls.RootPaths.AcceptChanges()
        Relation.Delete()
      Next
      cTbls.AcceptChanges()

      ' Clean up any schedules where job count is 0
      Dim NewSchedules As List(Of DBTables.SchedulesRow) = (From s As DBTables.SchedulesRow In cTbls.Schedules
                                                            Group Join jd As DBTables.JobDefinitionsRow In cTbls.JobDefinitions
                                                            On s.ScheduleId Equals jd.ScheduleId
                                                            Into NumJobs = Count()
                                                            Where NumJobs = 0
                                                            Select s).ToList
      For Each Schedule As DBTables.SchedulesRow In NewSchedules
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SureSync Endpoint job '{0}' cannot be processed because it does not contain any valid jobs. ", Schedule.ScheduleName), True, True)
        ' Remove monitor intervals that won't be needed.
        Dim OldMonitorIntervals = (From i As DBTables.MonitorIntervalsRow In cTbls.MonitorIntervals
                                   Where i.ScheduleId = Schedule.ScheduleId
                                   Select i).ToList
        For Each MonitorInterval As DBTables.MonitorIntervalsRow In OldMonitorIntervals
          MonitorInterval.Delete()
        Next
        cTbls.MonitorIntervals.AcceptChanges()
        Schedule.Delete()
      Next
      cTbls.AcceptChanges()

      ' It is possible all of the schedules were removed leaving nothing to process. If that's the case
      ' then quit at this point cancelling this request.
      If (cTbls.Schedules.Count = 0) Then
        sErrorMsg = sErrorMsg & vbCrLf & MELRADEX_Msg(6465)
        Command.ExData = New MELRADEXExceptionData(0, sErrorMsg, MELRADEXCommon.EventSeverity.MsgError, CType(12, MELRADEXCommon.EventCategory))
        Exit Sub
      End If

      ' Now if there were any orphan schedules or relationrootsa then we will need to report an error condition and add a new error record to
      ' the exception data which should get written as a log warning message.
      If Len(sErrorMsg) > 0 Then
        Command.ExData = New MELRADEXExceptionData(0, sErrorMsg, MELRADEXCommon.EventSeverity.MsgWarning, MELRADEXCommon.EventCategory.MsgSpecialHandling)
      End If

      ' Get my schedule list
      sScheduleList = ""
      ' Rebuilt from the surviving schedules; sWhere still holds the original list.
      For Each s In cTbls.Schedules
        If Len(sScheduleList) > 0 Then sScheduleList &= ","
        sScheduleList &= s.ScheduleId.ToString
      Next

      ' Build my agent id list.
      sAgentIdList = String.Join(",", (From s As DBTables.ServersRow In cTbls.Servers
                                       Select AgentId = s.ServerId).ToArray)
      sRelationList = String.Join(",", (From rr As DBTables.RelationRootsRow In cTbls.RelationRoots
                                        Select rr.RelationId).ToArray)

      ' Get Monitoring Interval Rows.
      cAdoNet.FillDataTable(String.Format("select * from MonitorIntervals as mi where mi.ScheduleId In ({0})", sScheduleList), , , , , ,
                            False, cTbls.MonitorIntervals, , , , False)

      ' Get the Relation Rules
      cAdoNet.FillDataTable(String.Format("select * from RelationRules as rr where rr.RelationId In ({0})", sRelationList), , , , , ,
                            False, cTbls.RelationRules, , , , False)

      cAdoNet.FillDataTable(String.Format("select * from RelationRulePaths as rrp where rrp.RelationId In ({0})", sRelationList), , , , , ,
                            False, cTbls.RelationRulePaths, , , , False)

      ' For every relation, rule and root number, make sure a RelationRulePaths row exists, found
      ' by its three-part key, and set its action.
      For Each RelationRoot As DBTables.RelationRootsRow In cTbls.RelationRoots
        Dim RelationRules As List(Of DBTables.RelationRulesRow) = (From rr As DBTables.RelationRulesRow In cTbls.RelationRules
                                                                   Where rr.RelationId = RelationRoot.RelationId
                                                                   Select rr).ToList
        Dim ClientPathsV5Less As List(Of Int16) = (From rp As DBTables.RootPathsRow In cTbls.RootPaths
                                                   Where rp.RelationId = RelationRoot.RelationId
                                                   Select rp.RootNumber).ToList
        ' Get all of the complex mapping paths across all of the relationships and ensure that all rulepath relationships exist as required.
        For Each Rule As DBTables.RelationRulesRow In RelationRules
          Dim RelationRulePaths As DBTables.RelationRulePathsRow
          ' True when no existing rule path for this relation and rule has Action 4.
          Dim AllDisabled As Boolean = (From rrp As DBTables.RelationRulePathsRow In cTbls.RelationRulePaths
                                        Where rrp.RelationId = RelationRoot.RelationId _
                                        And rrp.RuleNumber = Rule.RuleNumber _
                                        And rrp.Action = 4
                                        Select rrp).Count = 0
          For Each RootNumber As Int16 In ClientPathsV5Less
            RelationRulePaths = cTbls.RelationRulePaths.FindByRelationIdRuleNumberRootNumber(RelationRoot.RelationId, Rule.RuleNumber, RootNumber)
            ' True only when this root number belongs to the requesting server; FirstOrDefault
            ' gives False when there is no match.
            Dim ClientPath As Boolean = (From rrParent As DBTables.RootPathsRow In cTbls.RootPaths
                                         Where rrParent.RelationId = RelationRoot.RelationId _
                                         And rrParent.RootNumber = RootNumber _
                                         And rrParent.ServerId = ServerId
                                         Select True).FirstOrDefault
            If RelationRulePaths Is Nothing Then
              ' New rows start at Action 3, so the Action = 4 test below never matches them.
              RelationRulePaths = cTbls.RelationRulePaths.NewRelationRulePathsRow
              RelationRulePaths.Action = 3
            End If
            With RelationRulePaths
              .Flags = 1
              ' Methods 7 and 8 always get Action 13 with Flags 1. Otherwise, when AllDisabled is
              ' True a client path gets 4 and a non-client path gets 5; when it is False the
              ' reverse holds. A row already at 4 stays at 4, and every row set to 4 gets Flags 0.
              If Rule.Method = 7 Then
                ' Use up the Client path
                .Action = 13
              ElseIf Rule.Method = 8 Then
                ' Use up the Server path
                .Action = 13
              ElseIf .Action = 4 OrElse ((AllDisabled AndAlso ClientPath) OrElse (Not AllDisabled AndAlso Not ClientPath)) Then
                .Action = 4
                .Flags = 0
              Else
                .Action = 5
              End If
              ' This is stored as UTC; ForceAllUTCTimes keeps it UTC in the XML.
              .AlterDate = Date.UtcNow
              .AlterUser = "System"
              .RelationId = RelationRoot.RelationId
              .RootNumber = RootNumber
              .RuleNumber = Rule.RuleNumber
              ' Only new rows are Detached; rows that already exist are updated in place.
              If .RowState = DataRowState.Detached Then
                cTbls.RelationRulePaths.AddRelationRulePathsRow(RelationRulePaths)
              End If
            End With
          Next
        Next
      Next
      cTbls.AcceptChanges()

      cAdoNet.FillDataTable(String.Format("select * from AgentConfigs where AgentId in ({0}) ", sAgentIdList), , , , , , False, cTbls.AgentConfigs, , , , False)
      cAdoNet.FillDataTable(String.Format("select * from AgentConnections where DestAgentId in ({0}) or RoutingAgentId in ({0}) or SourceAgentId in ({0}) ",
                                          sAgentIdList),
                            , , , , , False, cTbls.AgentConnections, , , , False)
      ' Get the ArchiveRules
      cAdoNet.FillDataTable("Select * from ArchiveRules ", , , , , , False, cTbls.ArchiveRules, , , , False)
      cAdoNet.FillDataTable("Select * from ArchiveRuleIntervals ", , , , , , False, cTbls.ArchiveRuleIntervals, , , , False)
      ' Get the predefined Priorities.
      cAdoNet.FillDataTable("select * from PriorityDefinitions", , , , , , False, cTbls.PriorityDefinitions, , , , False)

      ' Also need to fill the parent table SPI_CONTROL.
      cAdoNet.FillDataTable("select * from MELRADEX_Control where ItemName in ('DatabaseGUID','1HrDifferential','AlertOnMissed','AlertThreshold','DefaultPriorityId','JobLogLevel','PurgeLogInterval','WinLogLevel') ", , , , , , False, cTbls.MELRADEX_Control, , , , False)

      cAdoNet.FillDataTable("select * from Licenses", , , , , , False, cTbls.Licenses, , , , False)

      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Obtaining public certificates from destinations. ", True, True)

      ' Applied to every server except the requester. Root paths are matched on AgentId, not
      ' ServerId.
      For Each Server As DBTables.ServersRow In cTbls.Servers.Rows
        Dim SvrRow As DBTables.ServersRow = Server
        If SvrRow.ServerId <> ServerId Then
          ' First create a Service for the target SureSync they wish to connect to.
          Dim JobServiceItem As MELRADEXComServiceSetLib.ComServiceItem
          JobServiceItem = ServiceSet.FindOrCreateServiceItem(SvrRow.ServerName, "", 32)
          JobServiceItem.FileIOConnectToService()
          SvrRow.AgentReg1 = JobServiceItem.ProcessValue(SvrRow.AgentReg1)
          SvrRow.AgentReg2 = JobServiceItem.ProcessValue(SvrRow.AgentReg2)
          For Each rpPath As DBTables.RootPathsRow In (From a In cTbls.RootPaths
                                                       Where a.AgentId = SvrRow.ServerId
                                                       Select a).ToList
            rpPath.FtpRegister1 = JobServiceItem.ProcessValue(rpPath.FtpRegister1)
            rpPath.FtpRegister2 = JobServiceItem.ProcessValue(rpPath.FtpRegister2)
            rpPath = Nothing
          Next
          SvrRow = Nothing
        End If
      Next

      ' Finally accept all of the changes.
      cTbls.AcceptChanges()

      ' Now that we are done running ALL database queries let's serialize the dataset to XML.
      ' All of the UTC times must be force to UTC as NT changes them.
      Using XmlWriter As StringWriter = New StringWriter
        ' IgnoreSchema writes data only, so the reader must load it into the same DBTables schema.
        MELRADEXAdoNet.ForceAllUTCTimes(cTbls)
        cTbls.WriteXml(XmlWriter, System.Data.XmlWriteMode.IgnoreSchema)
        Command.CommandText = XmlWriter.ToString
      End Using

      ' Set the current Schedules as being busy so we stop this from repeating itself while we are processing it.
      For Each Schedule As DBTables.SchedulesRow In cTbls.Schedules
        If cAdoNet.IsJet Then
          cAdoNet.ExecuteCmd(String.Format("Update Schedules Set BusyMachine='{0}', BusyProcessId={1} Where ScheduleId={2}", Replace(MachineName.LocalMachine.ComputerName, "'", "''"), System.Diagnostics.Process.GetCurrentProcess.Id, Schedule.ScheduleId), , , , , , False)
        Else
          cAdoNet.ExecuteCmd(String.Format("Update Schedules Set BusyMachine=N'{0}', BusyProcessId={1} Where ScheduleId={2}", Replace(MachineName.LocalMachine.ComputerName, "'", "''"), System.Diagnostics.Process.GetCurrentProcess.Id, Schedule.ScheduleId), , , , , , False)
        End If
      Next

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      ' A bare Throw keeps the original stack after the error details are attached.
      Throw
    Finally
      ' The table set is disposed on every exit, including the early returns.
      If cTbls IsNot Nothing Then cTbls.Dispose() : cTbls = Nothing
      cMELRADEX.MELRADEX_RoutinePop(iTrapId)
    End Try
  End Sub

End Class
