' Runs the main wait-and-dispatch loop for a sync relation or a standalone monitor manager. It
' first recovers root restore points and queued scans from the database, then either prepares live
' monitoring or queues backlog from a preview database. Each pass computes a timeout from the next
' journal work time, FlushMinTime and mode caps, waits on m_EventWaits, commits completed file
' tasks, writes queue table items, and dispatches the next due journal request through
' GetNextEvent and ProcessQueue. The shared m_TimeForNextJrnlWork, the JrnlWorkQueued event and
' m_AlarmTimes decide when work runs; 1/1/1900 marks no pending journal time and 1/1/2099 disarms
' an alarm. A job finishes only after scans, queued items, SQL steps and task requests drain and,
' where change journals hold self-generated events, a journal flush settles.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Math
Imports ValriRiaLib.MELRADEXDispDbLib
Imports ZendaTec.MELRADEXFileIO
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXComServiceSetLib.MELRADEXComServiceSet
Imports ValriRiaLib.ValriRia
Imports DorleTra.MELRADEXConfigData4
Imports MELRADEXEnumLib
Imports SyncCommonLib

Partial Friend Class SyncWatch
    Implements IDisposable

#Region "File Variables"
#End Region

#Region "Monitor Folders Code"
    Private Sub ProcessRelationOrMonitor()
        Const cProcName As String = "ProcessRelationOrMonitor"
        Dim IncFrameID As Integer
        Dim LastEvCount As Integer
        Dim NotEnoughPaths As Boolean

        Try
            ' The returned frame ID goes back to the routine pop in Finally, so push and pop stay
            ' paired on every exit path, including Exit Try and exceptions.
            IncFrameID = cMELRADEX.MELRADEX_RoutinePush("SyncWatch." & cProcName, -2)

            ' Status is reset before anything else, so the standalone check below always sees
            ' NotSpecified and runs the recovery scans.
            cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.NotSpecified

            If (SyncObjType <> MELRADEXEnums.SyncObjectTypes.StandaloneMonitorMgr) Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting Job Index={0}, ID={1}, Name={2}", CurJobItem.RelIndex, CurJobItem.Id, CurJobItem.Name), True, True)
            End If

            ' A standalone monitor manager recovers roots for every job in JobSet and loads queued
            ' scans with ID 0, while a single relation does both for CurJobItem only.
            If SyncObjType = MELRADEXEnums.SyncObjectTypes.StandaloneMonitorMgr Then
                If cSyncCommon.SyncStatus <> Global.SyncCommonLib.SyncCommon.SyncStsTypes.SchedIdle Then
                    For i As Integer = 1 To JobSet.Count
                        'see if any automatic restore point(s) were recovered; get Root item for each and process RestorePoint entries.
                        NodeItem.ScanNodesForRecoveredRoot(JobSet.Item(i, False).Id)
                    Next
                    NodeItem.ScansQueueFromDatabase(0, False)
                End If
            Else
                'see if any automatic restore point(s) were recovered; get Root item for each and process RestorePoint entries.
                NodeItem.ScanNodesForRecoveredRoot(CurJobItem.Id)
                NodeItem.ScansQueueFromDatabase(CurJobItem.Id, False)
            End If

            If SyncRunMode <> SyncCommon.SyncRunModes.EventPreview Then
                PrepareMonitor()
            Else
                ' Preview mode skips PrepareMonitor; ActiveInterval is set to -1 before
                ' ScanMonitorIntervals evaluates the intervals.
                ActiveInterval = -1
                ScanMonitorIntervals(False)
            End If
            ' Exit Try jumps straight to Finally, so the final history save and journal checkpoint
            ' after the loop are skipped on this path.
            If TerminateProg OrElse IsJobCanceling(SyncCommon.SyncStsTypes.JobCanceled) = True Then Exit Try

            cProgress.NeedRetryCounts = True
            cProgress.ComputeNumQueuedForRetry()

            If SyncRunMode = SyncCommon.SyncRunModes.EventPreview Then
                ' 1/1/1900 is the no-pending-journal-time marker, so the loop's wait ignores
                ' journal timing until something stores a real time.
                m_TimeForNextJrnlWork = #1/1/1900#
                cProgress.StartInitTask(MELRADEX_Msg(4808), False, True)

                'queue backlog work from preview database
                QueueWorkFromPreview()
                cProgress.StartInitTask(MELRADEX_Msg(4477), False, True)
            Else
                ' Live modes signal journal work up front so the first loop pass reads the change
                ' journals without waiting.
                cQueueMgr.JrnlWorkQueued.Set() 'set to read change journals
            End If

            ' Milliseconds added to the next journal time when computing the wait, so the wake-up
            ' lands just after the due time.
            Const cEventDefault As Double = 15

            SignalWorkIsReady()

            Do While True
                ' The default wait is 30 minutes and each check below can only shorten it.
                ' Example: journal work due in 10 s with FlushMinTime already past gives a wait of
                ' about 10.015 s; in preview mode that exceeds 3 s and becomes 2 s.
                Dim nextEventTime As TimeSpan = New TimeSpan(0, 30, 0)
                If m_TimeForNextJrnlWork <> #1/1/1900# Then
                    Dim eventTime As TimeSpan = m_TimeForNextJrnlWork.AddMilliseconds(cEventDefault) - Date.UtcNow
                    ' An overdue journal time signals JrnlWorkQueued instead of shortening the
                    ' wait, unless it equals DBQueueLowDate.
                    If eventTime.TotalSeconds < 0 Then
                        If m_TimeForNextJrnlWork <> DBQueueLowDate Then
                            cQueueMgr.JrnlWorkQueued.Set()
                        End If
                    ElseIf eventTime < nextEventTime Then
                        nextEventTime = eventTime
                    End If
                End If

                ' While FlushMinTime is still ahead, wake no later than it so the flush and
                ' completion checks run on time.
                If Date.UtcNow < FlushMinTime Then
                    Dim catchupTime As TimeSpan = FlushMinTime - Date.UtcNow
                    If catchupTime < nextEventTime Then
                        nextEventTime = catchupTime
                    End If
                End If

                If SyncRunMode = SyncCommon.SyncRunModes.EventPreview AndAlso nextEventTime.TotalSeconds > 3 Then
                    nextEventTime = TimeSpan.FromSeconds(2)
                End If

                ' A started job with no scans, no must-process items and no SQL step pending polls
                ' every 3 s so completion is noticed promptly.
                If cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.SchedStarted AndAlso
                        NodeItem.NumPendingScans = 0 AndAlso JobSet.NumQueuedMustProcess = 0 AndAlso
                        CurJobItem.SQLJobStepInProgress = SyncCommon.SyncStsTypes.NotSpecified AndAlso
                        CurJobItem.SQLNextJobStepToProcess = SyncCommon.SyncStsTypes.NotSpecified AndAlso
                        nextEventTime.TotalSeconds > 5 Then
                    nextEventTime = TimeSpan.FromSeconds(3)
                End If

                ' Wakes on any handle in m_EventWaits or on the timeout; which one fired does not
                ' matter, since every pass re-evaluates all state.
                System.Threading.WaitHandle.WaitAny(m_EventWaits, nextEventTime, True)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    Dim eventSignaled As Boolean = m_WorkIsReadyEvent.WaitOne(0)
                    Dim requestReady As Boolean = cQueueMgr.CompletedRequestReady.WaitOne(0)
                    Dim workQueued As Boolean = cQueueMgr.JrnlWorkQueued.WaitOne(0)
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("WorkIsReadyEventSignaled={0}, CompletedRequestReadySignaled={1}, JrnlWorkQueuedSignaled={2}, WaitTimeout={3}",
                                                         eventSignaled, requestReady, workQueued, nextEventTime), True, True)
                End If
                ' Cleared right after waking, so only signals raised during the rest of this pass
                ' cut the next wait short.
                m_WorkIsReadyEvent.Reset()
                OpenDatabase()

                PurgeSelfGenFilters(False)        'purge old events

                ' Preview mode never dispatches journal work here; it commits results and loops
                ' until all task and journal requests are complete, then finishes the relation.
                If SyncRunMode = SyncCommon.SyncRunModes.EventPreview Then
                    'Commit pending task completions, write pending history records, based on option
                    ProcessCompletedFileTasks("")
                    SaveHistoryTables(False, True, 0)
                    If TerminateProg OrElse IsJobCanceling(SyncCommonLib.SyncCommon.SyncStsTypes.JobCanceled) = True Then
                        Exit Try
                    End If
                    If Not cQueueMgr.AllTaskRequestsComplete Then
                        Continue Do
                    End If
                    If Not cQueueMgr.AllJrnlRequestsComplete Then
                        Continue Do
                    End If
                    ProcessRelationComplete()
                    Exit Do
                End If

                WriteQueueTableItems()  'set when to read journals again

                ' An Errors cancellation leaves through Exit Do rather than Exit Try, so the final
                ' save and checkpoint after the loop still run.
                If IsJobCanceling(SyncCommon.SyncStsTypes.Errors) Then
                    ProcessRelationComplete()
                    Exit Do
                End If

                ' The progress text tells a journal flush in progress apart from normal
                ' monitoring.
                If cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.SchedStarted Then
                    If m_FlushingChangeJournal Then
                        cProgress.StartInitTask(MELRADEX_Msg(4476), False, True)
                    Else
                        cProgress.StartInitTask(MELRADEX_Msg(4477), False, True)
                    End If
                End If

                'check to see if the all pending folder scans are done
                If cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.SchedStarted AndAlso NodeItem.NumPendingScans = 0 Then
                    'Commit pending task completions, write pending history records, based on option
                    ProcessCompletedFileTasks("")
                    SaveHistoryTables(False, True, 0)

                    'queue request to try again any file that previously failed 
                    cQueueMgr.QueueAllDelayedRequests()

                    cProgress.NeedRetryCounts = True
                    cProgress.ComputeNumQueuedForRetry()

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JobSet.NumQueuedMustProcess={0}, m_TimeForNextJrnlWork.ToLocalTime={1}, FlushMinTime.ToLocalTime={2}, NumPendingScans={3:n0}",
                                                             JobSet.NumQueuedMustProcess, m_TimeForNextJrnlWork.ToLocalTime, FlushMinTime.ToLocalTime, NodeItem.NumPendingScans), True, True)
                    End If

                    ' On termination the commit and save are repeated after delayed requests were
                    ' queued; the completion test below treats termination as complete.
                    If TerminateProg OrElse MELRADEXMsgManager4.cMELRADEX.MELRADEX_TerminateProgram Then
                        'Commit pending task completions, write pending history records, based on option
                        ProcessCompletedFileTasks("")
                        SaveHistoryTables(False, True, 0)
                    End If

                    Dim JobComplete As Boolean = False
                    ' Normal completion needs no must-process items, FlushMinTime passed, no
                    ' pending scans, no SQL step in progress or next, and all task requests
                    ' complete; termination bypasses every one of these.
                    If (JobSet.NumQueuedMustProcess = 0 AndAlso Date.UtcNow > FlushMinTime AndAlso
                            NodeItem.NumPendingScans = 0 AndAlso
                            CurJobItem.SQLJobStepInProgress = SyncCommon.SyncStsTypes.NotSpecified AndAlso
                            CurJobItem.SQLNextJobStepToProcess = SyncCommon.SyncStsTypes.NotSpecified AndAlso
                            cQueueMgr.AllTaskRequestsComplete) OrElse TerminateProg OrElse MELRADEXMsgManager4.cMELRADEX.MELRADEX_TerminateProgram Then
                        'check to see if everthing is really complete
                        JobComplete = True
                        ' A flush is needed only outside JobReset, for a non-standalone job using
                        ' change journals whose self-generated event filter is not empty;
                        ' otherwise JobComplete stays True.
                        If SyncRunMode <> SyncCommon.SyncRunModes.JobReset AndAlso
                            SyncObjType <> MELRADEXEnums.SyncObjectTypes.StandaloneMonitorMgr _
                                    AndAlso CurJobItem.UseChangeJournal AndAlso cQueueMgr.SelfGenChangeEventsCount <> 0 Then
                            PurgeSelfGenFilters(True)
                            ' The first eligible pass starts the flush: after a 2 s pause it reads
                            ' the journals in flush mode and holds completion back for at least 2
                            ' more seconds.
                            If m_FlushingChangeJournal = False Then
                                'start flushing pending change journal postings
                                cMELRADEX.MELRADEX_Sleep(2000, False)
                                m_FlushingChangeJournal = True
                                JobComplete = False
                                If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Calling ReadChangeJournals to begin Journal Flush.", True, True)
                                End If
                                ReadChangeJournals(True)
                                FlushMinTime = Date.UtcNow.AddSeconds(2)
                            Else
                                ' Later passes check every valid journal root: reaching
                                ' StopJournalUSN marks the volume flushed, and any unflushed root
                                ' keeps the job open; Exit For leaves only that job's root loop.
                                JobComplete = True
                                For MonIndex As Integer = 1 To JobSet.Count
                                    If JobSet.Item(MonIndex, False) IsNot Nothing Then
                                        With JobSet.Item(MonIndex, False)

                                            For srcIdx As Integer = 1 To .Roots.Count
                                                With .Roots.Item(srcIdx)
                                                    If .IsValid AndAlso .UseChangeJournal Then
                                                        If .Volume.NextUSNtoRead >= .Volume.StopJournalUSN Then
                                                            .Volume.StopJrnlUSNReached = True
                                                            .Volume.JournalFlushed = True
                                                        End If
                                                        If .Volume.JournalFlushed = False Then
                                                            JobComplete = False
                                                            Exit For
                                                        End If
                                                    End If
                                                End With
                                            Next
                                        End With
                                    End If
                                Next MonIndex

                                If JobComplete Then
                                    ' The flush also waits until the filter count stops shrinking.
                                    ' Example: counts 40, 25, 25 on successive passes record 40
                                    ' (LastEvCount was 0), then 25, and complete on the third
                                    ' pass, each deferral moving FlushMinTime 2 s ahead.
                                    If cQueueMgr.SelfGenChangeEventsCount < LastEvCount OrElse LastEvCount = 0 Then
                                        LastEvCount = cQueueMgr.SelfGenChangeEventsCount
                                        FlushMinTime = Date.UtcNow.AddSeconds(2)
                                        JobComplete = False
                                    End If
                                End If

                                If JobComplete = True Then
                                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Journal Flush completed."), True, True)
                                    End If
                                Else
                                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Journal Flush continues. Filter contains {0:n0} items.", cQueueMgr.SelfGenChangeEventsCount), True, True)
                                    End If
                                    ' Flush not finished: journals are read again in non-flush
                                    ' mode before the next check.
                                    ReadChangeJournals(False)
                                End If
                            End If
                        End If

                        If JobComplete Then
                            'lets see if any host changed since it was restarted, so lets save the db values so we can try again next time.                                         
                            CheckpointChangeJournals(False)
                            StopMonitoringRelation(CurJobItem.RelIndex)
                            ProcessRelationComplete()
                            Exit Do
                        End If
                    Else
                        WriteQueueTableItems()
                    End If
                End If

                'see if time is up to rescan for changes in the monitored folders
                If ActiveInterval <> 0 AndAlso (m_AlarmTimes(2) <= Date.UtcNow OrElse
                                     BetweenIntervals = True) Then
                    ' Disarming alarm 2 with the 2099 date stops it firing every pass; only a
                    ' later change to m_AlarmTimes(2) can trigger the next rescan.
                    m_AlarmTimes(2) = #1/1/2099#
                    'Commit pending task completions, write pending history records, based on option
                    ProcessCompletedFileTasks("")
                    SaveHistoryTables(False, True, 0)
                    ScanMonitorIntervals(False)
                    CloseDatabase()
                End If

                If m_AlarmTimes(3) <= Date.UtcNow Then
                    RetryFailedMonitors()
                End If

                ' Outside an active interval, alarm 1 marks when intervals are checked again; when
                ' due it is disarmed, the journal time is cleared, results are committed and
                ' intervals rescanned, which may make ActiveInterval nonzero.
                If ActiveInterval = 0 Then
                    If m_AlarmTimes(1) <= Date.UtcNow Then
                        m_AlarmTimes(1) = #1/1/2099#
                        m_TimeForNextJrnlWork = #1/1/1900#
                        'Commit pending task completions, write pending history records, based on option
                        ProcessCompletedFileTasks("")
                        SaveHistoryTables(False, True, 0)
                        ScanMonitorIntervals(False)
                    End If

                    If ActiveInterval = 0 Then
                        If cSyncCommon.SyncStatus <> SyncCommon.SyncStsTypes.SchedIdle Then
                            cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.SchedIdle
                            cProgress.StartInitTask(MELRADEX_Msg(620), False, True)
                        End If
                        ' Still idle: the next journal time becomes the alarm 1 time so the wait
                        ' at the top of the loop wakes then, and the journal flag is cleared so
                        ' idle passes don't read journals.
                        m_TimeForNextJrnlWork = m_AlarmTimes(1)
                        cQueueMgr.JrnlWorkQueued.Reset()
                        CloseDatabase()
                    Else
                        cQueueMgr.JrnlWorkQueued.Set()
                    End If
                End If
                If IsJobCanceling(SyncCommon.SyncStsTypes.JobCanceled) = True Then
                    ProcessRelationComplete()
                    Exit Do
                End If
                ' Dispatch happens when journal work is signalled or due, scans are pending, no
                ' SQL step is in progress, or a non-standalone scheduled job still needs journal
                ' reads; otherwise the pass only commits results and closes the database.
                If cQueueMgr.JrnlWorkQueued.WaitOne(0) OrElse
                                (m_TimeForNextJrnlWork <> #1/1/1900# AndAlso Date.UtcNow > m_TimeForNextJrnlWork) OrElse
                                NodeItem.NumPendingScans > 0 OrElse
                                CurJobItem.SQLJobStepInProgress = SyncCommon.SyncStsTypes.NotSpecified OrElse
                                (SyncObjType <> MELRADEXEnums.SyncObjectTypes.StandaloneMonitorMgr AndAlso
                                (cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.SchedWaiting OrElse
                                        cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.SchedStarted) AndAlso
                                 MoreJournalReadsReqd()) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueued={0}, m_TimeForNextJrnlWork.ToLocalTime={1}, NumPendingScans={2:n0}",
                                                             cQueueMgr.JrnlWorkQueued.WaitOne(0), m_TimeForNextJrnlWork.ToLocalTime, NodeItem.NumPendingScans), True, True)
                    End If
                    cQueueMgr.JrnlWorkQueued.Reset()
                    ' Defaults the next journal check to 2 minutes out; GetNextEvent may replace
                    ' it with the due time the queue reports.
                    m_TimeForNextJrnlWork = Date.UtcNow.AddMinutes(2)

                    If ActiveInterval = 0 Then
                        ' ProcessIdle runs once on entering idle; when the status is already
                        ' waiting or idle only a log line is written.
                        If cSyncCommon.SyncStatus <> SyncCommon.SyncStsTypes.SchedWaiting AndAlso cSyncCommon.SyncStatus <> SyncCommon.SyncStsTypes.SchedIdle Then
                            ProcessIdle()
                            cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.SchedIdle
                        Else
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Between intervals and already idle. ", True, True)
                            End If
                        End If
                        CloseDatabase()
                        Continue Do
                    Else
                        Dim NextRequest As ZendaTec.FileTaskRequest = Nothing

                        ' The local NotEnoughPaths flag is set as soon as any job has more than
                        ' one valid path or its NotEnoughPaths(True) call returns False; a
                        ' standalone manager with no such job skips dispatch and defers journal
                        ' work by 2 minutes.
                        For JobIndex As Integer = 1 To JobSet.Count
                            If JobSet.Item(JobIndex, False) IsNot Nothing Then
                                If JobSet.Item(JobIndex, False).Roots.NumValidPaths > 1 OrElse
                                            Not JobSet.Item(JobIndex, False).NotEnoughPaths(True) Then
                                    NotEnoughPaths = True
                                    Exit For
                                End If
                            End If
                        Next

                        If NotEnoughPaths OrElse SyncObjType <> MELRADEXEnums.SyncObjectTypes.StandaloneMonitorMgr Then
                            NextRequest = GetNextEvent()
                        ElseIf Not NotEnoughPaths Then
                            cQueueMgr.JrnlWorkQueued.Reset()
                            m_TimeForNextJrnlWork = Date.UtcNow.AddMinutes(2)
                        End If

                        WriteQueueTableItems()  'set when to read the journals again for each monitor

                        If NextRequest IsNot Nothing Then
                            ' CurJobItem is saved and restored around ProcessQueue so the checks
                            ' later in this loop still use this relation's job; JrnlWorkQueued is
                            ' then set so the next pass looks for more work at once.
                            Dim SaveCurJobItem As JobItem = CurJobItem

                            ProcessQueue(NextRequest)

                            CurJobItem = SaveCurJobItem
                            cQueueMgr.JrnlWorkQueued.Set()

                        Else
                            ' With no request due, idle processing runs, and a scheduled sync that
                            ' has started with every journal request complete finishes here.
                            ProcessIdle()
                            If SyncRunMode = SyncCommon.SyncRunModes.SchedSync AndAlso
                                cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.SchedStarted AndAlso
                                 cQueueMgr.AllJrnlRequestsComplete Then
                                ProcessRelationComplete()
                                Exit Do
                            End If
                        End If
                    End If
                Else
                    'Commit pending task completions, write pending history records, based on option
                    ProcessCompletedFileTasks("")
                    SaveHistoryTables(False, True, 0)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("local m_TimeForNextJrnlWork={0}, SyncStatus={1}",
                                                             m_TimeForNextJrnlWork.ToLocalTime, cSyncCommon.SyncStatus), True, True)
                    End If

                    CloseDatabase()
                End If
            Loop
            ' Reached only through Exit Do; the final history save, with True as its first
            ' argument, and the journal checkpoint run before Finally.
            SaveHistoryTables(True, True, 0)
            CheckpointChangeJournals(False)
        Catch ex As Exception
            ' Any failure is reported and the job is cancelled with Errors status; Finally still
            ' runs afterwards.
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            cSyncWatch.CancelJob(SyncCommon.SyncStsTypes.Errors)
        Finally
            Try
                ' Outside SchedSync, completion runs again in Finally on every exit path,
                ' including Exit Try and exceptions; errors from it are swallowed so the routine
                ' pop below always runs.
                If Not CurJobItem Is Nothing AndAlso SyncRunMode <> SyncCommon.SyncRunModes.SchedSync Then
                    ProcessRelationComplete()
                End If
            Catch ex As Exception

            End Try
            cMELRADEX.MELRADEX_RoutinePop(IncFrameID)
        End Try
    End Sub

    ''' <summary>
    ''' The next journal work item that is due. With none due it returns Nothing and keeps the time
    ''' the next one falls due, so the watcher waits until then.
    ''' </summary>
    Private Function GetNextEvent() As ZendaTec.FileTaskRequest
        Dim NextTime As Date
        Dim NextRequest As ZendaTec.FileTaskRequest = cQueueMgr.GetJrnlWork(NextTime, False)
        ' A NextTime at or below the 1/1/1900 marker means no due time was reported, so
        ' m_TimeForNextJrnlWork keeps the value the caller set two minutes ahead.
        If NextRequest Is Nothing AndAlso NextTime > #1/1/1900# Then m_TimeForNextJrnlWork = NextTime
        Return NextRequest
    End Function

#End Region
End Class
