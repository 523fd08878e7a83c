' Handles the scheduler's status and alert work against the schedule database and the status
' service. It updates a known endpoint's recorded service and OS version from its start message,
' and turns command-line switches into schedule, relation and folder ids. It builds and publishes
' a status package for each schedule this machine handles, answers alert queries, and marks alerts
' resolved. Every method pushes a routine entry on entry and pops it in Finally. All SQL is built
' twice, with positional ? markers for Jet and named @ parameters otherwise. ProcessSatisfyAlert
' ends by calling PublishScheduleStatus, so clients see the new alert counts.
Imports System.ServiceProcess
Imports System.Diagnostics

Imports ValriRiaLib.XMLMsgs
Imports ValriRiaLib
Imports MELRADEXDBLib4
Imports SyncSchedulerLib.SyncScheduler
Imports DorleTra.MELRADEXException
Imports DorleTra.MELRADEXCommon
Imports SyncDBLib.SyncDBAccess
Imports SyncDBLib
Imports DorleTra
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.MFTEnums
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports ZendaTec
Imports ZendaTec.CommandRequest
Imports MELRADEXComServiceSetLib
Imports MELRADEXComServiceSetLib.ComServiceItem
Imports SyncUtilLib
Imports SyncCommonLib
Imports SyncCommonLib.AlertFilter
Imports SyncCommonLib.LogRecord
Imports ZendaTec.SubscribeRequest.StatusDetailFlags

