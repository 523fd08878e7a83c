' Processes a retry request for sync alerts and writes a text summary back into the request's
' CommandText. Alert rows are chosen either by a comma-separated list of alert ids or by an
' event-time window narrowed by status-query flags. Each alert's display path is made relative to
' its relation's root path. If the alert's schedule is busy, the path goes to that server's
' ComService. Otherwise a path at the root deactivates the node, and any other path becomes a new
' Processing_Retry queue row. Handled alerts are then marked resolved in bulk, and a static mutex
' lets only one call run at a time.
Option Explicit On
Option Strict On
Imports SPSL.SDCS.Common.cMELRADEXTools
Imports SPSL.SDCS.Common
Imports SPSL.SDCS.File_Utils
Imports SPSL.FileIOWrapper
Imports SPSL.SDCS.SqlEve.SqlEveHandler.SqlEveTable
Imports SPSL.SQLeonardo
Imports System.ServiceProcess
Imports SPSL.LogThis
Imports SPSL.Enums
Imports SPSL.Enums.FileSavingFlags
Imports SPSL.SDCS.Common.MELRADEXTools
Imports SPSL.SDCS.Common.MELRADEXTools.MELRADEXException
Imports System.Data.Common
Imports SPSL.UsageDetect
Imports System.Globalization
Imports SPSL.SDCS.Common.cTypeDefs.SpecialFileVersionNums
Imports SPSL.SDCS.Common.cTypeDefs
Imports SPSL.SDCS.SqlEve
Imports System.Threading
Imports SSync.CertificateManager
Imports SSync
Imports System.Data.SqlTypes
Imports SyncSchedulerLib.LogLib
Imports SPSL.SDCS.Common.MiscProcedures
Imports SPSL.SDCS.Common.cFileOps
Imports SyncObjSecurityLib
Imports SyncCommonLib
Imports SyncLicenseLib
Imports SyncObjService
Imports System.Data.SqlClient
Imports SPSL.SDCS.SqlEve.SqlEveHandler
Imports SPSL.SDCS.SqlEve.cTypeDefsSqlEve
Imports SPSL.SDCS.SqlEve.SqlEveHandler.SqlSchema
Imports SyncDBLib
Imports ZendaTec
Imports MELRADEXComServiceSetLib
Imports QuaroTo
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXComCodeLib
Imports MELRADEXDBLib4
Imports DorleTra
Imports MELRADEXScheduleSetLib
Imports SyncUtilLib

Partial Public Class Scheduler

