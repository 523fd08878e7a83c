Imports System.ServiceProcess
Imports System.Threading
Imports MELRADEXEnumLib.MFTEnums
Imports SyncDBLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports SyncQMgrLib
Imports SyncCommonLib.SyncCommon
Imports DorleTra.MELRADEXCommon
Imports DorleTra
Imports ZendaTec
Imports SyncObjSecurityLib
Imports DorleTra.MELRADEXException.MELRADEXExceptionTypes
Imports SyncUtilLib
Imports MELRADEXWPFLib
Imports ZendaTec.ActionPath
Imports ZendaTec.FileTaskRequest
Imports ZendaTec.ResponseActionHeader
Imports ZendaTec.ResponseToRequest
Imports MELRADEXEnumLib

Partial Friend Class SyncWatch
    Implements IDisposable

#Region "Private Variables"

    ''' <summary>
    ''' An alarm time set to this date never passes the "&lt;= Date.UtcNow" checks, so that alarm
    ''' stays idle.
    ''' </summary>
    Private Const DisabledAlarmValue As Date = #1/1/2099#

#End Region

#Region "Enumerations"

    Public Enum EnumTimerEvents
        TimerEvent = 1
        AlarmEvent = 2
    End Enum

    ''' <summary>
    ''' Values start at 1 to match the m_AlarmTimes slots.
    ''' </summary>
    Public Enum EnumTimerAlarms
        AlarmIntervalStarts = 1
        AlarmIntervalEnds = 2
        AlarmMonitorRetry = 3
        ''' <summary>
        ''' Holds the number of alarms and shares the value 3 with AlarmMonitorRetry; adding an
        ''' alarm means raising this count too.
        ''' </summary>
        AlarmEnumCount = 3
        AlarmPropChangeNotifyMax = AlarmEnumCount
    End Enum

#End Region

#Region "Methods"

    ''' <summary>
    ''' Ready the requested file to be retried after releasing its lock
    ''' </summary>
    ''' <param name="ftRequest"></param>
    Private Sub ReleaseFileLock(ftRequest As FileTaskRequest)
        Const ThisRoutine As String = "SyncWatch.ReleaseFileLock"
        Dim StkKey As Integer
        Try
            'Several actions on Active situations can cause to be retained as files being processed. 
            ' When they finish, we need to be sure they are released.
            StkKey = cMELRADEX.MELRADEX_RoutinePush(ThisRoutine, -2)
            ' The lock is keyed by relation id plus subfolder and file name. It is released before
            ' RetryQueuedLocks so that entries waiting on the same path can take it.
            If g_LockingController IsNot Nothing Then g_LockingController.LockRelease(JobSet(ftRequest.IdxRel, False).Id, ftRequest.Subfolder & ftRequest.PrimaryFileName, False)
            'See if any active entries were waiting to be processed until this one finished
            RetryQueuedLocks(JobSet(ftRequest.IdxRel, False).Id, ftRequest.Subfolder & ftRequest.PrimaryFileName)
        Catch ex As Exception
            ' Failures are logged against the relation and file path and not rethrown, so the
            ' caller carries on.
            Dim MELRADEXEx As New MELRADEXException(cMELRADEX, ex, 0, "", EventSeverity.Error, EventCategory.Processing_File_Locks, "")
            MELRADEXEx.AddMessage(String.Format(MELRADEX_Msg(cMELRADEXMsgMgr.MsgIds.COMServerHadException) & MELRADEX_Msg(cMELRADEXMsgMgr.MsgIds.RequestRetryAttempt), ftRequest.Subfolder & ftRequest.PrimaryFileName))
            MELRADEXEx.EventSeverity = EventSeverity.Error

            cSyncCommon.LogEvent(MELRADEXEx, AgentDisplayName(ftRequest.ComServerName, ftRequest.ComServiceAccessName), ftRequest.Subfolder & ftRequest.PrimaryFileName, False, 0L, 0R, JobSet(ftRequest.IdxRel, False).Id, -1, -1, 0, ftRequest.Subfolder & ftRequest.PrimaryFileName, AlertFilter_FilterTypes.Path) 'Log the audit
        Finally
            ' Pop in Finally keeps the routine stack balanced on every exit, including the early
            ' Return and exceptions.
            cMELRADEX.MELRADEX_RoutinePop(StkKey)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a journal monitors thread. 
    ''' Start new journal monitors
    ''' </summary>
    ''' <param name="RelationIndex"></param>
    Private Sub StartMonitoringRelation(RelationIndex As Integer)
        Const ThisRoutine As String = "SyncWatch.StartMonitoringRelation"
        Dim StkKey As Integer
        Try
            StkKey = cMELRADEX.MELRADEX_RoutinePush(ThisRoutine, -2)
            With JobSet(RelationIndex, False)
                ' Returning here still runs the Finally, so the stack pop is not skipped.
                If Not .UseChangeJournal Then Return 'Ignore the relation if not monitored using the change journals
                'Go through the paths and start up journal monitors on ones that are not already monitored 
                For Row As Integer = 1 To .Roots.Count
                    ' OrElse short-circuits, so PrepChangeJournal is only called for valid,
                    ' monitored roots. A root whose journal can't be prepared gets no monitor
                    ' request.
                    If Not .Roots(Row).IsValid OrElse Not .Roots(Row).MonitorDir OrElse Not .Roots(Row).Volume.PrepChangeJournal(RelationIndex) Then
                        Continue For
                    End If

                    'Start a new monitor at this point.
                    Dim TrgMonPath As New RequestMonitor
                    Dim TrgRules As List(Of MonitorRule)

                    With TrgMonPath
                        .Flags = 0
                        ' Without a lock controller, in-sync locks are always allowed. With one,
                        ' they are allowed only when the job's schedule flags permit it.
                        If g_LockingController IsNot Nothing Then  'Do we need to track locks for only active situations?
                            .Flags = .Flags Or RequestMonitor.RequestFlags.AdvancedLocking
                            If JobSet.SchedFlags And SchedulesFlags.AllowInSyncLocks Then
                                .Flags = .Flags Or RequestMonitor.RequestFlags.AllowInSyncLocks
                            End If
                        Else
                            .Flags = .Flags Or RequestMonitor.RequestFlags.AllowInSyncLocks
                        End If
                        ' Queue sync objects never ask for the excluded list.
                        If SyncObjType <> SyncObjectTypes.Queue Then
                            .Flags = .Flags Or RequestMonitor.RequestFlags.CollectExcludedList
                        End If

                        .JobDisplayId = ServiceSet.JobDisplayId
                        .JobId = ServiceSet.JobId
                        .RelationId = JobSet(RelationIndex, False).Id
                        .RequestType = RequestMonitor.RequestTypes.MonitorStart
                        .RootIndex = Row
                        .RootPath = JobSet(RelationIndex, False).Roots(Row).Path
                        ' Filled in after the rule list is built below.
                        .Rules = Nothing
                        ' The monitor's start point is the volume's journal id plus the USN the
                        ' volume records for this relation.
                        .StartJournalId = JobSet(RelationIndex, False).Roots(Row).Volume.JournalId
                        .StartUSN = JobSet(RelationIndex, False).Roots(Row).Volume(RelationIndex)
                        .StopUSN = 0
                    End With

                    'Set up rules to send to the COM Service to watch for.
                    TrgRules = New List(Of MonitorRule)
                    ' Rules, masks and subfolders are all 1-based, and RuleNumber is the rule's
                    ' 1-based position.
                    For RuleCount As Integer = 1 To .Rules.Count
                        With .Rules(RuleCount)
                            Dim MonRule As New MonitorRule

                            MonRule.ExcludeAttr = .ExcludeAttr
                            MonRule.IncludeAttr = .IncludeAttr
                            If .DoSubs Then MonRule.Flags = MonRule.Flags Or MonitorRule.MonitorRule_Flags.DoSubs
                            If .PermissionMask Then MonRule.Flags = MonRule.Flags Or MonitorRule.MonitorRule_Flags.WantsGotAccess
                            If MonRule.ReturnPermissionChanges Then TrgMonPath.Flags = TrgMonPath.Flags Or RequestMonitor.RequestFlags.WantsGotAccess
                            MonRule.RuleNumber = RuleCount
                            If .Method = RuleMethods.ExactPath Then MonRule.Flags = MonRule.Flags Or MonitorRule.MonitorRule_Flags.IgnoreFirstSeg
                            If .Flags And RuleItem.RuleFlags.DeleteExtraPaths Then
                                MonRule.Flags = MonRule.Flags Or MonitorRule.MonitorRule_Flags.RemoveExtraneous
                                ' The request-level flag is the union over rules: any rule that
                                ' removes extraneous paths turns it on for the whole monitor.
                                TrgMonPath.Flags = TrgMonPath.Flags Or RequestMonitor.RequestFlags.RemoveExtraneous
                            End If
                            'Set up a rule definition for the COM service to use. 
                            Dim Filters As New List(Of MonitorRule.TFileMask)
                            Dim Dirs As New List(Of MonitorRule.TSubfolder)
                            For FilterRow As Integer = 1 To .FileMasks.FileMaskCount
                                Dim Fltr As New MonitorRule.TFileMask
                                Fltr.Mask = .FileMasks.FileMaskUppercase(FilterRow)
                                ' A leading "-" marks an exclusion and is stripped, e.g. "-*.TMP"
                                ' becomes Exclude=True, Mask="*.TMP".
                                If Fltr.Mask.StartsWith("-") Then
                                    Fltr.Exclude = True
                                    Fltr.Mask = Fltr.Mask.Substring(1)
                                End If
                                Filters.Add(Fltr)
                            Next
                            MonRule.FileMasks = Filters.ToArray
                            For DirRow As Integer = 1 To .FileMasks.SubDirCount
                                Dim Subfldr As New MonitorRule.TSubfolder
                                Subfldr.SubfolderMask = cMELRADEX.MELRADEX_RemoveLikeCharacters(.FileMasks.DirMask(DirRow).DirPath.ToUpperInvariant)
                                Subfldr.Exclude = .FileMasks.DirMask(DirRow).Exclude
                                Dirs.Add(Subfldr)
                            Next
                            MonRule.Subfolders = Dirs.ToArray
                            TrgRules.Add(MonRule)
                        End With
                    Next RuleCount
                    TrgMonPath.Rules = TrgRules.ToArray
                    'Now send the request to the COM Server that will verify or start a monitor using the specified parameters
                    Try
                        'Try to send a request to the COM Server to start monitoring the change journal
                        Dim RespToMonReq As ResponseToRequest = JrnlMonRequest(JobSet(RelationIndex, False).Roots(Row).ComService, TrgMonPath)
                        ' An error carried in the response becomes an SPIException so the catch
                        ' below logs it and invalidates the root.
                        If RespToMonReq.ExData IsNot Nothing Then Throw RespToMonReq.ExData.CreateMELRADEXException(cMELRADEX)
                    Catch MELRADEXEx As MELRADEXException
                        MELRADEXEx.AddMessage(MELRADEX_Msg(cMELRADEXMsgMgr.MsgIds.MonitorDirStart))
                        cSyncCommon.LogEvent(MELRADEXEx, .Roots(Row).ComServiceName, "", False, 0L, 0R, .Id, -1, .Roots(Row).PathNum, 0, .Roots(Row)(False), AlertFilter_FilterTypes.Path)   'Log the audit
                        ' A failed start invalidates only this root; the loop goes on to the next
                        ' one.
                        .InvalidatePath(Row, True)
                    Catch ex As Exception
                        MELRADEX_AssertErrAttach(ex, "", "")
                        cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Monitoring_Change_Journals, MELRADEX_Msg(cMELRADEXMsgMgr.MsgIds.MonitorDirStart), #1/1/1900#, "", False, .Roots(Row).ComServiceName, False, 0L, 0R, .Id, False, True, -1, .Roots(Row).PathNum, 0, .Roots(Row)(False), AlertFilter_FilterTypes.Path)
                        .InvalidatePath(Row, True)
                    End Try
                    'If we can set monitored roots as data changes occur then we need to pass that information to the lock controller.
                    If g_LockingController IsNot Nothing Then
                        'Want COM Server to return a current lock list when the first journal event happens
                        .Roots(Row).ComService.NeedFullLockList = True
                        ' The flag is set before the event is signalled, so the lock controller
                        ' sees it when it wakes.
                        g_LockingController.PendingLocksChanged.Set()
                    End If
                Next Row
            End With
        Catch ex As Exception
            ' An exception outside the per-root handler ends the remaining roots. It is reported,
            ' not rethrown.
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkKey)
        End Try
    End Sub

    Private Sub SaveQueuedJrnlItems()
        Dim StkKey As Integer
        Try
            StkKey = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.SaveQueuedJrnlItems", -2)
            'Look at each item waiting for scans to set values so that they can be processed
            Dim NextTime As DateTime
            Dim NextTask As FileTaskRequest
            Do
                ' Loops until the queue manager has no more journal work.
                NextTask = cQueueMgr.GetJrnlWork(NextTime, True)
                If NextTask Is Nothing Then Exit Do
                ' Items already in the queue table are not saved again but are still released
                ' below.
                If Not NextTask.InQueueTable Then
                    For Each ActPath As ActionPath In NextTask.ActionPaths
                        With ActPath
                            ' Only post-completion results and source paths are logged. Create,
                            ' change and move requests log as Audit; all others log as Warning.
                            If .ActionResult = ActionResults.PostCompletionTask OrElse .IsSourcePath Then
                                Dim EvtCode As EventSeverity = EventSeverity.Warning
                                Select Case NextTask.FileAction
                                    Case ActionRequests.Create, ActionRequests.ChgFile, ActionRequests.Move
                                        EvtCode = EventSeverity.Audit 'Log that the scan bumped this request to processing.
                                End Select
                                Dim Msg As String = String.Format(MELRADEX_Msg(cMELRADEXMsgMgr.MsgIds.JrnlMonChgScanPermitted), NextTask.FileAction)

                                'There could have been an exception for this file/path.
                                If .ResultEx IsNot Nothing Then Msg &= MELRADEXException.MELRADEX_ExceptionMessage(.ResultEx)
                                ' The error state is cleared once its text has been captured in
                                ' Msg.
                                cMELRADEX.MELRADEX_ErrClear()
                                'Log the audit
                                cSyncCommon.LogEvent(EvtCode, EventCategory.Processing_Change_Journals, Msg, #1/1/1900#, NextTask.FullPath(.IdxPath, False), False, AgentDisplayName(.ComServerName, .ComServiceAccessName), False, 0L, 0R, JobSet(NextTask.IdxRel, False).Id, False, True, -1, JobSet(NextTask.IdxRel, False).Roots(.IdxPath).PathNum, 0, "[" & .ComServerName & "]" & NextTask.FullPath(.IdxPath, False), AlertFilter_FilterTypes.None)
                            End If
                        End With
                    Next
                    'Now save the item in the queue table
                    cSyncWatch.QueueRequestToDBQueue(NextTask, EventCategory.Processing_Change_Journals, True, #1/1/1900#, False)
                End If
                ' Every fetched item is released, whether or not it was saved.
                cQueueMgr.ReleaseJrnlWorkItem(NextTask)
            Loop
            'Update the rows in the database so that the rows in the DB match what is in memory. 
            cSyncWatch.WriteQueueTableItems()

        Catch ex As Exception
            ' Rethrown, so WriteQueueTableItems is skipped and the caller sees the failure.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkKey)
        End Try
    End Sub

    ''' <summary>
    ''' Called from the file activity processing to let the watch control if the wait state needs to be reset
    ''' </summary>
    ''' <param name="WhenToProcess">When to process the file processing task</param>
    ''' <remarks>This may be called asynchronously to either the sync watch thread or a file process thread</remarks>
    Friend Sub NewJournalItemAdded(ByVal WhenToProcess As Date)
        'Do we need to do an immediate alarm because stuff is ready now?
        If WhenToProcess < m_TimeForNextJrnlWork OrElse (m_TimeForNextJrnlWork = #1/1/1900# AndAlso WhenToProcess < #12/31/2078#) Then
            ' An earlier time always replaces the pending one. With nothing pending (#1/1/1900#),
            ' any time before 12/31/2078 is taken: e.g. 10:05 replaces a pending 10:30, while
            ' 1/1/2099 is ignored. Work is signalled only if the new time has already passed.
            m_TimeForNextJrnlWork = WhenToProcess
            'signal the alarm if the initial date/time was already ready to process (or if a date was not filled in, meaning the item was ready to process immediately)
            If m_TimeForNextJrnlWork <= Date.UtcNow Then SignalWorkIsReady()
        End If
    End Sub

    ''' <summary>
    ''' Goes through all paths to see if anyone needs to check if suggested action is needed to be retried
    ''' </summary>
    ''' <remarks>Runs on more than the SyncWatch thread</remarks>
    Friend Function CheckForPathsToRecover() As Boolean
        ' Monitors are retried only once the retry alarm time has passed. True means
        ' RetryFailedMonitors found work to do now.
        Dim IsImmediateWork As Boolean = False
        'See if there are any paths suggesting actions that need to be re-run if the system is not responding to the reason the path needed to be re-analyzed
        If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) <= Date.UtcNow Then IsImmediateWork = RetryFailedMonitors()
        Return IsImmediateWork
    End Function

#End Region

End Class
