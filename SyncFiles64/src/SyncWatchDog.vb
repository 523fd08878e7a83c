Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra
Imports ZendaTec
Imports SyncCommonLib
Imports MELRADEXEnumLib.MFTEnums
Imports MELRADEXDBLib4.DBEnums
Imports MELRADEXDBLib4
Imports SyncQMgrLib
Imports SyncDBLib
Imports MELRADEXEnumLib.USNFileEnums
Imports System.Text
Imports System.Data.SqlClient

Partial Friend Class SyncWatch
    Implements IDisposable

    ''' <summary>
    ''' The routine below processes when we have nothing else to do. It can be called
    ''' from ProcessTasks() where We Return True, or from ThreadDone() where all threads are now IsNothing, and
    ''' SyncCommon.SyncStatus or WaitForCompletion.
    ''' Exactly one of these two conditions relate to each of the Sync modes.
    ''' </summary>
    Private Sub ProcessIdle()

        Dim ThisRtn As Integer
        Try
            ThisRtn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncWatch.ProcessIdle", -2)

            ProcessCompletedFileTasks("")

            Dim limJournalRoots, iRoot As Integer

            If Globals.SyncObjType <> MELRADEXEnums.SyncObjectTypes.FileCopy Then
                ' Now that no paths have USNs on the SystemJournalQueue, set the EndingUSN for any paths
                ' that are complete with all files queued.
                For iJob = 1 To Globals.JobSet.Count
                    ' Item(iJob, False) can return Nothing; AndAlso stops before Flags is read.
                    If Not Globals.JobSet.Item(iJob, False) Is Nothing AndAlso
                        (Globals.JobSet.Item(iJob, False).Flags And 4096) <> 0 AndAlso
                        Globals.JobSet.Item(iJob, False).UseChangeJournal Then
                        limJournalRoots = Globals.JobSet.Item(iJob, False).Roots.Count
                        For iRoot = 1 To limJournalRoots
                            If Globals.JobSet.Item(iJob, False).Roots.Item(iRoot).IsValid Then
                                Globals.JobSet.Item(iJob, False).Roots.Item(iRoot).Volume.SetStopJournalUSN(iJob)
                            End If
                        Next
                    End If
                Next
            End If
            Dim DateFuture As Date = Date.UtcNow.AddHours(1)    'Checkpoint any jobs needing a checkpoint in the next hour.
            Dim JrnlWorkQueueLowDate As Date
            Globals.cQueueMgr.JrnlWorkQueueCount(JrnlWorkQueueLowDate)
            ' IsIdle is True only when the earliest dates of both the DB queue and the journal
            ' work queue lie more than an hour ahead. For example, at 10:00 UTC both must be after
            ' 11:00 UTC.
            CheckpointChangeJournals((DBQueueLowDate > DateFuture) AndAlso (JrnlWorkQueueLowDate > DateFuture))

            If Globals.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.WaitForCompletion Then
                'The WaitForCompletion flag indicates every requests have been queued to the queue table, with a
                'large enough rows to be beyond the current wall clock time. (We can not safely remove these rows
                'until 1) every process has updated the database and 2) all DB writes have seen the queue rows.
                ' If we are huge, we may need to flush several times before the CurrentTaskQueue ever goes (mostly) idle.
                ' Let the SyncDBLib.DBTables know that we want to wait until completion, meaning that all delayed
                ' request queue rows are now eligible to be processed, and all in memory database accesses have
                ' been flushed to the database. As such, we should receive no more errors, except as from the watchdog.

                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg("ProcessIdle entered with WaitForCompletion set. ", True, True)

                'We can consider ourselves stopped if 1) all Journal requests have been satisfied, or
                '2) we already have a JrnWorkQueued event set. This event will get reset in ProcessJrnlWorkQueue
                '   when the invoked AddDmaThreadProc fails to add Journal work.
                ' These two checks should cover all possible cases, but you never know....
                ' This is the best place to check on whether all  NODE_ARCHIVEs are complete. If [HaveActiveANQueueItems] is
                ' set, then the last three conditions can not occur.
                ' If rows were added to the queue during this interval, then we don't want to think everything is complete

                ' Get rid of any parent flags set to prevent queuing for a special file path when we have a delay
                ' filter in place.
                Globals.PurgeSelfGenFilters(True)


                'Process Procesing flag on ProcessStop checkpoint packets
                If cQueueMgr.AllJrnlRequestsComplete OrElse                                 'ProcessTasks will have set JrnlWorkQueued Event
                        (m_TimeForNextJrnlWork <> #1/1/1900# AndAlso         'May have Buffer Overflow without any USN processing pending
                        m_TimeForNextJrnlWork <= Date.UtcNow) Then 'Don't delay a stopjrnl checkpoint on a Buffer Overflow

                    ' Returning here skips the status change, maintenance and database close
                    ' below.
                    If Not m_FlushingChangeJournal Then
                        Globals.SaveHistoryTables(False, True, 0)
                        Return
                    End If
                End If
            End If
            If Globals.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.Initializing Then   ' Initialize to Processing
                Globals.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.Processing
            End If

            Globals.SaveHistoryTables(False, False, 0)

            ' The static initialiser runs once. The first idle pass resets the counts, and later
            ' passes reset them every three hours.
            Static dateLastEventReset As Date = #1/1/1900#
            If Date.UtcNow > dateLastEventReset Then
                dateLastEventReset = Date.UtcNow.AddHours(3)
                'Reset the Severe Error count every three hours.
                Globals.cSyncCommon.SevereErrors = 0
                Globals.cSyncCommon.WarnErrors = 0
            End If

            ' Periodically delete obsolete nodes.
            Static dateNextIdleDbMaintenance As Date = Date.UtcNow.AddHours(4)
            ' The static is first set four hours after the first idle pass, so obsolete-node
            ' deletion runs then and every four hours after. Passes in between only delete queued
            ' folder node ids.
            If Date.UtcNow > dateNextIdleDbMaintenance Then
                dateNextIdleDbMaintenance = Date.UtcNow.AddHours(4)
                For iJob = 1 To Globals.JobSet.Count
                    If Not Globals.JobSet.Item(iJob, False) Is Nothing Then
                        NodeItem.DeleteObsoleteNodes(Globals.JobSet.Item(iJob, False))
                    End If
                Next
            Else
                If Globals.g_NodeIdsToDelete.Count > 0 Then
                    NodeItem.DeleteNodeIdsForDeletedFolders()
                End If
            End If


            If Globals.SyncObjType = MELRADEXEnums.SyncObjectTypes.FileCopy Then
                Globals.cProgress.StartStep("", -1, False, False)
            End If
            If m_FlushingChangeJournal Then
                Globals.cProgress.StartInitTask(MELRADEX_Msg(4476), False, True)   'idle - flushing ChangeJournal
            ElseIf Globals.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.WaitForCompletion Then
                Globals.cProgress.StartInitTask(MELRADEX_Msg(4477), False, True)   'Shutdown - Waiting for database update
            ElseIf ActiveInterval > 0 Then
                Globals.cProgress.StartInitTask(MELRADEX_Msg(4493), False, True) 'idle during scheduled interval.
                ' This call is throttled to once every three minutes.
                SendMonitorAlert(False)
            ElseIf m_AlarmTimes(1) <> #1/1/2099# Then 'this is not the value when not initialized
                Globals.cProgress.StartInitTask(MELRADEX_Msg(620), False, True) 'idle in scheduled interval.
                SendMonitorAlert(True) ' Always send an alert, not just the first time.
            End If

            'Prior to invaliding the path, release any remaining FRNs
            NodeItem.PurgeObsoleteNodes(False)

            ' IdleWork() should not retain the tables, so we will close them here.
            Globals.CloseDatabase()

            NodeItem.ClearNodesReturnedForScan()

            ' Must be in the same routine to ensure atomic operation.  Otherwise we could queue a request before
            ' setting [WaitForCompletion]
            If Globals.SyncObjType <> MELRADEXEnums.SyncObjectTypes.FileCopy AndAlso
                Not Globals.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.WaitForCompletion AndAlso
                Globals.cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.StopReceived AndAlso
                NodeItem.NumPendingScans = 0 AndAlso
                Not MoreJournalReadsReqd() Then

                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg("Setting WaitForCompletion in ProcessIdle", True, True)

                ' At this point we have exhausted our tasks and as such, we enter the WaitForCompletion state where
                ' we are waiting for shutdown.
                Globals.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.WaitForCompletion


                ' All delayed request must now be queued to the database and released.
                ' This includes all completion packets as well as Journal Checkpoints.
                ' If any remain, they are no longer needed. i.e. The database is current and need not be checkpointed.
                ' MonitorTime[] has been involved with all paths getting checkpointed. On a restart, the journals will
                ' be rolled forward from the end of the database as seen by the monitor time of each path being
                ' monitored. As a result, we need not worry about re-performing any journal entries for file copies that have
                ' already been queued to the database.

                cQueueMgr.QueueAllDelayedRequests()
                ' With #1/1/1900#, the WaitForCompletion test above ignores the journal work time.
                ' The next idle pass can then finish on AllJrnlRequestsComplete alone.
                m_TimeForNextJrnlWork = #1/1/1900#
                cQueueMgr.JrnlWorkQueued.Set() ' Turn off our 60 second wait...
            End If

        Catch exp1 As Exception 'ThreadAbortException
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(exp1, "", "")
            Throw                           'SPI_AssertErrAttach handles the cleanup

        Finally
            ' This Finally also runs on the early Return, keeping push and pop paired.
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True while any valid root with a stop USN still has journal records to read. The job
    ''' loop stops at the first job with such a root.
    ''' </summary>
    Private Function MoreJournalReadsReqd() As Boolean
        'Don't let UpdateChangeJournal processing complete until we have seen all Journal records
        Dim logStrings As StringBuilder = Nothing
        MoreJournalReadsReqd = False
        For iJob = 1 To Globals.JobSet.Count
            If Not Globals.JobSet.Item(iJob, False) Is Nothing Then
                With Globals.JobSet.Item(iJob, False)
                    For iRoot = 1 To .Roots.Count
                        ' A StopJournalUSN of Long.MaxValue is skipped as having no stop point, so
                        ' such roots never hold up completion.
                        With .Roots.Item(iRoot)
                            'If this root has been deleted or the job deleted any remaining files, then ignore it.
                            If .IsValid AndAlso .Volume.StopJournalUSN <> Long.MaxValue Then
                                'To clarify the check below:
                                ' 1) We are looking for the iRoot's StopJournalUSN to be reached by the VolumeInfo.NextUSNToRead
                                ' 2) Any other remaining active root under this same volume will be calling an update for
                                '      its USN, so we need not look for it in the loop below. Call it a redundancy check.
                                If m_FlushingChangeJournal Then
                                    ' While flushing, reaching the stop USN marks the volume both
                                    ' reached and flushed. Neither flag is cleared here, so the
                                    ' volume stays flushed on later calls.
                                    If .Volume.NextUSNtoRead >= .Volume.StopJournalUSN Then
                                        .Volume.StopJrnlUSNReached = True
                                        .Volume.JournalFlushed = True
                                    End If

                                    If Not .Volume.JournalFlushed Then
                                        'else we are still waiting for this root to reach .Volume.StopJournalUSN
                                        MoreJournalReadsReqd = True
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            If logStrings Is Nothing Then
                                                logStrings = New StringBuilder(1024)
                                            Else
                                                logStrings.Append(vbCrLf)
                                            End If
                                            logStrings.AppendFormat("FlushingChangeJournal Path='{0}' is waiting for StopJournalUSN=0x{1:x}",
                                            .Path, .Volume.StopJournalUSN)
                                        End If
                                    End If
                                ElseIf Not .Volume.StopJrnlUSNReached Then
                                    'else we are still waiting for this root to reach .Volume.StopJournalUSN
                                    MoreJournalReadsReqd = True
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                        If logStrings Is Nothing Then
                                            logStrings = New StringBuilder(1024)
                                        Else
                                            logStrings.Append(vbCrLf)
                                        End If
                                        logStrings.AppendFormat("Path='{0}' is waiting for StopJournalUSN=0x{1:x}",
                                            .Path, .Volume.StopJournalUSN)
                                    End If
                                End If
                            End If
                        End With
                    Next iRoot

                    ' Once one job needs more reads, later jobs are neither checked nor logged.
                    If MoreJournalReadsReqd Then _
                        Exit For
                End With
            End If
        Next iJob
        ' logStrings is only created while logging is active, so nothing is written otherwise.
        If logStrings IsNot Nothing Then _
            cMELRADEX.cMELRADEXLog.InsertMsg("MoreJournalReadsReqd found: " & vbCrLf & logStrings.ToString(), True, True)
    End Function

    ''' <summary>
    ''' For Monitoring, Scheduling, and th SyncUI. We don't want to get into a tight loop that constantly
    ''' updates the database whenever WatchFiles is idle.
    ''' </summary>
    ''' <param name="ftRequest">The request object with the checkpoint information.</param>
    Public Sub CheckpointRequest(ByVal ftRequest As FileTaskRequest, Optional ByVal PurgeFromQueueTable As Boolean = False)

        Dim ThisRtn As Integer

        Static dateNextUpdateStopJrnlMonitorTime As Date = #1/1/1900# 'For Periodic Checkpointing

        ' These run modes leave before the routine push, so no pop is owed.
        If Globals.SyncRunMode = SyncCommon.SyncRunModes.PreCheckpointsOnly OrElse
                Globals.SyncRunMode = SyncCommon.SyncRunModes.CheckDuplicates OrElse
                Globals.SyncRunMode = SyncCommon.SyncRunModes.RemoveDuplicates Then _
                Exit Sub

        Try
            ThisRtn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncWatch.CheckpointRequest", -2)
            'Since the journal was not updated in some obscure case, this can get called and assert asking the limit
            'The buffer overflow interval will not have any journal record to processes.

            With Globals.JobSet.Item(ftRequest.IdxRel, False)
                For iRoot = 1 To .Roots.Count
                    If .Roots.Item(iRoot).InvalidateRequested Then _
                       .InvalidatePath(iRoot, True)
                Next iRoot
                ' Any root still invalid after the requested invalidations blocks the checkpoint.
                ' This Exit Sub still runs the Finally block.
                If Not (.Roots.NumValidPaths = .Roots.Count) Then Exit Sub
            End With

            Dim ActionPath As ActionPath
            For Each ActionPath In ftRequest.ActionPaths
                'We only update the checkpoint if the path is validated and the paths are not InvalidateRequested,
                'and this call will keep the Schedule and Monitoring code from optimizing the restart
                ' USN will be zero only for NODE_INVALIDATE and others that don't use the journal to trigger.
                If ActionPath.USN Then _
                Globals.JobSet.Item(ftRequest.IdxRel, False).Roots.Item(ActionPath.RootIndex).Volume.USNProcessingComplete(ftRequest.IdxRel, ActionPath.USN, ActionPath.USNDate)
            Next ActionPath

            ' A Static local in an instance method is kept per SyncWatch instance. The first
            ' request checkpoints at once, and later requests at most every two minutes.
            If Date.UtcNow > dateNextUpdateStopJrnlMonitorTime Then
                CheckpointChangeJournals(False)
                dateNextUpdateStopJrnlMonitorTime = Date.UtcNow.AddMinutes(2)
            End If

            'Clean out all completed tasks out of the Queue table, and free their progress counters.
            If PurgeFromQueueTable AndAlso ftRequest.InQueueTable AndAlso Globals.SyncRunMode <> SyncCommon.SyncRunModes.DbCheck Then
                Try
                    ' The mutex is released in the Finally below on every path, including the
                    ' rethrow.
                    Globals.cSyncCommon.LockTables.WaitOne()    ' LockTables must be released before leaving this routine
                    ' A request whose QID is still in use keeps its row.
                    If Not Globals.cQueueMgr.QIDInUse(ftRequest) Then
                        Dim Queue As SyncDBLib.DBTables.QueueRow = Globals.cSyncDBAccess.Tables.Queue.FindByQID(ftRequest.QID.ToString)
                        ' Only rows due before now plus 20 seconds are deleted. For example, at
                        ' 12:00:00 a row due at 12:00:15 is removed, while one rescheduled to
                        ' 12:05 stays.
                        Dim pQRunTime As Date = Date.UtcNow.AddSeconds(20) ' Add 20 seconds for any possible sub millisecond times.
                        If Not Queue Is Nothing AndAlso Queue.QRunTime < pQRunTime Then
                            ' Delete the row so we will not look for this request when we process restart requests.
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deleting completed journal record from database, QID={0}.", Queue.QID.ToString), True, True)
                            Queue.Delete()
                            ' Delete only marks the row; this update writes the deletion to the
                            ' database.
                            Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.Queue)
                            Globals.cProgress.RetryCountChanged()
                        Else
                            ' When the row is not in the loaded table, or is due later, a direct
                            ' delete runs with the same QRunTime condition. The Jet and SQL Server
                            ' statements differ only in the form of DELETE.
                            If Globals.cAdoNet.IsJet Then
                                Globals.cAdoNet.ExecuteCmd(String.Format("Delete * from Queue Where QID='{0}' and QRunTime < {1}",
                                                                          ftRequest.QID.ToString, Globals.cAdoNet.SQLDateTime(pQRunTime, False)),
                                                           CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                            Else
                                Globals.cAdoNet.ExecuteCmd(String.Format("Delete Queue Where QID='{0}' and QRunTime < {1}",
                                                                          ftRequest.QID.ToString, Globals.cAdoNet.SQLDateTime(pQRunTime, False)),
                                                           CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                            End If
                            ' Otherwise, the record has been modified to another time t future time, and we do not want to erase
                            ' this record until sometime after the QRunTime has been reached. Added 20 second buffer time above.
                        End If
                        Globals.cProgress.RetryCountChanged()
                    End If
                Catch exp1 As Exception 'ThreadAbortException
                    ' Rethrown so the outer handler reports it along with the request details.
                    Throw
                Finally
                    Globals.cSyncCommon.LockTables.ReleaseMutex()
                End Try
            End If

        Catch exp1 As Exception 'ThreadAbortException
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(exp1, "", "")
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(ftRequest.ToString, True, True)
            Throw                           'SPI_AssertErrAttach handles the cleanup

        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        End Try
    End Sub

    ''' <summary>
    ''' This routine is called regularly to checkpoint journal records.
    ''' It checks the oldest monitor time of each path on each volume
    ''' </summary>
    ''' <param name="IsIdle">Determines whether to check the USN history.</param>
    ''' <remarks>Certain items on the SystemJournalQueue must be processed before checkpointing the change journal</remarks>
    Friend Sub CheckpointChangeJournals(Optional ByVal IsIdle As Boolean = False)

        Dim ThisRtn As Integer

        Dim VolumesToWrite As Dictionary(Of String, VolumeInfo)
        Dim LimJobs, JobIdx, lim_RootIndex, RootIndex As Integer
        Dim rootItem As RootPathItem
        Dim VolKey As String
        Try
            ThisRtn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncWatch.CheckpointChangeJournals", -2)

            ' Queue table items are written before the stop check, so they are saved even when no
            ' checkpoint follows.
            Globals.cSyncWatch.WriteQueueTableItems()
            'Global USN history (Because SyncWatch stores the USN in the volume info)
            If Globals.SyncRunMode = SyncCommon.SyncRunModes.PreCheckpointsOnly OrElse
                    Globals.cSyncCommon.SyncStatus >= SyncCommon.SyncStsTypes.StopReceived Then
                Exit Sub
            End If
            ' Volume keys compare case-insensitively.
            VolumesToWrite = New Dictionary(Of String, VolumeInfo)(StringComparer.OrdinalIgnoreCase)

            LimJobs = Globals.JobSet.Count
            For JobIdx = 1 To LimJobs
                If Not Globals.JobSet.Item(JobIdx, False) Is Nothing AndAlso
                        (Globals.JobSet.Item(JobIdx, False).Flags And 4096) <> 0 AndAlso
                        Globals.JobSet.Item(JobIdx, False).UseChangeJournal Then

                    lim_RootIndex = Globals.JobSet.Item(JobIdx, False).Roots.Count
                    For RootIndex = 1 To lim_RootIndex
                        rootItem = Globals.JobSet.Item(JobIdx, False).Roots.Item(RootIndex)
                        If rootItem.IsValid AndAlso rootItem.MonitorDir Then
                            ' Changed to 14.9.0 8/16/2011
                            'VolumeInfo is a class that now exists for each row in the Volume table.
                            VolKey = JobIdx.ToString & "|" & rootItem.Volume.VolumeKey
                            If Not VolumesToWrite.ContainsKey(VolKey) Then
                                VolumesToWrite.Add(VolKey, rootItem.Volume)
                            End If
                        End If
                        rootItem = Nothing
                    Next RootIndex
                End If
            Next JobIdx

            Dim pTuple As KeyValuePair(Of String, VolumeInfo)
            Dim volInfo As VolumeInfo

            For Each pTuple In VolumesToWrite
                volInfo = pTuple.Value

                If IsIdle Then
                    volInfo.UpdateCheckpointsForIdle()
                End If

                ' The job number comes before the first "|", so IndexOf recovers it even if
                ' VolumeKey contains "|". For example, "12|..." yields 12.
                Dim nSep As Integer = pTuple.Key.IndexOf("|")
                volInfo.CkptChangeJournal(CInt(pTuple.Key.Substring(0, nSep)))

                volInfo = Nothing
            Next pTuple

        Catch exp1 As Exception
            ' Errors are reported here and not rethrown, so callers carry on.
            Globals.AssertDebugNotify(exp1, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        End Try
    End Sub

    ''' <summary>
    ''' Sends pending alerts at most once every three minutes. ForceAlert sends anyway and also
    ''' restarts the three-minute window.
    ''' </summary>
    Private Sub SendMonitorAlert(ByVal ForceAlert As Boolean)
        Static datNextMonitorAlertTime As Date = #1/1/1900#

        If Date.UtcNow >= datNextMonitorAlertTime OrElse ForceAlert Then
            datNextMonitorAlertTime = Date.UtcNow.AddMinutes(3)
            Globals.cSyncCommon.cAlertMessage.SendPendingAlerts(False, Globals.JobSet.Name, Globals.JobSet.RelationNames)
        End If
    End Sub

    Private Sub InitializeMonitorIntervals()

        Dim ThisRtn As Integer
        ThisRtn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncWatch.InitializeMonitorIntervals", -2)

        If Globals.SyncObjType = MELRADEXEnums.SyncObjectTypes.FileCopy Then
            SyncScheduling.LoadMonitorIntervals(Globals.cSyncCommon.ScheduleId, m_Intervals)
        Else
            ' Non-FileCopy jobs use one synthetic interval. ReDim (1) creates indexes 0 and 1, and
            ' only index 1 is used.
            ReDim m_Intervals(1)
            m_Intervals(1) = New SyncScheduling.TInterval
            With m_Intervals(1)
                .FilterFileSize = Globals.JobSet.DefFilterFileSize
                .StartTime = 0
                ' A full day is 86400 seconds.
                .EndTime = 60& * 60 * 24
                ' Any DailyTermTime other than #8/15/2089# narrows the interval. It then runs from
                ' now until DailyTermTime, both counted as local seconds since midnight today.
                If Globals.DailyTermTime <> #8/15/2089# Then
                    .StartTime = (Date.Now - Date.Today).TotalSeconds
                    .EndTime = (Globals.DailyTermTime - Date.Today).TotalSeconds
                End If
                .Flags = 0
                .IntervalId = 1
                .PriorityID = 0
                .ScheduleId = Globals.cSyncCommon.ScheduleId
                .Deleted = False
                For DayNum As Integer = 1 To 8
                    ' Set all weekdays to on
                    .Weekdays(DayNum) = 1
                Next DayNum
            End With
        End If
        ' -1 makes the scan below call StartMonitoring.
        ActiveInterval = -1
        ScanMonitorIntervals(False)

        MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
    End Sub

    ''' <summary>
    ''' SyncWatch or Scheduling is calling ScanMonitorIntervals to refresh
    ''' the interval table and find the next interval starting or end time
    ''' </summary>
    Public Sub ScanMonitorIntervals(Optional ByVal ScanIsActive As Boolean = False)

        'This may be called from ChangeMonitorStatus() above, IdleWork above, or it may be called during processing.
        Static ReCursingON As Boolean
        ' ReCursingON is a Static local, so nested calls made during a scan return at once. The
        ' Finally block clears it on every exit path, including the early Exit Subs.
        If ReCursingON Then Exit Sub  'We are already busy, and return ASAP from any recursive calls..

        ReCursingON = True
        Dim IntIdx As Integer
        Dim pAlarmTime As Date
        Dim OldActiveInterval As Integer
        Dim nowLocal As Date, nowDateLocal As Date
        Dim nowSecondsLocal As Double
        Dim ThisRtn As Integer

        Try
            ThisRtn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncWatch.ScanMonitorIntervals", -2)

            ' check for updated Monitor intervals.

            Globals.NeedIntervalCheck = False ' We now know we are between intervals or in a monitor interval.
            ' Cleared first, so every early Exit Sub below leaves BetweenIntervals False.
            BetweenIntervals = False

            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Starting with ActiveInterval=" & CStr(ActiveInterval), True, True)

            If Globals.IsJobCanceling(SyncCommon.SyncStsTypes.StopReceived) Then Exit Sub

            ' ActiveInterval is set to -1 by InitializeMonitorIntervals, so StartMonitoring runs
            ' on the first scan after that.
            If ActiveInterval < 0 Then      'Only Initially on a Restart
                StartMonitoring()
            End If

            If Globals.IsJobCanceling(SyncCommon.SyncStsTypes.StopReceived) Then Exit Sub

            'If we got the stop request in the ProcessStop, don't go into BetweenIntervals Mode, because this mode, through
            'the idle routine checks, may cause a restart of the code and a restarted of the journal checkpoints.

            If Globals.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.WaitForCompletion AndAlso
                (Globals.DailyTermTime = #8/15/2089# OrElse
                ActiveInterval = 0) Then Exit Sub

            nowLocal = Date.Now ' .Now get date & time - used in interval check
            nowDateLocal = nowLocal.Date
            nowSecondsLocal = nowLocal.TimeOfDay.TotalSeconds
            OldActiveInterval = ActiveInterval
            ' An expired interval drops to 0 and its end alarm is cancelled before the search for
            ' the next interval.
            If ActiveInterval > 0 Then
                'Check to see if the current interval has expired
                If (Not TestIfInInterval(ActiveInterval, nowDateLocal, nowSecondsLocal)) Then
                    ActiveInterval = 0
                    'We are no longer in the preceding active interval.
                    CancelTimers(EnumTimerAlarms.AlarmIntervalEnds)
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                             String.Format("Interval={0} is no longer active. ", OldActiveInterval), True, True)
                End If
            End If
            'At this point, ActiveInterval has been set to zero if we are in between intervals,
            'or it is set to the interval we are in.
            'If we are between intervals, then we want to set ActiveInterval to the next interval
            ' which is active.
            If ActiveInterval <= 0 Then
                Globals.IntervalChanged = True

                'Nuke the outdated timers
                pAlarmTime = #1/1/2099#

                ' Intervals are 1-based and element 0 is never examined. The first interval that
                ' contains now wins and ends the loop. Otherwise every interval is checked for its
                ' next start.
                For IntIdx = 1 To UBound(m_Intervals)
                    If TestIfInInterval(IntIdx, nowDateLocal, nowSecondsLocal) Then
                        ActiveInterval = IntIdx
                        Dim IntEndTime As Double = m_Intervals(ActiveInterval).EndTime
                        ' An EndTime above 86400 means the interval runs past midnight. If now is
                        ' still before the after-midnight end, that end falls today, so one day is
                        ' removed. Example: with EndTime 93600 (02:00 next day), at 01:00 (3600 s)
                        ' the end becomes 7200, which is 02:00 today. At 23:00 it stays 93600,
                        ' which is 02:00 tomorrow.
                        If IntEndTime > 86400 AndAlso
                            nowSecondsLocal < (IntEndTime - 86400) Then _
                        IntEndTime -= 86400
                        ' Interval times are local seconds since midnight; the alarm is stored in
                        ' UTC.
                        m_AlarmTimes(2) = nowDateLocal.AddSeconds(IntEndTime).ToUniversalTime()

                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                                 String.Format("Changing to Interval={0}, Ending={1} local time. ", ActiveInterval, m_AlarmTimes(2).ToLocalTime), True, True)
                        Exit For

                    Else 'we are not in the interval. Get the time for the next start of this interval.

                        ActiveInterval = 0
                        CancelTimers(EnumTimerAlarms.AlarmIntervalEnds)
                        Dim pInterval As SyncScheduling.TInterval = m_Intervals(IntIdx)

                        Dim pNowWeekday As Integer = Weekday(nowDateLocal, vbSunday)
                        Dim pNextIntStart As Date = nowDateLocal.AddSeconds(pInterval.StartTime)
                        ' If today's start time has already passed, the search begins tomorrow.
                        ' Weekday numbers run from 1 (Sunday) to 7 (Saturday) and wrap from 7 back
                        ' to 1.
                        If nowLocal >= pNextIntStart Then
                            pNowWeekday = pNowWeekday + 1
                            If pNowWeekday > 7 Then pNowWeekday = 1
                            pNextIntStart = pNextIntStart.AddDays(1)
                        End If
                        ' Check for the next starting time on an enabled day of the week
                        While pInterval.Weekdays(pNowWeekday) <> 1
                            pNowWeekday = pNowWeekday + 1
                            If pNowWeekday > 7 Then pNowWeekday = 1
                            pNextIntStart = pNextIntStart.AddDays(1)
                        End While
                        ' pAlarmTime keeps the earliest upcoming start across all intervals, in
                        ' UTC. It stays at #1/1/2099# when no interval is found.
                        If pNextIntStart.ToUniversalTime < pAlarmTime Then pAlarmTime =
                                pNextIntStart.ToUniversalTime
                    End If
                Next IntIdx
            End If

            ' Clamps -1 so that from here ActiveInterval is either 0 (between intervals) or the
            ' interval in use.
            If ActiveInterval < 0 Then ActiveInterval = 0

            BetweenIntervals = ActiveInterval = 0
            If BetweenIntervals Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Now between intervals.", True, True)
            End If

            If BetweenIntervals Then
                If Globals.SyncObjType = MELRADEXEnums.SyncObjectTypes.FileCopy Then
                    ' In Sync, "Running copy jobs (interval)" - "Cancel all active and queued copies at end of interval (For
                    ' configured Managed Seeds or for threads with Force Completong Copies set to False.)
                    ' Don't Cancel Mirrors as the default.  Add option to check and cancel mirrors.  VSS delays cause intervals to be exceeded, but we want to finish the copy.
                    If CancelCopiesAtIntervalEnd Then Globals.cQueueMgr.CancelJob(True, True)
                Else      'We used to prematurely cancel a queue

                    ' Cancel our watchdog, because if we go between intervals in SyncWatch, then the copies and internal
                    ' hash generations are also cancelled until the next monitiring interval is reached. If we schedule
                    ' a watchdog, then we will only interrupt the system while it is idle.
                    ' Using the sleep and wakeup process, I do not schedule a watchdog event either now or later.

                    ' Stop all our DMA queues by signaling to the threads running in the pool, then
                    ' Issue the queue stop requests for any queue threads that are running completions..
                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
                    Globals.cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.FileInfo,
                             MELRADEXCommon.EventCategory.Interval_Begins,
                             MELRADEX_Msg(4813) &    '"Monitoring suspended at end of interval. "
                             MELRADEX_Msg(4814), #1/1/1900#,  '"File monitoring will resume at beginning of next interval."
                             "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.SynchronizeReported)

                    'Stop all work in queue until we start or restart again.
                    Globals.cQueueMgr.CancelJob(False, Globals.CancelCopiesAtIntervalEnd)    'Any alert in the above Threadpool is still in the FIFO
                    CancelJob(SyncCommon.SyncStsTypes.StopNotAtCheckpoint)  'Cancel Mirrors (Straggler to be flushed in the alert FIFO
                End If

            End If

            ' A scan that runs into idle time is handed back to the queue instead of switching
            ' state here. ActiveInterval is restored to its old value, so a later scan sees the
            ' change again. The Exit Sub skips the alarm and status updates below.
            If ScanIsActive Then
                If OldActiveInterval >= 0 AndAlso
                    ActiveInterval = 0 Then
                    'Now let's disable the completion port so idle checking does not start some new task
                    ' and let's let it quiesce if we are using the CompletionPort.
                    ' Schedule has assured us that no overlaps with another job will go on.
                    ' We may detect the next interval as part of SyncWatch.PauseJob() so let's strip the active
                    ' interval, then let go here when it is restarted. eg. if now=3am.
                    ActiveInterval = OldActiveInterval
                    ReturnToQueue = True
                    If Globals.SyncObjType = MELRADEXEnums.SyncObjectTypes.FileCopy Then
                        ReturnToQueueRetryReason = MELRADEXCommon.EventCategory.Interval_Ends
                        ReturnToQueueReason = MELRADEX_Msg(4815) &   'Scanning can not complete before end of the scheduled interval.
                                MELRADEX_Msg(4496)             'Additional scanning will resume in the next scheduled interval.
                    Else
                        ReturnToQueueRetryReason = MELRADEXCommon.EventCategory.Processing_Retry
                        ReturnToQueueReason = MELRADEX_Msg(6717)
                    End If

                    Exit Sub
                End If
            End If

            If Globals.SyncRunMode = SyncCommon.SyncRunModes.DbCheck Then Exit Sub
            ' Going from >0 to 0 runs the end script, logs and alerts. Any change to 0 sets status
            ' "M". Going from 0 to >0 sets "B". Both 0 and -1 to >0 run the start script. Going
            ' from one interval to another logs and alerts.
            If OldActiveInterval <> ActiveInterval Then
                If ActiveInterval = 0 Then
                    'Here we have just started a new idle interval.
                    If OldActiveInterval > 0 Then
                        ' We are going from an interval with monitoring to idle time

                        'Run the EndScript if it has not yet been run.
                        If Globals.SyncObjType = MELRADEXEnums.SyncObjectTypes.FileCopy Then _
                            Globals.JobSet.RunEndScript()

                        If Globals.JobSet.Count > 0 AndAlso Not Globals.JobSet.Item(1, False) Is Nothing Then
                            Globals.JobSet.LogBetweenIntervals(True)
                            SendMonitorAlert(True)
                        End If
                    End If
                    Globals.JobSet.ChangeMonitorStatus("M")
                ElseIf OldActiveInterval <= 0 Then
                    If OldActiveInterval = 0 Then Globals.JobSet.ChangeMonitorStatus("B")
                    If Globals.SyncObjType = MELRADEXEnums.SyncObjectTypes.FileCopy Then _
                            Globals.JobSet.RunStartScript() ' We are now actively monitoring

                Else
                    'Here we have just started a new monitoring interval or a restart.
                    If Globals.JobSet.Count > 0 AndAlso Not Globals.JobSet.Item(1, False) Is Nothing Then
                        Globals.JobSet.LogBetweenIntervals(True)
                        SendMonitorAlert(True)
                    End If
                End If
            End If

            ' ActiveInterval can only be 0 here after the scan loop has run, so pAlarmTime has
            ' already been computed.
            If ActiveInterval = 0 Then
                'Add timers if 1) we are transitioning between intervals or 2) we are in between intervals starting a converion
                AddAlarm(pAlarmTime, EnumTimerAlarms.AlarmIntervalStarts)
                If Globals.cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.StopReceived Then ' This may be a restart
                    Globals.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.Monitoring
                End If
                Globals.cProgress.StartInitTask(MELRADEX_Msg(620), False, True) 'idle in scheduled interval.

            ElseIf ActiveInterval > 0 Then
                'In sync, the Default file filter size is stored in JobSet
                Globals.JobSet.DefFilterFileSize = m_Intervals(ActiveInterval).FilterFileSize
                Globals.PriorityIdx = Globals.JobSet.PriorityDefs.IdToIndex(
                        m_Intervals(ActiveInterval).PriorityID)
                Dim NumThreads As Integer = Globals.JobSet.PriorityDefs.NumThreads(
                        Globals.PriorityIdx)
                ' When no threads are configured for this priority but a removable drive is
                ' present, one thread is still kept.
                If NumThreads = 0 AndAlso HasRemovableDrive(0) Then 'Let's always have one CD Burner available
                    NumThreads = 1
                End If
                Globals.cQueueMgr.MaxThreadPoolSize = NumThreads

                Dim IntEndTime As Double = m_Intervals(ActiveInterval).EndTime
                ' Same midnight adjustment as in the scan loop above, so the end alarm set here
                ' matches the end computed there.
                If IntEndTime > 86400 AndAlso
                    nowSecondsLocal < (IntEndTime - 86400) Then _
                IntEndTime -= 86400

                m_AlarmTimes(2) = nowDateLocal.AddSeconds(IntEndTime).ToUniversalTime()
                AddAlarm(m_AlarmTimes(2), EnumTimerAlarms.AlarmIntervalEnds)

                ' Nested calls are allowed again from this point, before the Finally block also
                ' clears the flag.
                ReCursingON = False
                ' We are now actively monitoring
                If Not ScanIsActive Then
                    If Globals.cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.StopReceived Then
                        Globals.cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.Processing
                    End If
                    Globals.cProgress.StartInitTask(MELRADEX_Msg(4493), False, True)  'idle during scheduled interval.
                End If
                ' Runs only when coming back from idle time (0), not on an initial start (-1).
                If OldActiveInterval = 0 Then
                    ' Speed up selection of USNs for each volume after a period of idle time.
                    NodeItem.ScansQueueFromDatabase(0, False)
                End If

            Else
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("We have not Initialized our active interval at the end of ScanMonitorIntervals.", True, True)

            End If


        Catch exp1 As Exception
            Globals.AssertDebugNotify(exp1, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            ReCursingON = False
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        End Try

    End Sub
End Class