#Region "Enums"
    ''' <summary>
    ''' Only the first member has an explicit value, so the rest count up from it:
    ''' AlarmInitScheduler is 2, AlarmAsyncMsgsAvailable is 3 and AlarmTerminateScheduler is 4.
    ''' </summary>
    Public Enum SchedulerAlarms
        AlarmScanSched = 1
        AlarmInitScheduler
        ''' <summary>
        ''' Signals that there is an item to be transferred via ComService for any ServerId.
        ''' </summary>
        ''' <remarks></remarks>
        AlarmAsyncMsgsAvailable
        AlarmTerminateScheduler
    End Enum

    ''' <summary>
    ''' These values match the Win32 service current-state codes, from stopped (1) to paused (7).
    ''' </summary>
    Private Enum ServiceState
        SERVICE_STOPPED = &H1
        SERVICE_START_PENDING = &H2
        SERVICE_STOP_PENDING = &H3
        SERVICE_RUNNING = &H4
        SERVICE_CONTINUE_PENDING = &H5
        SERVICE_PAUSE_PENDING = &H6
        SERVICE_PAUSED = &H7
    End Enum
#End Region

    ''' <summary>
    ''' Seven 32-bit fields in the same order as the Win32 SERVICE_STATUS structure, so currentState
    ''' holds one of the ServiceState codes.
    ''' </summary>
    Private Structure SERVICE_STATUS
        Dim serviceType As Integer
        Dim currentState As Integer
        Dim controlsAccepted As Integer
        Dim win32ExitCode As Integer
        Dim serviceSpecificExitCode As Integer
        Dim checkPoint As Integer
        Dim waitHint As Integer
    End Structure


    Private Class CountsForScheduler
        Public Property NumActiveJobs As Integer
        Public Property NumActiveSchedules As Integer
    End Class

    ''' <summary>
    ''' The caller fills in ScheduleId, CommandText (alert ids), StatusAlertQuery, RelationId,
    ''' NodeId, FileName and requestor details. The outcome comes back in Command.CommandText, which
    ''' overwrites the incoming id list.
    ''' </summary>
    Private Sub ProcessRetryAlert(Command As CommandRequest)
        Dim StartIdx As Integer

        ' A Static local in an instance method belongs to the Scheduler instance, so this unnamed
        ' mutex makes calls on one instance run one at a time.
        Static m_mtx As New Mutex(False)
        Dim Retval As String = ""
        Dim NumRetries As Integer
        Dim WasOpen As Boolean
        Dim tbAlerts As New SyncDBLib.DBTables.AlertsDataTable
        Dim tbSchedules As SyncDBLib.DBTables.SchedulesDataTable

        Try
            ' The index returned here is passed to MELRADEX_RoutinePop in the Finally block.
            StartIdx = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ProcessRetryAlert", -2)

            ' Waits with no timeout until any other call on this instance releases the mutex in
            ' its Finally block.
            m_mtx.WaitOne()

            'Open the database.
            cAdoNet.OpenDatabase("", WasOpen, True)

            ' The query ends in "Where ", so the next step must always add a first condition that
            ' the later "and ..." clauses can attach to.
            Dim StrSqlCmd As String = "Select a.* from Alerts as a Where "
            With Command
                ' A ScheduleId of 0 means alerts from all schedules are considered.
                If .ScheduleId <> 0 Then
                    StrSqlCmd &= String.Format("a.ScheduleId={0} ", .ScheduleId)
                Else
                    StrSqlCmd &= "a.ScheduleId <> -1 "     'dummy condition
                End If
                ' When alert ids are given, the time window and status flags are ignored
                ' completely.
                If Len(.CommandText) > 0 Then
                    Dim AlertIds As New List(Of String)
                    For Each IdText As String In .CommandText.Split(","c)
                        Dim AlertIdValue As Long
                        ' Entries that do not parse are dropped, and each kept id is rewritten
                        ' from its numeric value, so only digits and a sign reach the SQL. For
                        ' example, "12, x, 7" becomes "in (12,7)".
                        If Long.TryParse(IdText.Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, AlertIdValue) Then
                            AlertIds.Add(AlertIdValue.ToString(CultureInfo.InvariantCulture))
                        End If
                    Next
                    ' If no entry parses, "-1" is used so the IN list is never empty and the SQL
                    ' stays valid.
                    If AlertIds.Count = 0 Then AlertIds.Add("-1")
                    StrSqlCmd &= "and a.AlertId in (" & String.Join(",", AlertIds) & ") "
                    cAdoNet.FillDataTable(StrSqlCmd, Nothing, CommandType.Text, 600, Nothing, Nothing, False, tbAlerts, 0, Nothing, Nothing, False)
                Else
                    ' Names and values are kept in parallel lists, so position i in one matches
                    ' position i in the other.
                    Dim ParamNames As New List(Of String) From {"@LowEventTime",
                                                                "@HighEventTime"}
                    Dim ParamValues As New List(Of Object) From {.StatusAlertQuery.LowEventTime,
                                                                 .StatusAlertQuery.HighEventTime}

                    ' Jet uses positional "?" markers, so the order of the clauses must match the
                    ' order of ParamValues: low time, high time, then the file name if present.
                    If cAdoNet.IsJet Then
                        StrSqlCmd &= "and a.EventTime >= ? and a.EventTime <= ? "
                    Else
                        StrSqlCmd &= "and a.EventTime >= @LowEventTime and a.EventTime <= @HighEventTime "
                    End If

                    'determine additional selection criteria from the status-query fields specified.
                    If ((.StatusAlertQuery.Flags And SubscribeRequest.StatusAlertFlags.Resolved) = 0) OrElse
                       ((.StatusAlertQuery.Flags And SubscribeRequest.StatusAlertFlags.NotResolved) = 0) Then
                        ' This is reached only when the two flags are not both set. Only
                        ' Resolved selects resolved alerts, and any other case selects
                        ' unresolved ones. With both flags set, no IsResolved filter is applied.
                        If (.StatusAlertQuery.Flags And SubscribeRequest.StatusAlertFlags.Resolved) <> 0 Then
                            StrSqlCmd &= "and a.IsResolved=1 "
                        Else
                            StrSqlCmd &= "and a.IsResolved=0 "
                        End If
                    End If

                    If (.StatusAlertQuery.Flags And SubscribeRequest.StatusAlertFlags.BySpecificRelation) <> 0 Then
                        ' RelationId and NodeId are written into the SQL text rather than passed
                        ' as parameters, so they do not change the parameter lists or the "?"
                        ' order.
                        StrSqlCmd &= String.Format("and a.RelationId={0} ", .RelationId)
                    End If

                    If (.StatusAlertQuery.Flags And SubscribeRequest.StatusAlertFlags.BySpecificComputer) <> 0 Then
                        StrSqlCmd &= String.Format("and a.NodeId={0} ", .NodeId)
                    End If

                    If (.StatusAlertQuery.Flags And SubscribeRequest.StatusAlertFlags.BySpecificFileName) <> 0 Then
                        ' Added after the two time values, which matches where its "?" appears in
                        ' the Jet query.
                        ParamNames.Add("@FileName")
                        ParamValues.Add(.FileName)
                        If cAdoNet.IsJet Then
                            StrSqlCmd &= "and a.FileName=? "
                        Else
                            StrSqlCmd &= "and a.FileName=@FileName "
                        End If
                    End If

                    ' Applied only when a schedule is named. The subquery compares each alert
                    ' against the LastStarted time of that alert's own schedule.
                    If (.StatusAlertQuery.Flags And SubscribeRequest.StatusAlertFlags.SinceLastScan) <> 0 AndAlso
                       .ScheduleId <> 0 Then
                        StrSqlCmd &= "and a.EventTime >= (select s.LastStarted from Schedules as s where s.ScheduleId=a.ScheduleId) "
                    End If

                    cAdoNet.FillDataTable(StrSqlCmd, Nothing, CommandType.Text, 600, ParamValues.ToArray(), ParamNames.ToArray(), False, tbAlerts, 0, Nothing, Nothing, False)
                End If
            End With

            tbSchedules = New SyncDBLib.DBTables.SchedulesDataTable
            ' All schedules are loaded once so that each alert can find its schedule without
            ' another query.
            cAdoNet.FillDataTable(String.Format("Select * from Schedules"), Nothing, CommandType.Text, 600, Nothing, Nothing, False, tbSchedules, 0, Nothing, Nothing, False)

            Dim tbRootPaths As New SyncDBLib.DBTables.RootPathsDataTable

            Dim CmdRequest As New CommandRequest

            CmdRequest.CommandType = CommandRequest.CommandTypes.SendMessage
            ' New Guid throws if the stored database GUID text is not a valid GUID, and the outer
            ' Catch then records the error.
            CmdRequest.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
            CmdRequest.PermissionsGranted = PermissionGrantedFlags.None
            CmdRequest.ProgramType = cMELRADEX.MELRADEXProgramId
            CmdRequest.RelationId = 0
            ' Sum of Alerts rows marked resolved. It decides whether schedule status is published
            ' at the end.
            Dim ChangeOccurred As Integer

            With CmdRequest
                .RequestorGroups = Command.RequestorGroups
                .RequestorMachine = Command.RequestorMachine
                .RequestorUserId = Command.RequestorUserId
            End With


            'alerts that are to be marked as resolved.
            Dim AlertsNotResolved As New List(Of SyncDBLib.DBTables.AlertsRow)

            'tbAlerts is the set of alerts that need a retry operation done.
            Try
                For Each AlertRow As SyncDBLib.DBTables.AlertsRow In tbAlerts
                    'look at AlertRow, find the schedule that caused this failure by 
                    'doing a retry operation on the schedule

                    With AlertRow

                        ' The destination root is preferred and the source root is used as a
                        ' fallback. An alert with both roots negative is skipped. For example,
                        ' DestRootId -1 with SourceRootId 2 gives RootNumber 2.
                        Dim RootNumber As Integer = .DestRootId
                        If .DestRootId < 0 Then
                            If .SourceRootId < 0 Then
                                Continue For
                            Else
                                RootNumber = .SourceRootId
                            End If
                        End If

                        Dim ComService As ComServiceItem = Nothing

                        ' The ComService route is tried only for alerts that have a relation and a
                        ' file name, and only while their schedule's status is "B" or "M".
                        If .RelationId > 0 AndAlso Len(.FileName) > 0 Then
                            Dim Sched = (From s In tbSchedules Where s.ScheduleId = AlertRow.ScheduleId).FirstOrDefault
                            If Sched IsNot Nothing AndAlso
                                (Sched.Status = "B" OrElse Sched.Status = "M") Then
                                ' BusyAgentId must look like "serverId|jobGuid". CInt or New Guid
                                ' throws on any other form, which ends the loop through the inner
                                ' Catch.
                                Dim StrSplit As String() = Sched.BusyAgentId.Split("|"c)
                                Dim ServerId As Integer = CInt(StrSplit(0))
                                Dim JobId As Guid = New Guid(StrSplit(1))

                                ' ServerSet is indexed by the ServerId parsed from BusyAgentId.
                                ComService = ServerSet(ServerId).ComService

                                With CmdRequest
                                    .CommandType = CommandRequest.CommandTypes.SendMessage
                                    .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                                    .FolderId = Sched.DesktopFolderId
                                    .JobId = JobId
                                    .PermissionsGranted = PermissionGrantedFlags.None
                                    .ProgramType = cMELRADEX.MELRADEXProgramId
                                    .RelationId = AlertRow.RelationId
                                    .RequestorGroups = Command.RequestorGroups
                                    .RequestorMachine = Command.RequestorMachine
                                    .RequestorUserId = Command.RequestorUserId
                                    .ScheduleId = AlertRow.ScheduleId
                                End With

                            End If
                        End If

                        ' An empty DisplayPath becomes "\" with no root lookup. That reaches the
                        ' node-deactivation branch unless the ComService call returns data.
                        If Len(AlertRow.DisplayPath) = 0 Then
                            CmdRequest.CommandText = "\"
                        Else
                            If AlertRow.DisplayPath.StartsWith("[") Then
                                ' A leading "[...]" prefix is removed, so "[X]C:\Data\f.txt"
                                ' becomes "C:\Data\f.txt". If there is no "]", IndexOf gives -1,
                                ' which makes the start 0 and keeps the whole text.
                                Dim PathStartIdx As Integer = AlertRow.DisplayPath.IndexOf("]"c) + 1
                                CmdRequest.CommandText = AlertRow.DisplayPath.Substring(PathStartIdx)
                            Else
                                CmdRequest.CommandText = AlertRow.DisplayPath
                            End If

                            If cAdoNet.IsJet Then
                                cAdoNet.FillDataTable("Select * from RootPaths Where RelationId=? and RootNumber=? ",
                                                      Nothing, CommandType.Text, 600,
                                                      {AlertRow.RelationId, RootNumber},
                                                      {"@RelationId", "@RootNumber"}, False,
                                                      tbRootPaths, 0, Nothing, Nothing, False)
                            Else
                                cAdoNet.FillDataTable("Select * from RootPaths Where RelationId=@RelationId and RootNumber=@RootNumber ",
                                                      Nothing, CommandType.Text, 600,
                                                      {AlertRow.RelationId, RootNumber},
                                                     {"@RelationId", "@RootNumber"}, False,
                                                      tbRootPaths, 0, Nothing, Nothing, False)
                            End If

                            Dim RootPathText As String
                            RootPathText = (From rp In tbRootPaths
                                            Where rp.RelationId = AlertRow.RelationId AndAlso
                                                  rp.RootNumber = RootNumber).Select(Function(rp) rp.RootPath).FirstOrDefault

                            ' Without a root path the alert cannot be made relative. The message
                            ' goes into Retval and the alert is skipped without being resolved.
                            If Len(RootPathText) = 0 Then
                                Dim Msg As String = $"Failed to find root path for RelationId={AlertRow.RelationId}, DestRootId={AlertRow.DestRootId}, SourceRootId={AlertRow.SourceRootId}"
                                If Len(Retval) > 0 Then Retval &= vbCrLf
                                Retval &= Msg
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(Msg, True, True)
                                End If
                                Continue For
                            End If

                            ' The prefix check ignores case. For example, root "C:\Data" and path
                            ' "c:\data\sub\f.txt" leave "\sub\f.txt".
                            If CmdRequest.CommandText.ToUpperInvariant.StartsWith(RootPathText.ToUpperInvariant) Then
                                CmdRequest.CommandText = CmdRequest.CommandText.Substring(Len(RootPathText))
                            Else
                                Dim Msg As String
                                Msg = $"Path did not start with the root path for RelationId={AlertRow.RelationId}, DestRootId={AlertRow.DestRootId}, SourceRootId={AlertRow.SourceRootId}"

                                If Len(Retval) > 0 Then Retval &= vbCrLf
                                Retval &= Msg

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(Msg, True, True)
                                End If
                                Continue For
                            End If
                        End If


                        ' A trailing ".~~" plus one more character is cut back to the last "~"
                        ' before it. For example, "\d\f.txt~12.~~5" (length 15) has ".~~" at index
                        ' 11, the last "~" at or before index 10 is at 8, and the result is
                        ' "\d\f.txt".
                        If Len(CmdRequest.CommandText) > 10 Then
                            With CmdRequest.CommandText
                                If .Substring(.Length - 4, 3) = ".~~" Then
                                    Dim Idx As Integer = .LastIndexOf("~"c, .Length - 5)
                                    If Idx > 0 Then
                                        CmdRequest.CommandText = .Substring(0, Idx)
                                    End If
                                End If
                            End With
                        End If

                        'Send the command to the node associated with the Alert item.
                        If ComService IsNot Nothing Then
                            ' After the call, a Nothing ExData marks the alert for resolving and
                            ' skips the rest of its handling. Otherwise processing falls through
                            ' to the deactivate-or-requeue step.
                            CmdRequest.NodeId = AlertRow.NodeId
                            ComService.StatusSendCommand(CmdRequest)
                            If CmdRequest.ExData Is Nothing Then
                                AlertsNotResolved.Add(AlertRow)
                                Continue For
                            End If
                        End If

                        'if the path resolved to the root of the relation then deactivate the node.
                        If CmdRequest.CommandText.EndsWith("\") Then
                            If cAdoNet.IsJet Then
                                Dim tbNodes As New SyncDBLib.DBTables.NodesDataTable
                                cAdoNet.FillDataTable("Select * from Nodes Where RelationId=? and NodeId=? ", Nothing, CommandType.Text, 600,
                                                            {AlertRow.RelationId, AlertRow.NodeId}, {"@RelationId", "@NodeId"}, False,
                                                            tbNodes, 0, Nothing, Nothing, False)
                                ' Jet cannot OR inside the UPDATE, so the current flags are read
                                ' and combined here. If no node row is found, FirstOrDefault gives
                                ' 0 and the update changes no rows.
                                Dim NewFlags As Integer = (From node In tbNodes Select node.Flags).FirstOrDefault Or SyncCommon.Nodes_Flags.Deactivated

                                NumRetries += cAdoNet.ExecuteCmd("Update Nodes Set Flags=? Where RelationId=? and NodeId=? ", CommandType.Text, 600,
                                                           {NewFlags, AlertRow.RelationId, AlertRow.NodeId},
                                                           {"@NewFlags", "@RelationId", "@NodeId"}, Nothing, False)

                            Else
                                NumRetries += cAdoNet.ExecuteCmd("Update Nodes Set Flags=(Flags | @NewFlag) Where RelationId=@RelationId and NodeId=@NodeId ", CommandType.Text, 600,
                                                           {SyncCommon.Nodes_Flags.Deactivated, AlertRow.RelationId, AlertRow.NodeId},
                                                           {"@NewFlag", "@RelationId", "@NodeId"}, Nothing, False)
                            End If


                            AlertsNotResolved.Add(AlertRow)

                        Else

                            'requeue a copy of this item.
                            If AlertRow.RelationId = 0 OrElse RootNumber <= 0 Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"No RelationId or DestRootId available for AlertId={AlertRow.AlertId}", True, True)
                                Continue For
                            End If
                            Dim NewQRow As SyncDBLib.DBTables.QueueRow
                            NewQRow = cSyncDBAccess.Tables.Queue.NewQueueRow
                            With NewQRow
                                .EventType = CShort(MELRADEXCommon.EventCategory.Processing_Retry)
                                .FileRetries = 0
                                .Flags = 0
                                .OpenRetries = 0
                                .OrigQRunTime = Date.UtcNow
                                .QID = Guid.NewGuid.ToString
                                ' The path is split across four columns by their MaxLength values,
                                ' and Mid's start position is 1-based, hence the "+ 1". For
                                ' example, with maximum lengths of 4, "abcdefghij" gives "abcd",
                                ' "efgh", "ij" and "". Mid returns "" once the start passes the
                                ' end of the text.
                                .QItemSubPath = Left(CmdRequest.CommandText, cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength)
                                .QItemSubPath2 = Mid(CmdRequest.CommandText,
                                                     cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength + 1,
                                                     cSyncDBAccess.Tables.Queue.QItemSubPath2Column.MaxLength)
                                .QItemSubPath3 = Mid(CmdRequest.CommandText,
                                                     cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength +
                                                     cSyncDBAccess.Tables.Queue.QItemSubPath2Column.MaxLength + 1,
                                                     cSyncDBAccess.Tables.Queue.QItemSubPath3Column.MaxLength)
                                .QItemSubPath4 = Mid(CmdRequest.CommandText,
                                                     cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength +
                                                     cSyncDBAccess.Tables.Queue.QItemSubPath2Column.MaxLength +
                                                     cSyncDBAccess.Tables.Queue.QItemSubPath3Column.MaxLength + 1,
                                                     cSyncDBAccess.Tables.Queue.QItemSubPath4Column.MaxLength)
                                ' QRunTime is set to the same UTC time as OrigQRunTime, so the
                                ' retry is eligible to run at once.
                                .QRunTime = .OrigQRunTime
                                .RelationId = AlertRow.RelationId
                                ' The queue stores a zero-based root index, so RootNumber 2
                                ' becomes RootIdx 1.
                                .RootIdx = CShort(RootNumber - 1)
                            End With
                            cSyncDBAccess.Tables.Queue.AddQueueRow(NewQRow)
                            ' The row count returned by the adapter update is added to the
                            ' "retries queued" total.
                            NumRetries += cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)

                            AlertsNotResolved.Add(AlertRow)

                        End If

                    End With

                Next
            Catch ex As Exception
                ' Alerts already handled before the error are still marked resolved below.
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
                If Len(Retval) > 0 Then Retval &= vbCrLf
                Retval &= "Unexpected error while processing retry request. " & MELRADEXException.MELRADEX_ExceptionMessage(ex)
            End Try

            ' Each update resolves every open alert with the same schedule, relation, node and
            ' file name, so duplicate alerts for one file are closed together.
            For Each AlertRow As SyncDBLib.DBTables.AlertsRow In AlertsNotResolved

                If cAdoNet.IsJet Then
                    ChangeOccurred += cAdoNet.ExecuteCmd("Update Alerts Set IsResolved=1 Where IsResolved=0 and ScheduleId=? and RelationId=? and NodeId=? and FileName=?",
                                                         CommandType.Text, 600,
                                                         {AlertRow.ScheduleId, AlertRow.RelationId, AlertRow.NodeId, AlertRow.FileName},
                                                         {"@ScheduleId", "@RelationId", "@NodeId", "@FileName"}, Nothing, False)
                Else
                    ChangeOccurred += cAdoNet.ExecuteCmd("Update Alerts Set IsResolved=1 Where IsResolved=0 and ScheduleId=@ScheduleId and RelationId=@RelationId and NodeId=@NodeId and FileName=@FileName",
                                                         CommandType.Text, 600,
                                                         {AlertRow.ScheduleId, AlertRow.RelationId, AlertRow.NodeId, AlertRow.FileName},
                                                         {"@ScheduleId", "@RelationId", "@NodeId", "@FileName"}, Nothing, False)
                End If
            Next

            If ChangeOccurred > 0 Then
                ' Status is published for the requested ScheduleId, which is 0 when the request
                ' covered all schedules.
                PublishScheduleStatus(Command.ScheduleId, True)
            End If
        Catch ex As Exception
            ' Errors from before or after the alert loop end up here. Their text is added to
            ' Retval, and the summary is still written in Finally.
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            If Len(Retval) > 0 Then Retval &= vbCrLf
            Retval &= "Unexpected error while processing retry request. " & MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Finally
            ' The database is closed only when OpenDatabase set WasOpen to True on this call.
            If WasOpen Then
                cAdoNet.CloseDB(False)
            End If
            If Len(Retval) > 0 Then Retval &= vbCrLf
            ' The "n0" format uses the current culture's group separator, so 1234 shows as "1,234
            ' retries queued. " in en-US.
            Retval &= $"{NumRetries:n0} retries queued. "
            Command.CommandText = Retval
            cMELRADEX.MELRADEX_RoutinePop(StartIdx)
            ' The mutex is released on every path so that the next queued call can go ahead.
            m_mtx.ReleaseMutex()
        End Try

    End Sub

End Class
