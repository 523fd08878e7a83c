Imports MELRADEXMsgManager4.cMELRADEX
Imports MELRADEXDBLib4.Common
Imports DorleTra.MELRADEXCommon
Imports ZendaTec
Imports ZendaTec.ActionPath
Imports System.Threading
Imports SyncCommonLib.SyncDBManager
Imports SyncCommonLib.SyncCommon
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.MFTEnums

Partial Friend Module SyncFiles
  ''' <summary>
  ''' Holds the JournalItemsProcessed value recorded at the last self-gen filter purge.
  ''' ProcessAction compares against it so a purge runs at most once per 100 journal items.
  ''' </summary>
  Private m_JournalItemsAtLastPurge As Long ' variables for optimizing the self-gen filter purge function

  ''' <summary>
  ''' This function processes one action request (TriggerRequest) against all of the current items in Globals.Hist(),
  ''' associates a rule (if one is found) which indicates a reconcile action for a pair of files,
  ''' and then the function QueueAction() is called to queue an event to be stored in the APP_FileActions
  ''' table for future execution by the file action threadpool. If a rule is not found for the
  ''' file, then a parent action is first set and QueueAction() is not called (no action is necessary).
  ''' </summary>
  ''' <param name="TriggerRequest">The request to be processed. This should be a request from the APP_ChangesTable,
  ''' and not a request read from the APP_FileActions table. The only exceptions are if you are
  ''' processing a rule having an action that was not processed to completion during a previous
  ''' instance of the service (e.g., if the service was stopped before the action completed).</param>
  ''' <returns>The date/time when the action should be retried, if a retry is necessary.</returns>
  ''' <remarks>This function cannot be called once the service is shutdown. </remarks>
  Private Function ProcessAction(ByVal TriggerRequest As FileTaskRequest) As Date

    Dim ActionPath As String = ""
    Dim RenameNewPath As String = ""
    ' ZeroDate means no retry. Every exit returns it except the QueueActions call, which is the
    ' only path that can return a retry date.
    ProcessAction = ZeroDate
    Dim InQueueAll As Boolean
    Dim HasNonDeleteAction As Boolean
    Dim idx As Integer
    Dim SelfGeneratedChangeEvents As Integer

    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.ProcessAction", MELRADEXLogLevels.EnteringExitingSubroutine)
      ' The cancel check does not apply to user reconcile or user trial runs, so those modes keep
      ' processing while the job is canceling.
      If SyncRunMode <> SyncRunModes.UserReconcile AndAlso SyncRunMode <> SyncRunModes.UserTrialRun AndAlso IsJobCanceling(SyncStsTypes.Canceling) Then
        Exit Function
      End If

      ' Reset for each request so a security error flagged by an earlier request does not carry
      ' over.
      m_SourceSecurityError = False

      'AS OF build 7.0.16.604 - reset flag if we process a file action, but allow a single directory action to occur
      'NOTE: When an event comes in that is a folder event, set IsFolder to True
      ' Do not mark the entire request using folder info when only processing an item that appears in the APP_FileActions table.
      If TriggerRequest.IsFolderScan = False AndAlso DirFound Then
        TriggerRequest.IsFolder = True
      End If

      'Pass the full new file name to the GenerateRenameNewJrnl routine
      If TriggerRequest.ChangeEvent = MonitorChangeEvents.FileRenameNewName Then
        RenameNewPath = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).NewFileName
      End If

      'AS OF build 7.0.16.420 - check to see if we are way ahead of file events.  If so, we need to do something to help keep our memory
      '           usage down.  Basically, we'll look at the queue depth (already in the code for the next lines) and obtain the number
      '           of files looked at and the number of files we actually process.  If the queue depth is over 1000 and the number of
      '           files we process exceeds 100 without an update of this item, we want to go ahead and purge out the self-gen
      '           filter dictionary. This may need to be adjusted later, but just so we can begin using significantly less memory on
      '           larger mirrors.
      'NOTE: If we do this, pieces such as automailbox are not going to work until we get actions into the file activity table.  To 
      '           say the least, this should not happen very often.
      SelfGeneratedChangeEvents = cQueueMgr.SelfGenChangeEventsCount
      ' FilesSincePurge counts journal items since the last purge, with m_JournalItemsAtLastPurge holding the count taken
      ' at that purge. For example, if m_JournalItemsAtLastPurge is 500 and JournalItemsProcessed is 620, FilesSincePurge
      ' is 120. The purge runs only if there are also more than 1000 self-generated change events,
      ' and m_JournalItemsAtLastPurge then becomes 620, so the next purge cannot happen before item 721.
      Dim FilesSincePurge As Long = cProgress.CurrentJobStatistics.JournalItemsProcessed - m_JournalItemsAtLastPurge
      If SelfGeneratedChangeEvents > 1000 AndAlso FilesSincePurge > 100 Then
        'Dictionary.Remove() is a slow operation.  We're willing to only purge once per 100 files.  
        'This keeps the normal code operating quickly and prevents constant performance impact.
        m_JournalItemsAtLastPurge = cProgress.CurrentJobStatistics.JournalItemsProcessed
        PurgeSelfGenFilters(False)
      End If

      For idx = 1 To CurJobItem.Roots.Count
        ' Fills in history rows only when processing an APP_FileActions row. Rows that are already
        ' loaded are kept.
        If ActnFileActionsRow IsNot Nothing AndAlso Hist(idx).FileHistoryRow Is Nothing Then
          Hist(idx).FileHistoryRow = NodeItem.GetHistoryRow(CurJobItem.Id, ActnFileActionsRow.FileId, CurJobItem.Roots(idx).PathNum)
        End If
      Next idx

      ActionPath = ""

      ' The rename's new name moves into ActionPath, and the request's NewFileName is cleared.
      ' This happens only when the trigger index is valid and the current file name matches the
      ' request's primary name, ignoring case.
      If TriggerRequest.ChangeEvent = MonitorChangeEvents.FileRenameNewName AndAlso TriggerRequest.TriggerPathIdx >= 0 AndAlso
         ActnFileName.Equals(TriggerRequest.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase) Then
        ActionPath = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).NewFileName
        TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).NewFileName = ""
      End If

      'Additional logging (7.0.13)
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        Dim SubFolderLog As String = "Processing " & CurJobItem.SubDir & ActnFileName & ", ActnRuleNum=" & ActnRuleNum
        If Len(ActionPath) > 0 Then
          SubFolderLog &= vbCrLf & "NewFileName=" & ActionPath
        End If
        cMELRADEX.cMELRADEXLog.InsertMsg(SubFolderLog, True, True)
      End If

      'Process the rules if we have something to do
      If ActnRuleNum = 0 Then
        'No rule applies
      Else

        'Check to see if the file is currently in use, and if so, requeue the original
        '   event and take no action.  The QueueMgr will take care of delaying the event
        '   until the system has had a chance to resolve the lock.
        If cQueueMgr.FileInUse(TriggerRequest.IdxRel.ToString & "|" & CurJobItem.SubDir.ToUpperInvariant, ActnFileName) Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg("File is in use and must be re-queued to retry the rule. ", True, True)
          End If
          Dim Req As FileTaskRequest = TriggerRequest.Clone(False, False, False)
          With Req
            ' In-use files are retried after five seconds, while date-filtered files wait for
            ' their relative date and locked files get a fixed far-future date.
            .WhenToProcess = Date.UtcNow.AddSeconds(5)
            .FileAction = FileTaskRequest.ActionRequests.NoActionRequested 'DO NOT COMMENT OUT OR DELETE!!!
            .ChangeEvent = MonitorChangeEvents.FileCreation
            .Subfolder = CurJobItem.SubDir
            .PrimaryFileName = ActnFileName
            ' The key must be built the same way as the FileInUse lookup above: IdxRel, a pipe,
            ' then the upper-cased subfolder. A different format would not match the existing
            ' queue entry.
            .NodeItemId = Req.IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
            ' Only the in-use retry marks the request as already in the queue table. The
            ' date-filter and lock retries leave this flag as cloned.
            .InQueueTable = True
            .ParentRequestId = Guid.Empty
          End With
          'All done with the temporary request
          cSyncWatch.QueueRequestToDBQueue(Req, EventCategory.FileRetryUnlock, False, ZeroDate, False)
          cSyncWatch.WriteQueueTableItems()
          ' Clearing the rule before exiting makes the Finally block skip SetParentAction. It also
          ' passes True for the folder argument of GenerateRenameNewJrnl when the request is a
          ' folder.
          ActnRuleNum = 0

          Exit Function
        End If

        'Set history information and determine what action should be taken based on the rule. Do this if:
        ' (1) We are not just trying to queue up actions because this is a primary trial run or
        If SyncRunMode <> SyncRunModes.UserPrimaryReconcile Then
          'ProcessRule needs to have the data accurately reflect the state of our knowledge of the file and its counterpart(s). Scan
          '   the files to refresh the data.
          ScanFileChanges(TriggerRequest, ActionPath)
          'Here we call ProcessRule to assign FileAction and DirAction for each node based on the rule (otherwise, the nodes remain set to NoAction
          '   initially, since this is a new event for those nodes). InQueueAll is set (True or False) to indicate whether the item should be queued
          '   in APP_FileActions or not (likely it should not be queued if no actions will transpire as a result of processing the current event).
          '   SelfCorrection is also returned to indicate that the information gained by processing the current event caused a change to history
          '   information on the replica that generated the event (e.g. the first event received for a file when using the Find() function is a create),
          '   so a linked event (generated on the other replica) should be processed as well.
          ProcessRule(ActionPath, TriggerRequest)
          If DirFound Then
            If TriggerRequest.IsFolderScan = False Then
              TriggerRequest.IsFolder = True
            End If
            'Saving gathered file info prior to calling BuildNodeCharProfile preserves the previous node profile, and allows us to improve the
            '   accuracy of node profiles.
            CurJobItem.CurrentNodeItem.SaveUpdatedFileInfo(TriggerRequest.TriggerPathIdx)
          End If
        End If

        'ProcessRule scans the change times of involved files on the current pass, so we now know whether the source file falls within the relative date
        '   frame for the relation history date range. We need to know whether to store an event in the queue table for future retry.
        '   For example, in ongoing sync jobs, we may receive an event for a file that was recently changed, but is not old enough to receive action
        '   according to the Consider files that have not changed for x Days filter. On a later pass, we will look at whether the source file is
        '   still inside the date range. If not, we want an action to occur based on the rule. In this case, we need to store an event so we can
        '   attempt reconcile at a later time. Thus, we look for whether there were files excluded on this pass due based on their change times,
        '   and if so, we store an event with the earliest retry date.

        Dim ReconcileDate As Date = ZeroDate
        ' If iSrc is 0, the first root in order with a NextRelDate decides the retry date.
        ' Otherwise only the source root's date is used. Dates on later roots are never compared,
        ' so this is the first match, not necessarily the earliest.
        For idx = 1 To CurJobItem.Roots.Count
          'Both the scan and save file attributes potentially exclude files from the reconcile
          If Hist(idx).NextRelDate > ZeroDate Then
            ' A zero iSrc accepts a date from any root.
            If iSrc = 0 OrElse iSrc = idx Then
              ReconcileDate = Hist(idx).NextRelDate
              Exit For
            End If
          End If
        Next
        If ReconcileDate <> ZeroDate Then

          'Here we are requeuing a self gen monitor change event because it is not older than the older-than or it is not younger 
          'than the filter - They should not be looked at because of when they were changed. If the user has already made this 
          'a database event queue item then it needs to remain or until the user removes it from the database queue.  If the file
          'is just dropped from the in memory queue and not acted upon, the file is lost.
          If CurJobItem.UseChangeJournal Then
            'Additional logging (7.0.13)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
              cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Scheduling retry of file because it was excluded based on a relative date range. Retry date.ToLocalTime={0}", ReconcileDate.ToLocalTime()), True, True)
            End If
            'Insert an event (must have an action queued)
            Dim Req As FileTaskRequest = TriggerRequest.Clone(False, False, False)
            With Req
              .WhenToProcess = ReconcileDate
              .FileAction = FileTaskRequest.ActionRequests.NoActionRequested 'DO NOT COMMENT OUT OR DELETE!!!
              .ChangeEvent = MonitorChangeEvents.FileCreation
              .Subfolder = CurJobItem.SubDir
              .PrimaryFileName = ActnFileName
              .NodeItemId = Req.IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
              .ParentRequestId = Guid.Empty
            End With
            cSyncWatch.QueueRequestToDBQueue(Req, EventCategory.DateFilterRetry, False, ZeroDate, False) 'Tm=0 - SHOULD NOT NEED PROTECTION = DB writes are single threaded
            cSyncWatch.WriteQueueTableItems()
            'Add tally of how many times a retry has happened
            'NumQueuedForRetry - this is a time change filtered file that goes to the database queue
            If CurJobItem.NumDateFilterRetries = 0 Then
              CurJobItem.NumDateFilterRetries = CurJobItem.NumQueuedForRetry
            End If
            CurJobItem.NumDateFilterRetries += 1
            ' Warns once per job, and only when there are more than 1000 retries and they exceed
            ' 10% of scanned files. For example, 1500 retries out of 10000 scanned gives 0.15 and
            ' raises the warning; 1500 out of 20000 gives 0.075 and does not.
            If CurJobItem.NumDateFilterRetries > 1000 AndAlso CurJobItem.DateFilterWarningIssued = False AndAlso
               (CurJobItem.NumDateFilterRetries / cProgress.CurrentRelationStatistics.FilesScanned) > 0.1 Then
              CurJobItem.DateFilterWarningIssued = True
              cMELRADEX.MELRADEX_ErrClear()
              cSyncCommon.LogEvent(EventSeverity.Warning, _
                                 EventCategory.SchedTimeFiltersNotAffectingAll, String.Format(MELRADEX_Msg(4794), CurJobItem.Name) & MELRADEX_Msg(4795),
                                 ZeroDate, "", False, "", False, 0, 0, CurJobItem.Id, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.Warnings)
            End If
          End If

          ' Clearing the rule here keeps the Finally block from setting a parent action for a file
          ' that is only being retried.
          ActnRuleNum = 0

          cProgress.IncrementScanned(DirFound)
          Exit Function
        End If

        'Additional logging (7.0.13)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          If ActnRuleNum = 0 Then
            cMELRADEX.cMELRADEXLog.InsertMsg("No Rule applies to file. ", True, True)
          Else
            With CurJobItem.Rules(ActnRuleNum)
              cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Rule={0}, DifferMask={1}, iSrc={2}" & vbCrLf & "FileMasks={3}, Subfolders={4}", _
                                               .Method.ToString, DifferMask.ToString, iSrc, .FileMasks.AllFileMasks, .FileMasks.AllDirMasks), True, True)
            End With

            For idx = 1 To CurJobItem.Roots.Count
              cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Root={0}, FileAction={1}, DirAction={2}, Flags={3}", idx, Hist(idx).FileAction.ToString, Hist(idx).DirAction.ToString, Hist(idx).Flags.ToString), True, True)
            Next
          End If
        End If
        'Go ahead and release the lock we have on the other's filename if there is a rename
        If Len(ActionPath) > 0 AndAlso g_LockingController IsNot Nothing AndAlso ActnRuleNum <> 0 AndAlso SyncRunMode = SyncRunModes.ContinuousSync Then
          ' HasNonDeleteAction becomes True as soon as any root has an action other than the two
          ' deletes or a rename. The old-name lock is released only when every root's action is
          ' one of those three.
          For idx = 1 To CurJobItem.Roots.Count
            If Hist(idx).FileAction <> SyncActions.DeleteKeepFileAndAttributes AndAlso Hist(idx).FileAction <> SyncActions.DeleteOriginalFileAndAttributes AndAlso Hist(idx).FileAction <> SyncActions.RenameOriginalFileAndAttributes Then
              HasNonDeleteAction = True
              Exit For
            End If
          Next

          If Not HasNonDeleteAction Then
            If g_LockingController.IsFileLocked(CurJobItem.Id, CurJobItem.SubDir & ActnFileName) Then
              cMELRADEX.cMELRADEXLog.InsertMsg("Releasing lock on the old file name so rename can proceed. ", True, True)
              g_LockingController.LockRelease(JobSet(TriggerRequest.IdxRel, False).Id, CurJobItem.SubDir & TriggerRequest.PrimaryFileName, True)
            End If
          End If
        End If

        'If there are actions being taken (rules applies), this is not a one to many rule, and the file is locked...
        'Don't let this code be executed on the basis of a file having destination paths. If this is a one to many rule, we have
        '   to process it regardless since the destination paths change between events and we can't wait until the last one to do the rule
        '   which has no filter paths.
        If g_LockingController IsNot Nothing AndAlso ActnRuleNum <> 0 AndAlso SyncRunMode = SyncRunModes.ContinuousSync AndAlso _
          (CInt(CurJobItem.Rules(ActnRuleNum).Flags) And RuleFlags.HoldRuleApply) = 0 AndAlso g_LockingController.IsFileLocked(CurJobItem.Id, CurJobItem.SubDir & ActnFileName) Then
          'This code is here to resolve cases where a rule blocks actions to a destination because the file is locked. Any time any action is blocked
          '   because of locking, we create an event and queue it to try the action again later in case the file becomes unlocked and the rule
          '   can then take the action originally desired.
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg("Queuing event to database because file is locked.", True, True)
          End If
          Dim ReqLockBlock As FileTaskRequest = TriggerRequest.Clone(False, False, False)
          With ReqLockBlock
            ' A fixed far-future date is used instead of a short delay like the in-use retry.
            .WhenToProcess = #1/1/2100#
            .FileAction = FileTaskRequest.ActionRequests.NoActionRequested 'DO NOT COMMENT OUT OR DELETE!!!
            .ChangeEvent = MonitorChangeEvents.FileCreation
            .Subfolder = CurJobItem.SubDir
            .PrimaryFileName = ActnFileName
            .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
            .ParentRequestId = Guid.Empty
          End With
          'All done with the temporary request
          cSyncWatch.QueueRequestToDBQueue(ReqLockBlock, EventCategory.FileLockedRetry, False, ZeroDate, False)
          cSyncWatch.WriteQueueTableItems()
          ' As with the other requeues, clearing the rule skips SetParentAction in the Finally
          ' block.
          ActnRuleNum = 0

          cProgress.IncrementScanned(DirFound)
          Exit Function
        End If

      End If

      'Call the method that should do actions now -- We want to populate Globals.Hist() accurately and not calculate consequences
      'moving much from above down into this subroutine because of variable scopes.
      If SyncRunMode = SyncRunModes.UserTrialRun Then
        'Count actions and update the Hist() array
        SaveTrialRunActions(TriggerRequest)
      Else
        'InQueueAll = actions are ready to be written to database because rules applied so whether we write blank action file records
        ProcessAction = QueueActions(TriggerRequest, ActionPath, InQueueAll)
        Exit Function
      End If
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      ' A nonzero iSrc is treated as True, so a source root is known and its path goes into the
      ' event. Zero logs the event without a path.
      If iSrc Then
        cSyncCommon.LogEvent(EventSeverity.Err, EventCategory.ErrorReadingFileDir, MELRADEX_Msg(431), _
                         ZeroDate, CurJobItem.Roots(iSrc).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), False, CurJobItem.Roots(iSrc).ComServiceName, False, 0, _
                         0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(iSrc).PathNum, CurJobItem.CurrentNodeItem(True, True), _
                         "[" & CurJobItem.Roots(iSrc).ComService.DisplayName(False) & "]" & CurJobItem.Roots(iSrc).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), AlertFilter_FilterTypes.Errors)
      Else
        cSyncCommon.LogEvent(EventSeverity.Err, EventCategory.ErrorReadingFileDir, MELRADEX_Msg(431), _
                         ZeroDate, "", False, "", False, 0, 0, CurJobItem.Id, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.Errors)
      End If
      ' Every root except the source is marked change-logged with ProcessAbortedError.
      ' CountTrialRunActions ignores cChangeLogged, so these roots are not counted as actions.
      For idx = 1 To CurJobItem.Roots.Count
        If idx <> iSrc Then
          Hist(idx).FileAction = SyncActions.cChangeLogged
          Hist(idx).Flags = Hist(idx).Flags Or FileHistoryFlags.ProcessAbortedError
        End If
      Next
      Exit Function
    Finally
      ' NOTE -- Make sure you still set the parent action for the src root so the dest roots file won't get processed.
      '         don't need to do this for primary trial runs, continuous syncs - we don't do it for all items 
      If SyncRunMode <> SyncRunModes.UserPrimaryReconcile AndAlso
         ActnRuleNum <> 0 AndAlso
         DirFound = False Then SetParentAction()
      'Queue a rename event for a rename of a file so that we get the pathnum accurately *and have to always process when we do it that way.
      If Len(RenameNewPath) > 0 AndAlso InQueueAll = False Then
        Call GenerateRenameNewJrnl(RenameNewPath, TriggerRequest, TriggerRequest.IsFolder AndAlso ActnRuleNum = 0)
      End If

      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
  End Function

  ''' <summary>
  ''' Monitors whether action should be taken at this time, or whether it should be queued for later action. If an trial reconcile is being done,
  ''' this routine either records the action and returns (if the ExecTrialActions indicates that the event can be used to indicate an action),
  ''' or stores a freeform preview action (all operations for an event are logged as one preview action because standard preview actions are highly configurable).
  ''' </summary>
  Private Sub SaveTrialRunActions(ByVal TriggerRequest As FileTaskRequest)
    Dim RoutineId As Integer

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.SavePreviewActions", MELRADEXLogLevels.EnteringExitingSubroutine)

      'AS OF build 7.0.17.210 - code has been restructured to count the preview actions before we record whether we will insert
      '                         an action in the trial preview table or not. This is to deal with the problem of nothing showing
      '                         in the table even though many files make it through the version filters.
      'Count actions and update the Hist() array

      With Hist(1)
        ' Only root 1 is checked. The flags are tested in a fixed order: PlaceholderError, then
        ' ItemSkipped, then DestRequestedButDisabled, then an informational catch-all. Only the
        ' first match is logged.
        If .FileAction = SyncActions.cChangeLogged Then
          cMELRADEX.MELRADEX_ErrClear()
          If Not ((CInt(.Flags)) And FileHistoryFlags.PlaceholderError) = 0 Then
            cSyncCommon.LogEvent(EventSeverity.Err, EventCategory.FileInUseRetriesExhausted, MELRADEX_Msg(428), ZeroDate, _
                         CurJobItem.Roots(1).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), False, CurJobItem.Roots(1).ComServiceName, False, 0, _
                         0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(1).PathNum, CurJobItem.CurrentNodeItem(True, True), _
                         "[" & CurJobItem.Roots(1).ComService.DisplayName(False) & "]" & CurJobItem.Roots(1).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), AlertFilter_FilterTypes.FileInUse)
          ElseIf (CInt(.Flags) And FileHistoryFlags.ItemSkipped) Then
            cSyncCommon.LogEvent(EventSeverity.Err, EventCategory.FileInUseRetriesExhausted, MELRADEX_Msg(6162) & MELRADEX_Msg(6163), ZeroDate, _
                         CurJobItem.Roots(1).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), False, CurJobItem.Roots(1).ComServiceName, False, 0, _
                         0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(1).PathNum, CurJobItem.CurrentNodeItem(True, True), _
                         "[" & CurJobItem.Roots(1).ComService.DisplayName(False) & "]" & CurJobItem.Roots(1).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), AlertFilter_FilterTypes.FileInUse)
          ElseIf (CInt(.Flags) And FileHistoryFlags.DestRequestedButDisabled) Then
            cSyncCommon.LogEvent(EventSeverity.Err, EventCategory.UnknownError, MELRADEX_Msg(429), ZeroDate, _
                         CurJobItem.Roots(1).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), False, CurJobItem.Roots(1).ComServiceName, False, 0, _
                         0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(1).PathNum, CurJobItem.CurrentNodeItem(True, True), _
                         "[" & CurJobItem.Roots(1).ComService.DisplayName(False) & "]" & CurJobItem.Roots(1).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), AlertFilter_FilterTypes.Errors)
          Else
            cSyncCommon.LogEvent(EventSeverity.Info, EventCategory.UnknownError, MELRADEX_Msg(4796) & String.Format(MELRADEX_Msg(4797), .Flags.ToString), ZeroDate, _
                         CurJobItem.Roots(1).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), False, CurJobItem.Roots(1).ComServiceName, False, 0, _
                         0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(1).PathNum, CurJobItem.CurrentNodeItem(True, True), _
                         "[" & CurJobItem.Roots(1).ComService.DisplayName(False) & "]" & CurJobItem.Roots(1).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), AlertFilter_FilterTypes.None)
          End If
        ElseIf .FileAction = SyncActions.PlaceholderWithNoChange Then
          'AS OF build 7.0.18.217 - need to not log or count actions with errors or exceptions, if no action is requested on the other need to know
          If ActnRuleNum <> 0 Then
            cMELRADEX.MELRADEX_ErrClear()
            cSyncCommon.LogEvent(EventSeverity.Err, EventCategory.FileActionAborted, MELRADEX_Msg(430), ZeroDate, _
                             CurJobItem.Roots(1).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), False, CurJobItem.Roots(1).ComServiceName, False, 0, _
                             0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(1).PathNum, CurJobItem.CurrentNodeItem(True, True), _
                             "[" & CurJobItem.Roots(1).ComService.DisplayName(False) & "]" & CurJobItem.Roots(1).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None), AlertFilter_FilterTypes.Errors)
          End If
        End If
      End With

      Dim CountTrialRunQueue As Boolean
      ' Counting runs before the rule check, so the scanned count and action totals are updated
      ' even when no rule applies. The preview entry is written only when a rule applied and at
      ' least one root has a countable action.
      CountTrialRunQueue = CountTrialRunActions()

      If ActnRuleNum > 0 Then
        If CountTrialRunQueue Then
          cTrialRun.LogTrialRunAction(TriggerRequest)
        End If
      End If

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      ' The exception is rethrown after being attached, unlike ProcessAction, which logs and
      ' swallows it.
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
  End Sub

  'SCC - This routine checks the array Hist() to determine if the event should be counted as a trial run action. Conditions checked are:
  '       (a) Do not count actions on roots whose folder is not valid.
  '       (b) Do not count null actions (note that we should not have processed this event if all actions are null.
  '       (c) Do not count bypassed actions ( e.g. limiting the sync to options like sync new files or sync files modified since <date>
  Private Function CountTrialRunActions() As Boolean

    Dim SyncAction As SyncActions
    Dim idx As Integer

    CountTrialRunActions = False
    'NOTE: When we get an event that is a folder event, we have DirFound = True

    cProgress.IncrementScanned(DirFound)
    For idx = 1 To CurJobItem.Roots.Count
      With Hist(idx)
        ' Roots whose folder is invalid contribute no counts.
        If CurJobItem.Roots(idx).IsFolderValid Then
          If DirFound Then
            SyncAction = .DirAction
          Else
            SyncAction = .FileAction
          End If

          Select Case SyncAction
            'Mark as a trial run action if not a NoAction, DeleteProtect, NoChangeDeleteFile, DirectoryNotEmpty, or NeverActed action
            Case SyncActions.DeleteKeepFileAndAttributes, SyncActions.RenameOriginalFileAndAttributes, SyncActions.XferNoFeedback,
                 SyncActions.cChangeLogged, SyncActions.PlaceholderWithNoChange, SyncActions.cChangeNoChange
              'Ignore
            Case SyncActions.CollisionDelete, SyncActions.DeleteKeepFileOldENAttributes, SyncActions.ForceDirectoryDelete, SyncActions.eDeleteDest
              CountTrialRunActions = True
              cProgress.IncrementDeleted(DirFound, 1)
            Case SyncActions.XferReplaceOlderFile
              CountTrialRunActions = True
              cProgress.IncrementReplaced()
              ' The source root's file size is added once for each destination root with this
              ' action. For example, a 1 MB file replacing copies on two roots adds 2 MB.
              cProgress.IncrementStepBytesCopied(Hist(iSrc).FileSize)
            Case SyncActions.KeepBothFiles
              CountTrialRunActions = True
              cProgress.IncrementReplaced()
              cProgress.IncrementStepBytesCopied(Hist(iSrc).FileSize)

            ' Recreating a deleted folder is never counted.
            Case SyncActions.ForceCreateDeletedDir 'Don't count folder account stuff - variables not initialized correctly yet.
              'Ignore
            Case SyncActions.XferToDest, SyncActions.MoveToDest
              CountTrialRunActions = True
              ' For folders the added count is skipped, but bytes are still added from the source
              ' size.
              If Not DirFound Then cProgress.IncrementAdded(DirFound, 1)
              cProgress.IncrementStepBytesCopied(Hist(iSrc).FileSize)
            Case SyncActions.DeleteOriginalFileAndAttributes, SyncActions.eChgAttributes
              CountTrialRunActions = True
              cProgress.IncrementAltered(DirFound)
          End Select
        End If
      End With
    Next idx

  End Function

End Module
