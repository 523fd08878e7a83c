' Marks relation jobs and schedules as busy or available. Each row is paired with a lock file and
' with busy fields written to the RelationRoots or Schedules table through the shared SyncDBAccess
' tables. The MakeBusy methods try to take the lock file and, when they get it, stamp the row with
' this process's identity and hand the open FileStream back to the caller. The caller later passes
' that stream to the matching MakeAvailable method, which clears the busy fields and closes the
' stream. The ResetBusy methods recover rows left busy by deleting the lock file and clearing the
' busy fields. Every database write retries on DBConcurrencyException by refilling the table and
' finding the row again by its id.
Imports DorleTra
Imports SyncDBLib
Imports SyncDBLib.DBTables
Imports MELRADEXEnumLib.MFTEnums
Imports System.IO
Imports DorleTra.MELRADEXCommon


Public Class MELRADEXSyncBusy

    Private Const ModuleName As String = "MELRADEXSyncBusy"
    ''' <summary>
    ''' Caller-supplied SyncCommon that provides the lock path base, ExecId, Reschedule, LogEvent
    ''' and a direct ADO command runner used by the methods below.
    ''' </summary>
    Private cSyncCommon As SyncCommon
    ''' <summary>
    ''' Taken from cSyncCommon in the constructor, so both fields share one set of typed tables and
    ''' data adapters; adapter updates only send changes made to rows of those tables.
    ''' </summary>
    Private cSyncDBAccess As SyncDBAccess


    ''' <summary>
    ''' Returns True when the lock file was taken and the row was stamped busy; otherwise it falls
    ''' through to the default False. FileStream is ByRef and receives the lock handle or Nothing;
    ''' the stream is left open here and is closed only by JobMakeAvailable.
    ''' </summary>
    Public Function JobMakeBusy(ByVal RelationRootsRow As RelationRootsRow, ByVal ScheduleId As Integer, ByVal ServerId As Integer, ByVal JobId As Guid, ByRef FileStream As FileStream) As Boolean
        ' use the shared client-server lock file here
        '  to eliminate concurrency issues.
        Dim intRoutineId As Integer
        Try
            ' Every public method pushes its routine name here and pops it in Finally, so the
            ' routine stack stays balanced even when an exception is rethrown.
            intRoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncBusy.JobMakeBusy", MELRADEXCommon.MELRADEXProgramIds.Unassigned)

            Dim lockFilePath As String
            Dim relationId As Integer

            relationId = RelationRootsRow.RelationId
            ' With a RelationId of 42 the path is the base path followed by _R42.tmp, the same
            ' file that JobResetBusy deletes.
            lockFilePath = cSyncCommon.LockPathBasePath(False) & "_R" & relationId.ToString & ".tmp"
            ' A Nothing result means the lock was not obtained, which sends control to the Else
            ' branch below.
            FileStream = cMELRADEX.MELRADEX_FileLockSet(lockFilePath)
            If FileStream IsNot Nothing Then
                Dim blnSuccess As Boolean
                blnSuccess = False
                ' The loop ends only after a successful update; a concurrency conflict reloads and
                ' retries without limit, and any other exception is rethrown.
                While blnSuccess = False
                    Try
                        With RelationRootsRow
                            .BusyScheduleId = ScheduleId
                            .BusyExecId = cSyncCommon.ExecId
                            .BusyMachine = DorleTra.MachineName.LocalMachine.ComputerName
                            .BusyProcessId = Process.GetCurrentProcess().Id
                            ' Records the agent as ServerId and JobId joined by a pipe, for
                            ' example 3 followed by a pipe and the job Guid.
                            .BusyAgentId = ServerId.ToString() & "|" & JobId.ToString
                            .UserId = Environment.UserDomainName & "\" & Environment.UserName
                            .LastExecuted = Date.UtcNow

                            cMELRADEX.cMELRADEXLog.InsertMsg($"Job set to Busy status: {RelationRootsRow.RelationName}", True, True)

                        End With
                        ' Saves every pending change in the RelationRoots table, not only this
                        ' row.
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
                        blnSuccess = True
                    Catch ex As DBConcurrencyException

                        ' Constraints are switched off so the refill can merge fresh rows without
                        ' constraint checks, then restored to the caller's previous setting rather
                        ' than forced to True.
                        Dim constraints As Boolean = cSyncDBAccess.Tables.EnforceConstraints
                        cSyncDBAccess.Tables.EnforceConstraints = False
                        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, False, 0)
                        cSyncDBAccess.Tables.EnforceConstraints = constraints
                        ' The next pass writes the busy fields again onto the fresh row,
                        ' overwriting whatever the other writer stored.
                        RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(relationId)
                    Catch ex As System.Exception
                        Throw
                    End Try
                End While
                Return True
            Else
                ' Without the lock, only BusyScheduleId and BusyProcessId are written, and only
                ' when no schedule already owns the row.
                Dim blnSuccess As Boolean
                blnSuccess = False
                While blnSuccess = False
                    Try
                        With RelationRootsRow
                            ' try setting the ScheduleId directly
                            '  the caller already thinks the job is busy.
                            If .BusyScheduleId <> 0 Then
                                ' Leaving the loop here writes nothing, and the function returns
                                ' False.
                                Exit While
                            End If
                            .BusyScheduleId = ScheduleId
                            .BusyProcessId = Process.GetCurrentProcess().Id

                            cMELRADEX.cMELRADEXLog.InsertMsg($"Job set to Busy status: {RelationRootsRow.RelationName}", True, True)

                        End With
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
                        blnSuccess = True
                    Catch ex As DBConcurrencyException

                        Dim constraints As Boolean = cSyncDBAccess.Tables.EnforceConstraints
                        cSyncDBAccess.Tables.EnforceConstraints = False
                        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, False, 0)
                        cSyncDBAccess.Tables.EnforceConstraints = constraints
                        RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(relationId)
                    Catch ex As System.Exception
                        Throw
                    End Try
                End While

            End If


        Catch Ex As System.Exception
            ' Failures are attached to the error context and rethrown, so the caller still sees
            ' the original exception.
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutineId)
        End Try
    End Function
    ''' <summary>
    ''' Clears the busy markers but keeps BusyMachine, BusyAgentId, UserId and LastExecuted as
    ''' JobMakeBusy left them. Returns True only when a FileStream was handed in; with Nothing it
    ''' returns False even after a successful update.
    ''' </summary>
    Public Function JobMakeAvailable(ByVal RelationRootsRow As RelationRootsRow, ByRef FileStream As FileStream) As Boolean
        Dim intRoutineId As Integer
        Try
            intRoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncBusy.JobMakeAvailable", MELRADEXCommon.MELRADEXProgramIds.Unassigned)

            Dim relationId As Integer

            relationId = RelationRootsRow.RelationId
            Dim lockFilePath = cSyncCommon.LockPathBasePath(False) & "_R" & relationId.ToString & ".tmp"
            Dim blnSuccess As Boolean
            blnSuccess = False
            While blnSuccess = False
                Try
                    With RelationRootsRow
                        .BusyScheduleId = 0
                        .BusyProcessId = 0

                        'NO! Preserve the ExecId that was used to write the files.

                        cMELRADEX.cMELRADEXLog.InsertMsg($"Job set to Non-Busy status: {RelationRootsRow.RelationName}", True, True)

                    End With
                    ' A concurrency conflict reloads the whole RelationRoots table and applies the
                    ' cleared values again to the fresh row; any other exception leaves the loop
                    ' and is rethrown.
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
                    blnSuccess = True
                Catch ex As DBConcurrencyException

                    Dim constraints As Boolean = cSyncDBAccess.Tables.EnforceConstraints
                    cSyncDBAccess.Tables.EnforceConstraints = False
                    cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, False, 0)
                    cSyncDBAccess.Tables.EnforceConstraints = constraints
                    RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(relationId)
                Catch ex As System.Exception
                    Throw
                End Try
            End While
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Runs in Finally, so the lock handle is released even when the update throws; errors
            ' from closing are ignored, and the caller's ByRef variable is set to Nothing.
            If FileStream IsNot Nothing Then
                Try
                    FileStream.Close()
                    FileStream.Dispose()
                    FileStream = Nothing
                Catch

                End Try
                JobMakeAvailable = True
            End If
            cMELRADEX.MELRADEX_RoutinePop(intRoutineId)
        End Try
    End Function
    ''' <summary>
    ''' Recovery for a relation left busy: it does nothing and returns False unless BusyProcessId is
    ''' nonzero. Returns True when the lock file was deleted or absent, whether or not the row
    ''' update finished before the deadline. RefilledTable tells the caller that RelationRoots was
    ''' reloaded.
    ''' </summary>
    Public Function JobResetBusy(ByVal RelationRootsRow As RelationRootsRow, Optional ByRef RefilledTable As Boolean = False) As Boolean
        Dim intRoutineId As Integer
        Dim relationId As Integer
        Const secTotalWait As Integer = 10
        Dim blnLocked As Boolean
        ' The deadline is fixed at entry, so the 10 seconds cover the file delete and every retry;
        ' with 500 ms sleeps, that allows at most about twenty conflict retries.
        Dim Deadline As DateTime = Date.UtcNow.AddSeconds(secTotalWait)
        blnLocked = False

        If RelationRootsRow.BusyProcessId <> 0 Then
            Try
                intRoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncBusy.JobResetBusy", MELRADEXCommon.MELRADEXProgramIds.Unassigned)
                relationId = RelationRootsRow.RelationId
                ' Built with the same formula as in JobMakeBusy, so the reset targets the exact
                ' file that method locked.
                Dim lockFilePath = cSyncCommon.LockPathBasePath(False) & "_R" & relationId.ToString & ".tmp"
                Try
                    ' Any exception from the check or the delete is swallowed and leaves blnLocked
                    ' False, which skips the row update entirely.
                    If File.Exists(lockFilePath) Then
                        File.Delete(lockFilePath)
                    End If
                    cMELRADEX.cMELRADEXLog.InsertMsg("Lock file was deleted or not present: " & lockFilePath, True, True)
                    blnLocked = True
                Catch ex As Exception
                End Try
                If blnLocked Then
                    Dim blnSuccess As Boolean
                    blnSuccess = False
                    While blnSuccess = False
                        Try
                            With RelationRootsRow
                                .BusyScheduleId = 0
                                .BusyProcessId = 0

                                'NO! Preserve the ExecId that was used to write the files.

                                cMELRADEX.cMELRADEXLog.InsertMsg($"Job set to Non-Busy status: {RelationRootsRow.RelationName}", True, True)
                            End With
                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
                            blnSuccess = True
                        Catch ex As DBConcurrencyException

                            Dim constraints As Boolean = cSyncDBAccess.Tables.EnforceConstraints
                            cSyncDBAccess.Tables.EnforceConstraints = False
                            'Potential Deadlock when canceling a job
                            cSyncDBAccess.cADONet.FillDataTable("Select * from RelationRoots Where RelationId=" & relationId, Nothing, CommandType.Text, 600, Nothing, Nothing, True, cSyncDBAccess.Tables.RelationRoots, 0, Nothing, Nothing, False)
                            cSyncDBAccess.Tables.EnforceConstraints = constraints
                            RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(relationId)
                            RefilledTable = True
                            ' Another writer already cleared the row, so nothing is left to write;
                            ' when the deadline has not passed, the loop still sleeps once below
                            ' before it ends.
                            If RelationRootsRow.BusyProcessId = 0 Then
                                blnSuccess = True
                            End If

                            ' A conflict 3 seconds after entry sleeps 500 ms and retries; a
                            ' conflict after 10 seconds logs and ends the loop without writing the
                            ' reset.
                            If Date.UtcNow < Deadline Then
                                'This is another process,  we want to check for completion of a busy resolution on success. However, we may want to abort if there are connection issues. Otherwise this thread pool gets very flooded. 
                                cMELRADEX.MELRADEX_Sleep(500, False)
                            Else
                                'ABORT if timeout exceeded.
                                cMELRADEX.cMELRADEXLog.InsertMsg("Aborting reset because it took too long. ", True, True)
                                blnSuccess = True
                            End If

                        Catch ex As Exception
                            Throw
                        End Try
                    End While
                End If
                Exit Try
            Catch Ex As Exception
                MELRADEX_AssertErrAttach(Ex, "", "")
                Throw
            Finally
                cMELRADEX.MELRADEX_RoutinePop(intRoutineId)
            End Try
        End If

        Return blnLocked
    End Function
    ''' <summary>
    ''' Returns True when the schedule lock file was taken and the row was saved with status B. When
    ''' the lock is not obtained, it sets AlreadyBusy, forces status B with a direct SQL update and
    ''' returns False.
    ''' </summary>
    Public Function ScheduleMakeBusy(ByVal SchedulesRow As SchedulesRow, ByVal ServerId As Integer, ByVal JobId As Guid, ByRef FileStream As FileStream, Optional ByRef AlreadyBusy As Boolean = False) As Boolean
        ' Returns True of FileLock is active.
        '  returns false is an Entity Update was executed (to set status=B)
        ' use the shared client-server lock file here
        '  to eliminate concurrency issues.
        Dim intRoutineId As Integer
        Try
            intRoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncBusy.ScheduleMakeBusy", MELRADEXCommon.MELRADEXProgramIds.Unassigned)

            Dim lockFilePath As String
            Dim scheduleId As Integer

            scheduleId = SchedulesRow.ScheduleId
            ' The _S marker keeps schedule lock files apart from the _R relation files, even when
            ' a ScheduleId equals a RelationId.
            lockFilePath = cSyncCommon.LockPathBasePath(False) & "_S" & scheduleId.ToString & ".tmp"
            FileStream = cMELRADEX.MELRADEX_FileLockSet(lockFilePath)


            If FileStream IsNot Nothing Then
                Dim blnSuccess As Boolean
                blnSuccess = False
                While blnSuccess = False
                    Try
                        With SchedulesRow
                            ' Bits 1 and 2 record which status ScheduleResetBusy restores. They
                            ' are cleared on a fresh start but kept when the row is already B or
                            ' M, so a repeated call does not lose the pending restore.
                            If .Status <> "B" AndAlso .Status <> "M" Then
                                .Flags = (.Flags And (Not 3))
                            End If
                            ' With Flags 6, Status H and ScheduleType 2: 6 And Not 3 = 4, then 4
                            ' Or 1 = 5, so the reset returns to H. With ScheduleType 1, bit 1
                            ' stays clear and the reset picks W. Status D with Flags 4 gives 4 Or
                            ' 2 = 6, so the reset returns to D.
                            If .Status = "H" Then
                                If .ScheduleType <> 1 Then
                                    .Flags = (.Flags Or 1)
                                Else
                                    .Flags = (.Flags And (Not 1))
                                End If
                            ElseIf .Status = "D" Then
                                .Flags = (.Flags Or 2)
                            End If

                            .Status = "B"
                            .LastStarted = System.DateTime.UtcNow
                            .SchedulerUsed = DorleTra.MachineName.LocalMachine.ComputerName

                            .ExecId = cSyncCommon.ExecId
                            .BusyMachine = DorleTra.MachineName.LocalMachine.ComputerName
                            .BusyProcessId = Process.GetCurrentProcess().Id
                            .BusyAgentId = ServerId.ToString() & "|" & JobId.ToString
                            .UserId = Environment.UserDomainName & "\" & Environment.UserName

                            cMELRADEX.cMELRADEXLog.InsertMsg($"Schedule Status set to {SchedulesRow.Status} for {SchedulesRow.ScheduleName}.", True, True)

                        End With
                        ' Saves every pending change in the Schedules table; conflicts reload the
                        ' whole table and the row is found again by ScheduleId.
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
                        blnSuccess = True
                    Catch ex As DBConcurrencyException

                        Dim constraints As Boolean = cSyncDBAccess.Tables.EnforceConstraints
                        cSyncDBAccess.Tables.EnforceConstraints = False
                        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)
                        cSyncDBAccess.Tables.EnforceConstraints = constraints
                        SchedulesRow = cSyncDBAccess.Tables.Schedules.FindByScheduleId(scheduleId)
                    Catch ex As System.Exception
                        Throw
                    End Try
                End While
                Return True
            Else
                ' AlreadyBusy tells the caller that the lock file was not obtained.
                AlreadyBusy = True
                SchedulesRow.Status = "B"
                ' The WHERE clause leaves a row that is already B or M untouched, so an M status
                ' is never overwritten; Flags and the busy identity fields are not changed on this
                ' path.
                cSyncCommon.cADONet.ExecuteCmd(String.Format("Update Schedules Set Status='{0}' where ScheduleId={1} and Status<>'{0}' and Status<>'{2}' ", "B", SchedulesRow.ScheduleId, "M"), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
            End If

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutineId)
        End Try
    End Function
    ''' <summary>
    ''' Sets status D, clears BusyProcessId and passes the row to SyncCommon.Reschedule, whose
    ''' severity, category and message outputs decide the event logged after the save. Unlike
    ''' ScheduleResetBusy, it ignores the restore bits in Flags. Afterwards it closes the lock
    ''' stream and returns True.
    ''' </summary>
    Public Function ScheduleMakeAvailable(ByVal SchedulesRow As SchedulesRow, ByRef FileStream As FileStream) As Boolean
        Dim intRoutineId As Integer
        Dim sevMax As DorleTra.MELRADEXCommon.EventSeverity
        Dim catMax As DorleTra.MELRADEXCommon.EventCategory
        Dim EventMsg As String = ""

        Try
            intRoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncBusy.ScheduleMakeAvailable", MELRADEXCommon.MELRADEXProgramIds.Unassigned)

            Dim scheduleId As Integer

            scheduleId = SchedulesRow.ScheduleId
            Dim lockFilePath = cSyncCommon.LockPathBasePath(False) & "_S" & scheduleId.ToString & ".tmp"
            Dim blnSuccess As Boolean
            blnSuccess = False
            While blnSuccess = False
                Try
                    With SchedulesRow
                        .Status = "D"
                        .BusyProcessId = 0


                        ' Runs inside the retry loop, so each conflict repeats the call against
                        ' the refreshed row.
                        cSyncCommon.Reschedule(sevMax, catMax, EventMsg, SchedulesRow, True)


                        cMELRADEX.cMELRADEXLog.InsertMsg($"Schedule Status set to {.Status} for {.ScheduleName}.", True, True)

                    End With
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
                    blnSuccess = True
                Catch ex As DBConcurrencyException

                    Dim constraints As Boolean = cSyncDBAccess.Tables.EnforceConstraints
                    cSyncDBAccess.Tables.EnforceConstraints = False

                    ' DesktopFolders is reinitialized and refilled before Schedules while
                    ' constraints are off; afterwards only the Schedules row is looked up again.
                    cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.DesktopFolders, True, False, "")

                    cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False, 0)
                    cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)
                    cSyncDBAccess.Tables.EnforceConstraints = constraints
                    SchedulesRow = cSyncDBAccess.Tables.Schedules.FindByScheduleId(scheduleId)
                Catch ex As System.Exception
                    Throw
                End Try
            End While

            ' A zero severity means there is nothing to report. The client agent program clears
            ' its pending error state and logs through SyncCommon.LogEvent; every other program
            ' writes an Information entry instead.
            If sevMax <> 0 Then
                If (cMELRADEX.MELRADEXProgramId = MELRADEXCommon.MELRADEXProgramIds.MELRADEXClientAgent) Then
                    cMELRADEX.MELRADEX_ErrClear()

                    cSyncCommon.LogEvent(sevMax, catMax, EventMsg, #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", Nothing)
                Else
                    cMELRADEX.MELRADEX_LogEvent(EventMsg, EventLogEntryType.Information, EventCodes.GeneralEvent_OK)
                End If
            End If

            ' Reached only after a successful save, because an exception above jumps to the Catch
            ' first; any error from closing, including one from a Nothing stream, is ignored.
            Try
                FileStream.Close()
                FileStream.Dispose()
                FileStream = Nothing
            Catch

            End Try
            Return True
        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutineId)
        End Try
    End Function
    ''' <summary>
    ''' Acts only on a schedule whose status is B or M. It deletes the lock file, then restores the
    ''' status that ScheduleMakeBusy recorded in Flags, or W when no bit is set. SkipFileCheck lets
    ''' the reset go ahead even when the delete failed; the return value still reports only whether
    ''' the delete succeeded.
    ''' </summary>
    Public Function ScheduleResetBusy(ByVal SchedulesRow As SchedulesRow, Optional ByVal SkipFileCheck As Boolean = False, Optional ByRef RefilledTable As Boolean = False) As Boolean
        Dim intRoutineId As Integer
        Dim scheduleId As Integer
        Dim EventMsg As String = ""
        Const secTotalWait As Integer = 5
        Dim blnLocked As Boolean
        ' The 5-second window starts at entry and covers the delete and all retries, half of the
        ' window JobResetBusy uses.
        Dim Deadline As DateTime = Date.UtcNow.AddSeconds(secTotalWait)
        blnLocked = False

        Try
            intRoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncBusy.ScheduleResetBusy", MELRADEXCommon.MELRADEXProgramIds.Unassigned)

            If (SchedulesRow.Status = "B" OrElse SchedulesRow.Status = "M") Then
                scheduleId = SchedulesRow.ScheduleId
                Dim lockFilePath = cSyncCommon.LockPathBasePath(False) & "_S" & scheduleId.ToString & ".tmp"
                Try
                    If File.Exists(lockFilePath) Then
                        File.Delete(lockFilePath)
                    End If
                    cMELRADEX.cMELRADEXLog.InsertMsg("Lock file was deleted or not present: " & lockFilePath, True, True)
                    blnLocked = True
                Catch ex As Exception
                End Try
                If SkipFileCheck OrElse blnLocked Then
                    If (blnLocked = False) Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("The file wasn't locked. Path=" & lockFilePath, True, True)
                    End If
                    Dim blnSuccess As Boolean
                    blnSuccess = False
                    While blnSuccess = False
                        Try
                            ' Bit 1 wins over bit 2, and only the bit that is used gets cleared:
                            ' Flags 5 becomes 4 with status H, Flags 6 becomes 4 with status D,
                            ' and Flags 4 stays 4 with status W.
                            If (SchedulesRow.Flags And 1) <> 0 Then
                                SchedulesRow.Flags = (SchedulesRow.Flags And (Not 1))
                                SchedulesRow.Status = "H"
                                SchedulesRow.BusyProcessId = 0
                                cMELRADEX.cMELRADEXLog.InsertMsg($"Schedule Status set to {SchedulesRow.Status} for {SchedulesRow.ScheduleName}.", True, True)
                            ElseIf (SchedulesRow.Flags And 2) <> 0 Then
                                SchedulesRow.Flags = (SchedulesRow.Flags And (Not 2))
                                SchedulesRow.Status = "D"
                                SchedulesRow.BusyProcessId = 0
                                cMELRADEX.cMELRADEXLog.InsertMsg($"Schedule Status set to {SchedulesRow.Status} for {SchedulesRow.ScheduleName}.", True, True)
                            Else
                                SchedulesRow.Status = "W"
                                SchedulesRow.BusyProcessId = 0
                                cMELRADEX.cMELRADEXLog.InsertMsg($"Schedule Status set to {SchedulesRow.Status} for {SchedulesRow.ScheduleName}.", True, True)
                            End If

                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
                            blnSuccess = True
                        Catch ex As DBConcurrencyException
                            Dim constraints As Boolean = cSyncDBAccess.Tables.EnforceConstraints
                            cSyncDBAccess.Tables.EnforceConstraints = False
                            'Potential Deadlock when canceling a job
                            cSyncDBAccess.cADONet.FillDataTable("Select * from Schedules Where ScheduleId=" & scheduleId, Nothing, CommandType.Text, 600, Nothing, Nothing, True, cSyncDBAccess.Tables.Schedules, 0, Nothing, Nothing, False)
                            cSyncDBAccess.Tables.EnforceConstraints = constraints
                            SchedulesRow = cSyncDBAccess.Tables.Schedules.FindByScheduleId(scheduleId)
                            RefilledTable = True
                            ' M counts as still busy, so the loop keeps retrying until another
                            ' writer moves the row to any other status or the deadline passes.
                            If SchedulesRow.Status <> "B" AndAlso SchedulesRow.Status <> "M" Then
                                blnSuccess = True
                            End If

                            If Date.UtcNow < Deadline Then
                                'This is another process,  we want to check for completion of a busy resolution on success. However, we may want to abort if there are connection issues. Otherwise this thread pool gets very flooded. 
                                cMELRADEX.MELRADEX_Sleep(500, False)
                            Else
                                'ABORT if timeout exceeded.
                                cMELRADEX.cMELRADEXLog.InsertMsg("Aborting reset because it took too long. ", True, True)
                                blnSuccess = True
                            End If


                        Catch ex As Exception
                            Throw
                        End Try
                    End While
                End If
            End If
        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutineId)
        End Try

        Return blnLocked
    End Function

    ''' <summary>
    ''' Keeps the SyncCommon and its SyncDBAccess for every later call; construction is bracketed by
    ''' the same routine push and pop as the public methods.
    ''' </summary>
    Public Sub New(ByVal clsSyncCommon As SyncCommon)
        Dim intRoutineId As Integer
        Try
            intRoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncBusy.New", MELRADEXCommon.MELRADEXProgramIds.Unassigned)

            cSyncCommon = clsSyncCommon
            cSyncDBAccess = clsSyncCommon.cSyncDBAccess
            Exit Try
        Catch ex As System.Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutineId)
        End Try
    End Sub
End Class
