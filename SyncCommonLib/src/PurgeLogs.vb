' Runs a background purge of old rows from a sync database: job log entries, job start markers,
' job statistics and alerts, followed on SQL Server by a database shrink. StartPurgeTask launches
' PurgeObsoleteLogs on a task. That routine first reads and advances the "NextLogCleanup" control
' value so the work runs at most once per day, then reads the retention settings and deletes in
' batches of 1000 rows, pausing and checking for program termination between batches. The SQL
' Server and Jet/Access paths differ because Access cannot delete through a join, so the Access
' path selects a batch and then deletes by an EventNum range. All steps use the single
' SyncDBAccess connection opened at the start.
Imports System.Data.SqlClient
Imports SyncDBLib
Imports DorleTra
Imports MELRADEXDBLib4
''' -----------------------------------------------------------------------------
''' <summary>
''' Creates a PurgeLogs object 
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class PurgeLogs

    ''' <summary>
    ''' Prefix for the routine name handed to MELRADEX tracing.
    ''' </summary>
    Private Shared ModuleName As String = "PurgeLogs"

    ''' <summary>
    ''' Returns at once with the started task. Exceptions raised inside the Try block of
    ''' PurgeObsoleteLogs are passed to MELRADEX_AssertNotify there, not left for the caller to
    ''' observe on the task.
    ''' </summary>
    Public Shared Function StartPurgeTask(ByVal cSyncDBAccess As SyncDBAccess) As Task

        Return Task.Factory.StartNew(Sub() PurgeLogs.PurgeObsoleteLogs(cSyncDBAccess))

    End Function
    ''' <summary>
    ''' Cutoffs derive from PurgeLogInterval (default 14 days). Job log rows and alerts older than
    ''' that interval are purged, statistics older than twice it, and resolved alerts older than
    ''' ResolvedAlertRetention. For example, an interval of 14 removes job log rows older than 14
    ''' days and statistics older than 28 days.
    ''' </summary>
    Private Shared Sub PurgeObsoleteLogs(ByVal cSyncDBAccess As SyncDBAccess)
        Dim lLogId As Integer
        Try
            '*
            '* Trace routine entry
            '*
            lLogId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PurgeObsoleteLogs", -2)


            '*
            '* Open Database
            '*    
            cSyncDBAccess.cADONet.OpenDatabase("", False, True)

            '*
            '* The purge is done at most once per day. Check to see if the next time to do this has elapsed or occured.
            '*
            Dim dtNextTime As DateTime = cSyncDBAccess.ControlValueGet("NextLogCleanup", #1/1/1900#)

            ' The 1/1/1900 default means a database with no stored value always purges on its
            ' first run. Otherwise the next run is set to the start of today, converted to UTC,
            ' plus one day.
            If dtNextTime > Date.UtcNow Then
                ' Nothing needs to be done right now
                Exit Sub
            Else
                ' Set the next cleanup time 
                If Not cSyncDBAccess.ControlValueSet("NextLogCleanup", Today.ToUniversalTime.AddDays(1), dtNextTime, "") Then
                    ' ControlValueSet also receives the value just read. If it returns False,
                    ' nothing is purged on this run.
                    Exit Sub
                End If
            End If

            ' Retention in days. It is read only after the next cleanup time has been advanced, so
            ' a disabled purge is still rescheduled daily.
            Dim iPurgeInterval As Integer = cSyncDBAccess.ControlValueGet("PurgeLogInterval", 14)

            ' Computed before the disabled check. A zero or negative interval exits before any
            ' delete.
            Dim dtPurgeTime As DateTime = Date.UtcNow.AddDays(-iPurgeInterval)

            If iPurgeInterval <= 0 Then
                ' Feature is disabled 
                Exit Sub
            End If

            '*
            Dim iTotalRowsDeleted As Integer
            ' Size of the latest batch, which drives every loop exit below. iTotalRowsDeleted
            ' accumulates batch sizes and is reset before the statistics and alert sections.
            Dim iNumRowsDeleted As Integer


            '*
            '* Purge any deletions to the JobLog except for Scheduling that actually did a push or tell client to get files.
            '*
            Dim cJLTable As New DataTable
            ' Get the distinct ExecIDs 
            If cSyncDBAccess.cADONet.IsJet Then
                ' Collects each nonzero ExecId that has at least one old row with severity 20 and
                ' category 1. ExecId 0 is handled separately below. Jet uses positional ?
                ' placeholders, so the values must be given in placeholder order, and the names
                ' serve only as labels.
                cSyncDBAccess.cADONet.FillDataTable("Select Distinct ExecId from JobLog WHERE JobLog.EventTime < ? AND JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1 and ExecId<>0 ", Nothing, _
                                                    CommandType.Text, 600, New Object() {dtPurgeTime}, New String() {"@PurgeDate"}, False, cJLTable, 0, Nothing, Nothing, False)
            Else
                cSyncDBAccess.cADONet.FillDataTable("Select Distinct ExecId from JobLog WHERE JobLog.EventTime < @PurgeDate AND JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1 and ExecId<>0 ", Nothing, _
                                                       CommandType.Text, 600, New Object() {dtPurgeTime}, New String() {"@PurgeDate"}, False, cJLTable, 0, Nothing, Nothing, False)
            End If
            ' For each such ExecId, its other old rows are removed while the severity 20, category
            ' 1 rows are kept.
            For Each JLRow As DataRow In cJLTable.Rows
                ' A batch smaller than 1000 ends the loop for this ExecId, since fewer rows
                ' matched than the batch limit.
                Do
                    If cSyncDBAccess.cADONet.IsSqlServer Then
                        ' Joining to a TOP 1000 subquery caps each delete at 1000 rows. The
                        ' ExecuteCmd return value is taken as the affected row count.
                        iNumRowsDeleted = cSyncDBAccess.cADONet.ExecuteCmd("Delete Joblog from JobLog inner join (select top 1000 EventTime, EventNum, ExecId from JobLog WHERE ExecId=@ExecId and JobLog.EventTime < @PurgeDate and not (JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1)) as Obs on Obs.EventTime = JobLog.EventTime and obs.EventNum = JobLog.EventNum and obs.ExecId = JobLog.ExecId ", _
                                                                    CommandType.Text, 600, New Object() {CStr(JLRow("ExecId")), dtPurgeTime}, New String() {"@ExecId", "@PurgeDate"}, Nothing, False)

                    Else
                        ' Access does not support inner join in delete statements but will take joins in the where 
                        Dim cSelectTable As New DataTable
                        ' Access path: up to 1000 matching rows are selected in EventNum order,
                        ' and then the EventNum range from the first to the last row is deleted.
                        ' For a batch whose EventNums run from 500 to 1499, the delete removes
                        ' non-kept rows of this ExecId with EventNum from 500 through 1499.
                        cSyncDBAccess.cADONet.FillDataTable("Select top 1000 EventTime, EventNum, ExecId FROM JobLog WHERE ExecId=? and EventTime < ? and not (JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1) order by EventNum, EventTime", Nothing, _
                                                           CommandType.Text, 600, New Object() {CInt(JLRow("ExecId")), dtPurgeTime}, New String() {"@ExecId", "@PurgeDate"}, False, cSelectTable, 0, Nothing, Nothing, False)
                        ' The batch size here is the selected row count, not the result of the
                        ' delete.
                        iNumRowsDeleted = cSelectTable.Rows.Count
                        If iNumRowsDeleted > 0 Then
                            Dim iFirstEventNum As Integer, iLastEventNum As Integer
                            iFirstEventNum = cSelectTable.Item(0).Item("EventNum")
                            iLastEventNum = iFirstEventNum
                            ' With a single row, the range starts and ends at the same EventNum.
                            If iNumRowsDeleted > 1 Then iLastEventNum = cSelectTable.Item(cSelectTable.Rows.Count - 1).Item("EventNum")
                            cSyncDBAccess.cADONet.ExecuteCmd("Delete * from JobLog WHERE EventNum >= ? and EventNum <= ? and ExecId=? and not (EventSeverity = 20 AND EventCategory = 1)", _
                                                                        CommandType.Text, 600, New Object() {iFirstEventNum, iLastEventNum, CInt(JLRow("ExecId"))}, New String() {"@LowEventNum", "@HighEventNum", "@ExecId"}, Nothing, False)
                        End If

                    End If

                    ' Checked after every batch so shutdown need not wait for the purge to finish.
                    ' Exit Sub still runs the Finally block.
                    If cMELRADEX.MELRADEX_TerminateProgram Then
                        Exit Sub
                    End If

                    iTotalRowsDeleted = iTotalRowsDeleted + iNumRowsDeleted

                    ' Pause before the next batch so the deletes are spaced out rather than run
                    ' back to back.
                    cMELRADEX.MELRADEX_Sleep(3000, False)
                Loop While iNumRowsDeleted >= 1000
            Next

            ' Rows with ExecId 0 are all deleted once they are old enough, with no severity or
            ' category exemption.
            Do
                If cSyncDBAccess.cADONet.IsSqlServer Then
                    iNumRowsDeleted = cSyncDBAccess.cADONet.ExecuteCmd("Delete Joblog from JobLog inner join (select top 1000 EventTime, EventNum, ExecId from JobLog WHERE JobLog.EventTime < @PurgeDate and ExecId=0 ) as Obs on Obs.EventTime = JobLog.EventTime and obs.EventNum = JobLog.EventNum and obs.ExecId = JobLog.ExecId ", _
                                                        CommandType.Text, 600, New Object() {dtPurgeTime}, New String() {"@PurgeDate"}, Nothing, False)
                Else
                    ' Access does not support inner join in delete statements but will take joins in the where 
                    Dim cSelectTable As New DataTable
                    ' Same select-then-range approach. This delete also filters on EventTime, so
                    ' only old rows in the range are removed.
                    cSyncDBAccess.cADONet.FillDataTable("Select top 1000 EventTime, EventNum, ExecId FROM JobLog WHERE ExecId=0 and EventTime < ? order by EventNum, EventTime ", Nothing, _
                                                       CommandType.Text, 600, New Object() {dtPurgeTime}, New String() {"@PurgeDate"}, False, cSelectTable, 0, Nothing, Nothing, False)
                    iNumRowsDeleted = cSelectTable.Rows.Count
                    If iNumRowsDeleted > 0 Then
                        Dim iFirstEventNum As Integer, iLastEventNum As Integer
                        iFirstEventNum = cSelectTable.Item(0).Item("EventNum")
                        iLastEventNum = iFirstEventNum
                        If iNumRowsDeleted > 1 Then iLastEventNum = cSelectTable.Item(cSelectTable.Rows.Count - 1).Item("EventNum")
                        cSyncDBAccess.cADONet.ExecuteCmd("Delete * from JobLog WHERE EventNum >= ? and EventNum <= ? and ExecId=0  and EventTime < ?", _
                                                                    CommandType.Text, 600, New Object() {iFirstEventNum, iLastEventNum, dtPurgeTime}, New String() {"@LowEventNum", "@HighEventNum", "@PurgeDate"}, Nothing, False)
                    End If


                End If

                ' Same termination check as the per-ExecId loop.
                If cMELRADEX.MELRADEX_TerminateProgram Then
                    Exit Sub
                End If

                iTotalRowsDeleted = iTotalRowsDeleted + iNumRowsDeleted

                ' Repeats while full 1000-row batches keep coming back.
                cMELRADEX.MELRADEX_Sleep(3000, False)
            Loop While iNumRowsDeleted >= 1000

            '*
            '* Purge any of the job start markers
            '*
            cSyncDBAccess.cADONet.ExecuteCmd("DelJobLogStartLines", CommandType.StoredProcedure, 600, _
                            New Object() {dtPurgeTime}, New String() {"@paramDate"}, Nothing, False)

            ' Restarts the count for the statistics section.
            iTotalRowsDeleted = 0

            '*
            '* Purge job statistics
            dtPurgeTime = Date.UtcNow.AddDays(-(iPurgeInterval * 2))

            ' Statistics use twice the log interval. SQL Server deletes up to 1000 rows through
            ' the joined subquery per pass.
            If cSyncDBAccess.cADONet.IsSqlServer Then
                Do
                    iNumRowsDeleted = cSyncDBAccess.cADONet.ExecuteCmd("Delete JobStatistics from JobStatistics inner join (select top 1000 EventNum, ExecId from JobStatistics as JS WHERE JS.CompletionTime < @PurgeDate ) as Obs on obs.EventNum = JobStatistics.EventNum and obs.ExecId = JobStatistics.ExecId ", _
                                                                            CommandType.Text, 600, New Object() {dtPurgeTime}, New String() {"@PurgeDate"}, Nothing, False)
                    iTotalRowsDeleted = iTotalRowsDeleted + iNumRowsDeleted

                    If cMELRADEX.MELRADEX_TerminateProgram Then
                        Exit Sub
                    End If
                    ' The exit test comes after the termination check, so the last short batch is
                    ' counted and no pause follows it.
                    If iNumRowsDeleted < 1000 Then Exit Do

                    cMELRADEX.MELRADEX_Sleep(3000, False)
                Loop While (True)
            Else
                ' Access cannot delete from joined tables, so collect the distinct ExecIds and
                ' delete in batches of up to 1000 event numbers per ExecId
                Dim dtDistEventIDTable As New DataTable
                ' Lists each ExecId with statistics completed before the cutoff. Each one is then
                ' purged in EventNum ranges.
                cSyncDBAccess.cADONet.FillDataTable("Select Distinct ExecId from JobStatistics WHERE CompletionTime < ? ", Nothing, _
                                   CommandType.Text, 600, New Object() {dtPurgeTime}, New String() {"@PurgeDate"}, False, dtDistEventIDTable, 0, Nothing, Nothing, False)
                For Each DistEventRow As DataRow In dtDistEventIDTable.Rows
                    Dim iExecID As Integer = CInt(DistEventRow("ExecId"))

                    Do
                        Dim dtEventID As DataTable = New DataTable
                        ' Selects up to 1000 old EventNums for this ExecId, lowest first. The
                        ' range delete that follows has no CompletionTime filter.
                        cSyncDBAccess.cADONet.FillDataTable("Select top 1000 EventNum FROM JobStatistics WHERE CompletionTime < ? and ExecId=?order by EventNum", _
                                                                Nothing, CommandType.Text, 600, New Object() {dtPurgeTime, iExecID}, New String() {"@PurgeDate", "@ExecId"}, False, dtEventID, 0, Nothing, Nothing, False)

                        ' Number of EventNums selected, used as the batch size.
                        iNumRowsDeleted = dtEventID.Rows.Count()
                        If iNumRowsDeleted > 0 Then
                            Dim iLowEventNum As Integer
                            Dim iHighEventNum As Integer
                            iLowEventNum = CInt(dtEventID.Item(0).Item("EventNum"))
                            iHighEventNum = iLowEventNum
                            If iNumRowsDeleted > 1 Then iHighEventNum = CInt(dtEventID.Item(dtEventID.Rows.Count - 1).Item("EventNum"))

                            ' delete the rows from the jobstatistics table that match the table row. 
                            cSyncDBAccess.cADONet.ExecuteCmd("Delete * from JobStatistics WHERE EventNum >= ? and EventNum <= ? and ExecId=? ", _
                                                               CommandType.Text, 600, New Object() {iLowEventNum, iHighEventNum, iExecID}, New String() {"@LowEventNum", "@HighEventNum", "@ExecId"}, Nothing, False)
                        End If
                        iTotalRowsDeleted = iTotalRowsDeleted + iNumRowsDeleted

                        If cMELRADEX.MELRADEX_TerminateProgram Then
                            Exit Sub
                        End If
                        ' Unlike the job log loops, this loop continues until a select returns no
                        ' rows. A short batch therefore costs one extra empty select.
                        If iNumRowsDeleted = 0 Then Exit Do
                        cMELRADEX.MELRADEX_Sleep(3000, False)
                    Loop While (True)
                Next
            End If
            '*
            '* Purge alert table 
            '*
            iTotalRowsDeleted = 0

            ' Reset the purge time interval
            dtPurgeTime = Date.UtcNow.AddDays(-iPurgeInterval)

            ' Resolved alerts have a separate, shorter default retention of 3 days. With an
            ' interval of 14 and a retention of 3, a resolved alert that is 5 days old is removed,
            ' while an unresolved alert of the same age stays.
            Dim iResolvedInterval = cSyncDBAccess.ControlValueGet("ResolvedAlertRetention", 3)
            Dim dtResolvedPurgeTime As DateTime = Date.UtcNow.AddDays(-iResolvedInterval)

            ' Purge alerts older than the purge interval and resolved alerts older than the resolved retention.
            If cSyncDBAccess.cADONet.IsSqlServer Then
                Do
                    ' An alert qualifies if it is older than the main cutoff, or if it is resolved
                    ' and older than the resolved cutoff. Each pass removes at most 1000 alerts.
                    iNumRowsDeleted = cSyncDBAccess.cADONet.ExecuteCmd("Delete Alerts from Alerts inner join (select top 1000 AlertId from Alerts as a WHERE a.EventTime < @PurgeDate or (a.IsResolved=1 and a.EventTime < @ResolvedExpireDate) ) as Obs on obs.AlertId = Alerts.AlertId ", _
                                                                      CommandType.Text, 600, New Object() {dtPurgeTime, dtResolvedPurgeTime}, New String() {"@PurgeDate", "@ResolvedExpireDate"}, Nothing, False)
                    iTotalRowsDeleted = iTotalRowsDeleted + iNumRowsDeleted

                    If cMELRADEX.MELRADEX_TerminateProgram Then
                        Exit Sub
                    End If
                    If iNumRowsDeleted < 1000 Then Exit Do

                    cMELRADEX.MELRADEX_Sleep(3000, False)
                Loop While (True)
            Else
                Do
                    ' Access accepts an IN subquery with TOP here, so no separate select step is
                    ' needed, and the return value serves as the batch size.
                    iNumRowsDeleted = cSyncDBAccess.cADONet.ExecuteCmd("Delete * from Alerts where Alerts.AlertId in (select top 1000 AlertId from Alerts as a WHERE a.EventTime < ? or (a.IsResolved=1 and a.EventTime < ?)) ", _
                                                                      CommandType.Text, 600, New Object() {dtPurgeTime, dtResolvedPurgeTime}, New String() {"@PurgeDate", "@ResolvedExpireDate"}, Nothing, False)
                    iTotalRowsDeleted = iTotalRowsDeleted + iNumRowsDeleted

                    If cMELRADEX.MELRADEX_TerminateProgram Then
                        Exit Sub
                    End If
                    If iNumRowsDeleted < 1000 Then Exit Do

                    cMELRADEX.MELRADEX_Sleep(3000, False)
                Loop While (True)

            End If

            '
            '* Time to shrink the database and reclaim space which should not be needed 
            '* with autoshrink.
            If cSyncDBAccess.cADONet.IsSqlServer Then
                Try
                    ' Single quotes in the database name are doubled so the name stays a valid
                    ' N'...' literal. TRUNCATEONLY releases free space at the end of the files
                    ' without moving pages. A failure here is attached and does not abort the
                    ' routine.
                    cSyncDBAccess.cADONet.ExecuteCmd(String.Format("DBCC SHRINKDATABASE(N'{0}', TRUNCATEONLY)", Replace(cSyncDBAccess.cADONet.SQLDBName, "'", "''")), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                Catch ex As Exception
                    ' usually if shrink aborts due to about 0 reclaimed disk space
                    MELRADEX_AssertErrAttach(ex, "", "")
                End Try
            End If

        Catch ex As Exception
            ' Any other failure ends the purge at that step and is reported with critical style.
            ' Sections that did not run wait for the next run after the stored cleanup time.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)

        Finally
            ' Pops the trace entry pushed on entry. This runs on every exit path, including each
            ' early Exit Sub.
            cMELRADEX.MELRADEX_RoutinePop(lLogId)

        End Try


    End Sub

End Class