Partial Public Class Scheduler

    ''' <summary>
    ''' The service version is the text after the last "Ver=", with trailing periods removed. The OS
    ''' major and minor numbers start from the stored values and are replaced only when the message
    ''' also carries "OS=". The database is written only when the service version or the OS version
    ''' differs from what is stored.
    ''' </summary>
    Private Sub UpdateEndpointClientVersion(ByVal StartMsg As String, ByVal MachineName As String)
        Dim EntryIndex As Integer
        Dim Remote As QuaroTo.MELRADEXServerItem
        Dim VerInXML As String
        Dim IdxVer As Integer
        Dim VerMajor As Integer
        Dim VerMinor As Integer
        Dim IdxOS As Integer
        Dim Version As String
        Dim Major As String
        Dim Minor As String

        Try
            EntryIndex = cMELRADEX.MELRADEX_RoutinePush("Scheduler.UpdateEndpointClientVersion", -2)

            ' A machine missing from ServerSet has no record to update, so the message is ignored.
            Remote = ServerSet.FindServer(MachineName)
            If Remote Is Nothing Then Exit Sub

            IdxVer = StartMsg.LastIndexOf("Ver=")
            If IdxVer < 0 Then
                Exit Sub
            Else
                ' For example, a message ending "Ver=5.2.1." yields "5.2.1", because Substring
                ' skips the four characters of "Ver=".
                VerInXML = StartMsg.Substring(IdxVer + 4).TrimEnd("."c)
                ' These defaults keep the OS version unchanged when the message has no OS part, so
                ' that only the service version is compared.
                VerMajor = Remote.VersionMajor
                VerMinor = Remote.VersionMinor

                IdxOS = StartMsg.LastIndexOf("OS=")
                If IdxOS > 0 Then
                    Version = StartMsg.Substring(IdxOS + 4)
                    ' Only the text before the first comma is kept, and its first two
                    ' dot-separated parts become major and minor.
                    Version = Version.Split(","c)(0)
                    Major = Version.Split("."c)(0)
                    Minor = Version.Split("."c)(1)
                    ' Integer.TryParse writes 0 when it fails, so a part that does not parse is
                    ' stored as 0 rather than keeping the old value.
                    Integer.TryParse(Major, VerMajor)
                    Integer.TryParse(Minor, VerMinor)
                End If

                ' Comparing before writing avoids a database update on every start message that
                ' repeats the known versions.
                If VerInXML <> Remote.ServiceVersion OrElse
                    Remote.VersionMajor <> VerMajor OrElse
                    Remote.VersionMinor <> VerMinor Then

                    Remote.ServiceVersion = VerInXML
                    ' The OS version is set only when it actually changed; the service version is
                    ' assigned whenever this block runs.
                    If Remote.VersionMajor <> VerMajor OrElse
                        Remote.VersionMinor <> VerMinor Then

                        Remote.SetOSVersion(VerMajor, VerMinor)
                    End If
                    ' Saves the changed server record so the new versions survive a restart.
                    ServerSet.UpdateDatabase()
                End If
            End If

        Catch ex As Exception
            ' Error context is attached and the exception is rethrown, so the caller still sees
            ' the failure.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            ' Finally also runs on the early Exit Sub paths, so every push is matched by a pop.
            cMELRADEX.MELRADEX_RoutinePop(EntryIndex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads space-separated switches from Command.CommandText. The first two characters,
    ''' upper-cased, name the switch and the rest is its value. /2, /3 and /4 write folder, schedule
    ''' and relation ids straight into Command. /S, /M and /R names are looked up only when no
    ''' schedule or relation id was given. For example, "/SNightly /37" gives ScheduleName "Nightly"
    ''' and ScheduleId 7, and the lookup is then skipped.
    ''' </summary>
    Private Sub ParseCommandText(ByVal Command As ZendaTec.CommandRequest)
        Dim EntryIndex As Integer
        Dim XferLine As String
        Dim ScheduleName As String = ""
        Dim RelationName As String = ""
        Dim SwitchData As String = ""

        Try
            EntryIndex = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ParseCommandText", -2)

            ' A null CommandText is treated as empty, so the loop does not run.
            XferLine = If(Command.CommandText, "")
            ' The loop ends only when XferLine is empty, so each parse call has to consume the
            ' token it returns.
            Do While Len(XferLine) <> 0
                Dim NextSwitch As String
                Dim DisplayId As String
                Dim SwitchValue As String

                NextSwitch = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(XferLine, " "))
                If Len(NextSwitch) <> 0 Then
                    ' Switch letters are matched without regard to case, so "/s" behaves like
                    ' "/S".
                    DisplayId = UCase(Left(NextSwitch, 2))
                    If Len(NextSwitch) > 2 Then
                        SwitchValue = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(Mid(NextSwitch, 3), " "))
                    Else
                        SwitchValue = ""
                    End If
                    Select Case DisplayId
                        Case "/R"
                            RelationName = SwitchValue

                        Case "/S"
                            ScheduleName = SwitchValue

                        Case "/M"
                            SwitchData = SwitchValue

                        Case "/2"
                            ' An unparsable value sets the id to 0, because TryParse writes 0 on
                            ' failure.
                            Integer.TryParse(SwitchValue, Command.FolderId)

                        Case "/3"
                            Integer.TryParse(SwitchValue, Command.ScheduleId)

                        Case "/4"
                            Integer.TryParse(SwitchValue, Command.RelationId)

                        ' Unknown switches are ignored without error.
                        Case Else
                    End Select
                End If
            Loop

            ' Explicit ids take precedence: a nonzero schedule or relation id skips all name
            ' lookups, even when names were also given.
            If Command.ScheduleId <> 0 OrElse Command.RelationId <> 0 Then
            ElseIf Len(SwitchData) = 0 AndAlso
                    Len(ScheduleName) = 0 AndAlso
                    Len(RelationName) = 0 Then

                'No need to convert the schedule/relation name to its corresponding Id value.
            Else
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.DesktopFolders, False, False, "")
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False, 0)
                If Len(SwitchData) > 0 OrElse
                        Len(ScheduleName) > 0 Then

                    ' The /M value serves as the schedule name only when /S was absent. Either one
                    ' takes priority over /R.
                    If Len(ScheduleName) = 0 Then
                        ScheduleName = SwitchData
                    End If
                    cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)

                    Dim Scheds As DBTables.SchedulesRow()

                    ' Single quotes are doubled so that a name containing an apostrophe matches
                    ' literally in the DataTable filter; for example, Bob's becomes 'Bob''s'.
                    Scheds = cSyncDBAccess.Tables.Schedules.Select("ScheduleName='" & Replace(ScheduleName, "'", "''") & "'")
                    ' Only a single exact match sets the ids. With no match, or with duplicates,
                    ' the ids keep their parsed values, which are usually 0.
                    If Scheds.Length = 1 Then
                        Command.ScheduleId = Scheds(0).ScheduleId
                        Command.FolderId = Scheds(0).DesktopFolderId
                        Exit Sub
                    End If
                Else
                    'Process based on relation name...
                    cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, False, False, "")
                    cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, False, 0)

                    Dim Rels As DBTables.RelationRootsRow() = cSyncDBAccess.Tables.RelationRoots.Select("RelationName='" & Replace(RelationName, "'", "''") & "'")
                    ' The same rule applies to relations: exactly one row must match, or the ids
                    ' stay unchanged.
                    If Rels.Length = 1 Then
                        Command.RelationId = Rels(0).RelationId
                        Command.FolderId = Rels(0).DesktopFolderId
                        Exit Sub
                    End If
                End If
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(EntryIndex)
        End Try
    End Sub
    ''' <summary>
    ''' A ScheduleId of 0 publishes every schedule, and any other value publishes only that
    ''' schedule. For each qualifying schedule it builds a PublisherInfo with connection details,
    ''' job status, the latest statistics and alert counts, then sends it to the status service.
    ''' Errors are reported and not rethrown, so one failure stops the remaining schedules but not
    ''' the caller.
    ''' </summary>
    Private Sub PublishScheduleStatus(ByVal ScheduleId As Integer,
                                      ByVal RefreshAlerts As Boolean)
        Dim EntryIndex As Integer

        Try
            EntryIndex = cMELRADEX.MELRADEX_RoutinePush("Scheduler.PublishScheduleStatus", -2)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(
                    String.Format("ScheduleId={0}, RefreshAlerts={1}", ScheduleId, RefreshAlerts), True, True)
            End If

            Dim dt As New DBTables.SchedulesDataTable
            ' All schedules are read, and the requested schedule is picked out in the loop below.
            cAdoNet.FillDataTable("Select * from Schedules ", Nothing, System.Data.CommandType.Text, 600, Nothing, Nothing, False,
                dt, 0, Nothing, Nothing, False)
            For Each Schedule As DBTables.SchedulesRow In dt.Rows
                If ScheduleId = 0 OrElse
                    Schedule.ScheduleId = ScheduleId Then

                    ' Schedules with either of these two flag bits set are never published.
                    If (Schedule.Flags And &H4000000) <> 0 OrElse
                        (Schedule.Flags And &H2000000) <> 0 Then
                    Else
                        ' A schedule naming another server is skipped unless flag bit 64 is set.
                        ' An empty SchedServer counts as this machine, and the name comparison
                        ' ignores case.
                        If Schedule.SchedServer.Length > 0 AndAlso
                            Not Schedule.SchedServer.Equals(DorleTra.MachineName.LocalMachine.ComputerName,
                                                            StringComparison.InvariantCultureIgnoreCase) AndAlso
                            (Schedule.Flags And 64) = 0 Then
                            'This schedule belongs to another server running the scheduler...
                        Else
                            Dim SegmentData As New ZendaTec.PublisherInfo

                            With SegmentData
                                .DBGuid = m_OurDBGUID
                                .Flags = 0
                                ' The preview flag wins when both tests would match, because the
                                ' second test is an ElseIf.
                                If (Schedule.Flags And &H1000000) <> 0 Then
                                    .Flags = .Flags Or ZendaTec.StatusPackage.StatusPkg_Flags.SyncItemPreviewIsActive
                                ElseIf (Schedule.Flags And &H6040000) <> 0 Then
                                    .Flags = .Flags Or ZendaTec.StatusPackage.StatusPkg_Flags.SyncItemIsActive
                                End If

                                Dim JobId As Guid = Guid.Empty
                                ' BusyAgentId has the form "serverId|jobGuid". A second part that
                                ' is not a valid Guid is swallowed and leaves JobId empty.
                                If Len(Schedule.BusyAgentId) > 0 Then
                                    Dim EntryComponents As String() = Schedule.BusyAgentId.Split("|"c)
                                    If EntryComponents.Length = 2 Then
                                        Try
                                            JobId = New Guid(EntryComponents(1))
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                                ' Without a usable job id, a new one is created and stored as
                                ' "0|guid", so later publishes for this schedule reuse the same
                                ' JobId. For example, "3|bad" is replaced by "0|" followed by a
                                ' new Guid.
                                If JobId = Guid.Empty Then
                                    .JobId = Guid.NewGuid
                                    Schedule.BusyAgentId = String.Format("{0}|{1}",
                                                                        0, .JobId.ToString)
                                    ' Jet binds the ? markers by position, in the order of the
                                    ' value array; SQL Server binds by the names.
                                    If cAdoNet.IsJet Then
                                        cAdoNet.ExecuteCmd(
                                            "Update Schedules Set BusyAgentId=? Where ScheduleId=? ",
                                            System.Data.CommandType.Text, 600,
                                            New Object() {Schedule.BusyAgentId, Schedule.ScheduleId},
                                            New String() {"@BusyAgentId", "@ScheduleId"},
                                            Nothing, False)
                                    Else
                                        cAdoNet.ExecuteCmd(
                                            "Update Schedules Set BusyAgentId=@BusyAgentId Where ScheduleId=@ScheduleId ",
                                            System.Data.CommandType.Text, 600,
                                            New Object() {Schedule.BusyAgentId, Schedule.ScheduleId},
                                            New String() {"@BusyAgentId", "@ScheduleId"},
                                            Nothing, False)
                                    End If
                                Else
                                    .JobId = JobId
                                End If
                                .ScheduleId = Schedule.ScheduleId

                                .PublisherDetailLevel = SubscribeRequest.StatusDetailFlags.dfDetailLevel_1
                                .StatusChange = PublisherInfo.StatusChangeFlags.csc_AlertsChanged

                                .DBConnectInfo = New DBConnectInfo
                                With .DBConnectInfo
                                    .DBGuid = SegmentData.DBGuid
                                    .JetPath = cAdoNet.JetPath
                                    .SQLDBName = cAdoNet.SQLDBName
                                    .SQLServerName = cAdoNet.SQLServerName
                                    .SQLFailServer = cAdoNet.SQLFailoverPartner
                                End With

                                ' Each section attached to the package also sets its StatusChange
                                ' bit, which tells the receiver which parts are filled.
                                .JobStatus = New JobStatus
                                .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.csc_JobStatusChanged
                                With .JobStatus
                                    .CurStep = 0
                                    .DBGuid = SegmentData.DBGuid
                                    .ExecId = Schedule.ExecId
                                    .FolderId = Schedule.DesktopFolderId
                                    .JobCompletedTime = Schedule.LastCompleted
                                    .JobDisplayId = ""
                                    .JobName = Schedule.ScheduleName
                                    .JobStartTime = Schedule.LastStarted
                                    ' Status letters map to job states, and an empty or unknown
                                    ' letter is reported as ready.
                                    Select Case Schedule.Status
                                        Case "H" : .JobStatus = JobObjectStatus.jsHalted
                                        Case "B" : .JobStatus = JobObjectStatus.JobBusy
                                        Case "D" : .JobStatus = JobObjectStatus.JobDone
                                        Case "M" : .JobStatus = JobObjectStatus.JobManualSyncActive
                                        Case "R" : .JobStatus = JobObjectStatus.jsPaused
                                        Case Else : .JobStatus = JobObjectStatus.jsReady
                                    End Select
                                    ' ScheduleType 1 is reported as a restore job, and every other
                                    ' type as a schedule.
                                    If Schedule.ScheduleType = 1 Then
                                        .JobType = SyncObjectTypes.otRestore
                                    Else
                                        .JobType = SyncObjectTypes.otSchedule
                                    End If
                                    .NextExecution = Schedule.NextExecution
                                    .NumSteps = 1
                                    .RelationId = 0
                                    .RelationStartTime = #1/1/1900#
                                    .ScheduleId = Schedule.ScheduleId
                                    .ServerName = Schedule.SchedServer
                                    ' An empty SchedServer is reported as the local machine, which
                                    ' matches the ownership test above.
                                    If Len(.ServerName) = 0 Then
                                        .ServerName = DorleTra.MachineName.LocalMachine.ComputerName
                                    End If
                                End With

                                Dim JobStats As New DBTables.JobStatisticsDataTable
                                ' Fetches the most recent schedule-level statistics row
                                ' (RelationId=0), ordered by CompletionTime.
                                cAdoNet.FillDataTable("Select top 1 * from JobStatistics " &
                                                      String.Format(
                                                        "Where ScheduleId={0} and RelationId=0 order by CompletionTime desc",
                                                        Schedule.ScheduleId),
                                                        Nothing, System.Data.CommandType.Text, 600, Nothing, Nothing, False,
                                                        JobStats, 0, Nothing, Nothing, False)
                                .JobStatistics = New JobStatistics
                                .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.csc_JobStatisticsChanged
                                With .JobStatistics
                                    ' When the schedule has no statistics row, the counters keep
                                    ' the defaults of a new JobStatistics, and only the alert
                                    ' counts are filled in.
                                    If JobStats.Rows.Count > 0 Then
                                        Dim StatsRow As DBTables.JobStatisticsRow = JobStats(0)
                                        .BytesCopied = CLng(StatsRow.BytesCopied)
                                        .BytesTransmitted = CLng(StatsRow.BytesTransmitted)
                                        .FilesAdded = StatsRow.FilesAdded
                                        .FilesAltered = StatsRow.FilesAltered
                                        ' Column names differ from package names here:
                                        ' FilesRemoved and FoldersRemoved feed the Deleted
                                        ' counters, and NumErrors feeds NumWarnings.
                                        .FilesDeleted = StatsRow.FilesRemoved
                                        .FilesReplaced = StatsRow.FilesReplaced
                                        .FilesScanned = StatsRow.FilesScanned
                                        .FolderAndSubScans = 0
                                        .FolderRootScans = 0
                                        .FoldersAdded = StatsRow.FoldersAdded
                                        .FoldersAltered = StatsRow.FoldersAltered
                                        .FoldersDeleted = StatsRow.FoldersRemoved
                                        .FolderSingleScans = 0
                                        .FoldersScanned = StatsRow.FoldersScanned
                                        .JournalItemsProcessed = 0
                                        .JournalItemsSkipped = 0
                                        .NumActiveTasks = 0
                                        .NumExceptions = StatsRow.NumExceptions
                                        .NumLocks = 0
                                        .NumQueuedForRetry = 0
                                        .NumQueuedTasks = 0
                                        .NumWarnings = StatsRow.NumErrors
                                    End If

                                    Dim AlertSummary As AlertMessage.AlertStatistics
                                    ' Alert counts are taken relative to the schedule's
                                    ' LastStarted time, whether or not a statistics row exists.
                                    AlertSummary = cSyncCommon.cAlertMessage.GetAlertStatistics(Schedule.ScheduleId,
                                                                                                Schedule.LastStarted)
                                    .NumAlerts = AlertSummary.NumCurrentAlerts
                                    .NumResolvedAlerts = AlertSummary.NumCurrentResolvedAlerts
                                    .TotalAlerts = AlertSummary.PriorAlerts
                                End With

                                ' For busy or manual-sync schedules, the server named in
                                ' BusyAgentId is asked to send its live status package. A "0|guid"
                                ' value written above targets ServerSet(0).
                                If RefreshAlerts Then
                                    If Schedule.Status = "B" OrElse
                                        Schedule.Status = "M" Then

                                        Dim EntryComponents As String() = Schedule.BusyAgentId.Split("|"c)
                                        Dim ServerId As Integer = CInt(EntryComponents(0))
                                        Dim BusyJobId As Guid = New Guid(EntryComponents(1))

                                        With ServerSet(ServerId).ComService
                                            Dim RqstInfo As New ZendaTec.CommandRequest
                                            With RqstInfo
                                                .CommandType = CommandTypes.MELRADEX_GET_STATUS_PACKAGE
                                                .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                                                .JobId = BusyJobId
                                                .PermissionsGranted = PermissionGrantedFlags.None
                                                .ProgramType = cMELRADEX.MELRADEXProgramId
                                                .RelationId = 0
                                                .RequestorGroups = ""
                                                .RequestorMachine = DorleTra.MachineName.LocalMachine.ComputerName
                                                .RequestorUserId = "System"
                                                .ScheduleId = Schedule.ScheduleId
                                            End With
                                            .StatusSendCommand(RqstInfo)
                                        End With
                                    End If
                                End If
                            End With

                            ' The package is sent only if the status service connection succeeds;
                            ' otherwise this schedule's status is not delivered on this pass.
                            If ConnectToStatusService() Then
                                StatusServer.StatusPublish(SegmentData)
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' The error is reported but not rethrown, so callers such as ProcessSatisfyAlert carry
            ' on.
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(EntryIndex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a SELECT on Alerts from the event-time window and the query flags, then replaces
    ''' Command.StatusAlerts with one StatusAlert per matching row.
    ''' </summary>
    Private Sub ProcessAlertQuery(ByVal Command As ZendaTec.CommandRequest)
        Dim EntryIndex As Integer
        Dim DbOpened As Boolean

        Try
            EntryIndex = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ProcessAlertQuery", -2)

            ' The database is closed in Finally only when DbOpened comes back True from this call.
            cAdoNet.OpenDatabase("", DbOpened, True)

            With Command
                Dim Alerts As New DBTables.AlertsDataTable
                ' Names and values are kept in matching order, because Jet binds the ? markers by
                ' position; each optional filter appends to both lists in the same order as its
                ' SQL.
                Dim ParmNames As New List(Of String)(New String() {"@LowEventTime", "@HighEventTime"})
                Dim Params As New List(Of Object)(New Object() {.StatusAlertQuery.LowEventTime,
                                                                .StatusAlertQuery.HighEventTime})
                Dim Sqlstmt As String = "Select a.* from Alerts as a Where "
                If cAdoNet.IsJet Then
                    Sqlstmt = Sqlstmt & "a.EventTime >= ? and a.EventTime <= ? "
                Else
                    Sqlstmt = Sqlstmt & "a.EventTime >= @LowEventTime and a.EventTime <= @HighEventTime "
                End If
                ' The resolved filter depends on two bits. With only Resolved set, it adds
                ' IsResolved=1. With only NotResolved set, or with neither set, it adds
                ' IsResolved=0. With both set, no filter is added.
                If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.Resolved) = 0 OrElse
                    (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.NotResolved) = 0 Then
                    If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.Resolved) Then
                        Sqlstmt = Sqlstmt & "and a.IsResolved=1 "
                    Else
                        Sqlstmt = Sqlstmt & "and a.IsResolved=0 "
                    End If
                End If
                ' A nonzero ScheduleId always narrows the query, with no flag needed.
                If .ScheduleId <> 0 Then
                    Sqlstmt = Sqlstmt & String.Format("and a.ScheduleId={0} ",
                                                      .ScheduleId)
                End If
                If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.BySpecificRelation) Then
                    Sqlstmt = Sqlstmt & String.Format("and a.RelationId={0} ",
                                                      .RelationId)
                End If
                If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.BySpecificComputer) Then
                    Sqlstmt = Sqlstmt & String.Format("and a.NodeId={0} ",
                                                      .NodeId)
                End If
                If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.BySpecificFileName) Then
                    ParmNames.Add("@FileName")
                    Params.Add(.FileName)
                    If cAdoNet.IsJet Then
                        Sqlstmt = Sqlstmt & "and a.FileName=? "
                    Else
                        Sqlstmt = Sqlstmt & "and a.FileName=@FileName "
                    End If
                End If
                ' SinceLastScan applies only when ScheduleId is nonzero, and it compares each
                ' alert with its own schedule's LastStarted.
                If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.SinceLastScan) Then
                    If .ScheduleId Then
                        Sqlstmt = Sqlstmt & "and a.EventTime >= (select s.LastStarted from Schedules as s where s.ScheduleId=a.ScheduleId) "
                    End If
                End If
                cAdoNet.FillDataTable(
                    Sqlstmt, Nothing, System.Data.CommandType.Text, 600,
                    Params.ToArray,
                    ParmNames.ToArray,
                    False,
                    Alerts, 0, Nothing, Nothing, False)
                ' A new list is assigned on every call, so the result is empty rather than stale
                ' when no rows match.
                .StatusAlerts = New List(Of ZendaTec.StatusAlert)
                For Each Alert As DBTables.AlertsRow In Alerts
                    Dim NewAlert As New ZendaTec.StatusAlert
                    With NewAlert
                        .AlertId = Alert.AlertId
                        .AlertType = Alert.AlertType
                        .DestNodeId = Alert.NodeId
                        .DestRootId = Alert.DestRootId
                        ' A negative DestRootId falls back to the alert's SourceRootId.
                        If .DestRootId < 0 Then
                            .DestRootId = Alert.SourceRootId
                        End If
                        .DisplayPath = Alert.DisplayPath
                        .EventCategory = Alert.EventCategory
                        .EventSeverity = Alert.EventSeverity
                        .EventTime = Alert.EventTime
                        .FileName = Alert.FileName
                        .Flags = Alert.Flags
                        .IsResolved = Alert.IsResolved
                        .Message = Alert.Message
                        .RelationId = Alert.RelationId
                        .ReportTime = Alert.ReportTime
                        .ResolvedByUser = Alert.ResolvedByUser
                        .ScheduleId = Alert.ScheduleId
                    End With
                    .StatusAlerts.Add(NewAlert)
                Next
            End With

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            If DbOpened Then
                cAdoNet.CloseDB(False)
            End If

            cMELRADEX.MELRADEX_RoutinePop(EntryIndex)
        End Try
    End Sub
    ''' <summary>
    ''' Marks unresolved alerts as resolved, stamping them with "user on machine" and the current
    ''' UTC time. The alerts are chosen either by the id list in CommandText or by the same filters
    ''' ProcessAlertQuery uses. It then republishes schedule status with alerts refreshed. On every
    ''' path, CommandText is overwritten with a result message that ends with the resolved count.
    ''' </summary>
    Private Sub ProcessSatisfyAlert(ByVal Command As ZendaTec.CommandRequest)
        Dim EntryIndex As Integer
        Dim dbOpened As Boolean
        Dim ResolveCount As Integer
        Dim Result As String = ""

        Try
            EntryIndex = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ProcessSatisfyAlert", -2)

            cAdoNet.OpenDatabase("", dbOpened, True)

            With Command
                ' For example, user "jo" on machine "PC1" is recorded as "jo on PC1".
                Dim ResolvedBy As String = String.Format("{0} on {1}",
                                                         .RequestorUserId,
                                                         .RequestorMachine)
                Dim ParmNames As New List(Of String)(New String() {"@ResolvedByUser", "@ReportTime"})
                ' The values are ordered to match the markers: ResolvedByUser first, then
                ' ReportTime, then the time window and the file name.
                Dim Params As New List(Of Object)(New Object() {ResolvedBy, Date.UtcNow})
                Dim SqlStmt As String = "Update a Set IsResolved=1, "
                If cAdoNet.IsJet Then
                    SqlStmt = SqlStmt & "ResolvedByUser=?, ReportTime=? from Alerts as a "
                Else
                    SqlStmt = SqlStmt & "ResolvedByUser=@ResolvedByUser, ReportTime=@ReportTime from Alerts as a "
                End If
                ' Only alerts that are currently unresolved are updated, so each alert is counted
                ' once even if the request is repeated.
                SqlStmt = SqlStmt & "Where IsResolved=0 "
                If .ScheduleId <> 0 Then
                    SqlStmt = SqlStmt & String.Format("and a.ScheduleId={0} ",
                                                      .ScheduleId)
                End If

                ' When CommandText holds ids, the time window and flag filters are skipped, but a
                ' nonzero ScheduleId still applies.
                If Len(.CommandText) > 0 Then
                    Dim AlertIds As New List(Of String)
                    For Each IdText As String In .CommandText.Split(","c)
                        Dim AlertId As Integer
                        ' Entries that are not integers are dropped; for example, " 12, x,40"
                        ' gives "in (12,40)".
                        If Integer.TryParse(Trim(IdText), AlertId) Then AlertIds.Add(AlertId.ToString)
                    Next
                    ' With no valid ids, "in (NULL)" matches no row, so nothing is resolved
                    ' instead of every alert in scope.
                    If AlertIds.Count = 0 Then AlertIds.Add("NULL")
                    SqlStmt = SqlStmt & "and a.AlertId in (" & String.Join(",", AlertIds) & ") "
                Else
                    ParmNames.Add("@LowEventTime")
                    Params.Add(.StatusAlertQuery.LowEventTime)
                    ParmNames.Add("@HighEventTime")
                    Params.Add(.StatusAlertQuery.HighEventTime)

                    If cAdoNet.IsJet Then
                        SqlStmt = SqlStmt & "and a.EventTime >= ? and a.EventTime <= ? "
                    Else
                        SqlStmt = SqlStmt & "and a.EventTime >= @LowEventTime and a.EventTime <= @HighEventTime "
                    End If
                    If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.Resolved) = 0 OrElse
                        (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.NotResolved) = 0 Then
                        If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.Resolved) Then
                            SqlStmt = SqlStmt & "and a.IsResolved=1 "
                        Else
                            SqlStmt = SqlStmt & "and a.IsResolved=0 "
                        End If
                    End If
                    If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.BySpecificRelation) Then
                        SqlStmt = SqlStmt & String.Format("and a.RelationId={0} ",
                                                          .RelationId)
                    End If
                    If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.BySpecificComputer) Then
                        SqlStmt = SqlStmt & String.Format("and a.NodeId={0} ",
                                                          .NodeId)
                    End If
                    If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.BySpecificFileName) Then
                        ParmNames.Add("@FileName")
                        Params.Add(.FileName)
                        If cAdoNet.IsJet Then
                            SqlStmt = SqlStmt & "and a.FileName=? "
                        Else
                            SqlStmt = SqlStmt & "and a.FileName=@FileName "
                        End If
                    End If
                    If (.StatusAlertQuery.Flags And ZendaTec.SubscribeRequest.StatusAlertFlags.SinceLastScan) Then
                        If .ScheduleId Then
                            SqlStmt = SqlStmt & "and a.EventTime >= (select s.LastStarted from Schedules as s where s.ScheduleId=a.ScheduleId) "
                        End If
                    End If
                End If
                ' The value returned by ExecuteCmd is added to ResolveCount, which feeds the
                ' message built in Finally.
                ResolveCount += cAdoNet.ExecuteCmd(
                    SqlStmt,
                    System.Data.CommandType.Text, 600,
                    Params.ToArray,
                    ParmNames.ToArray,
                    Nothing, False)
                ' Republishes the affected schedule, or every schedule when ScheduleId is 0, and
                ' asks busy jobs for fresh packages.
                PublishScheduleStatus(Command.ScheduleId, True)
            End With

        Catch ex As Exception
            ' The exception is not rethrown; its text goes into the result message instead.
            MELRADEX_AssertErrAttach(ex, "", "")
            If Len(Result) > 0 Then Result = Result & ControlChars.NewLine
            Result = Result & "Unexpected error while processing satisfy alert request. " & MELRADEX_ExceptionMessage(ex)

        Finally
            If dbOpened Then
                cAdoNet.CloseDB(False)
            End If
            If Len(Result) > 0 Then Result = Result & ControlChars.NewLine
            ' The count is appended on every path; a failure before the update reports "0 alerts
            ' marked as resolved." after the error text.
            Result = Result & String.Format("{0:n0} alerts marked as resolved. ",
                                            ResolveCount)
            ' CommandText now carries the result text, replacing the id list the request came
            ' with.
            Command.CommandText = Result

            cMELRADEX.MELRADEX_RoutinePop(EntryIndex)
        End Try
    End Sub
End Class
