' Keeps monitored root paths and the persistent work queue moving for the sync watcher.
' RetryFailedMonitors runs from the retry timer alarm and tries to restore invalid roots within a
' budget of about 20 seconds. When any root comes back, it restarts every relation, releases held
' Queue rows in the database and wakes the workers. QueueRequestToDBQueue is the producer: under
' m_NeedToWriteLock it stamps requests with a fresh QID and run time and appends them to
' m_NeedToWriteQueue. WriteQueueTableItems is the consumer: holding the LockTables mutex, it
' drains that queue into the in-memory Queue table, merges with existing rows, saves to the
' database and signals JrnlWorkQueued. RootPathWasDropped schedules the next reconnect through the
' same retry alarm.
Imports DorleTra
Imports System.IO
Imports SyncCommonLib.SyncCommon
Imports SyncLicenseLib.SyncLicense
Imports MELRADEXEnumLib.MELRADEXEnums
Imports SyncQMgrLib.TaskQueueManager
Imports ZendaTec.FileIO
Imports MELRADEXWPFLib.CustomMessages
Imports SyncUtilLib.SyncUtility
Imports DorleTra.MELRADEXCommon

Imports System.Threading
Imports MELRADEXEnumLib.MFTEnums
Imports SyncDBLib.DBTables
Imports MELRADEXDBLib4.MELRADEXAdoNet
Imports System.Data
Imports ZendaTec
Imports Microsoft.VisualBasic
Partial Friend Class SyncWatch
  Implements IDisposable

  'Attempt to connect to any failed monitor drives and shares
  'Called from within the timer_alarm object
  Private Function RetryFailedMonitors() As Boolean
    Dim bIsBeingWatched As Boolean
    Dim RootPath As RootPathItem
    Dim RoutineItem As Integer
    Dim cSourceJob As JobItem
    Dim RecoveredAPath As Boolean
    Dim NewRetryTime As DateTime

    'Save the current job to reset when returning
    cSourceJob = CurJobItem

    ' Returns True only when at least one root was restored during this call; the caller's
    ' CurJobItem is put back in Finally because the second pass overwrites it.
    RetryFailedMonitors = False
    Try
      ' Every push is matched by the RoutinePop in Finally, so the routine stack stays balanced
      ' even when an exception is swallowed below.
      RoutineItem = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.RetryFailedMonitors", EnumMsgSeverity.Internal)

      ' Time budget for this call. Once the clock passes it, a loop re-arms the retry alarm 8
      ' seconds out and stops, and the remaining roots wait for that alarm.
      NewRetryTime = DateTime.UtcNow.AddSeconds(20)
      ' Parks the shared retry alarm far in the future so the '>' checks below let the first
      ' candidate retry time through and then only earlier ones.
      m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) = #1/1/2099#

      Dim ThisTime As DateTime = DateTime.UtcNow
      ' First pass: only roots that are invalid, monitored and using the change journal; each one
      ' waits for its own NextPathRetryTime before a reconnect is tried.
      For I As Integer = 1 To JobSet.Count
        If DateTime.UtcNow > NewRetryTime Then
          AddAlarm(DateTime.UtcNow.AddSeconds(8), EnumTimerAlarms.AlarmMonitorRetry)
          Exit For
        End If
        'For each monitored path which is marked as invalid, 
        'retry accessing the server
        If JobSet.Item(I) IsNot Nothing Then
          For PathIdx As Integer = 1 To JobSet.Item(I).Roots.Count
            If DateTime.UtcNow > NewRetryTime Then
              ' This Exit leaves only the path loop; the budget check at the top of the job loop
              ' then stops the outer loop on its next turn.
              AddAlarm(DateTime.UtcNow.AddSeconds(8), EnumTimerAlarms.AlarmMonitorRetry)
              Exit For
            End If
            RootPath = JobSet.Item(I).Roots.Item(PathIdx)
            If Not RootPath.IsValid AndAlso RootPath.MonitorDir AndAlso
                RootPath.UseChangeJournal Then
              ' Not due yet, so the shared alarm is kept no later than this root's own retry time.
              If DateTime.UtcNow < RootPath.NextPathRetryTime Then
                'Have not reach the retry limit yet.  Make sure the timer alarm is set
                If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > RootPath.NextPathRetryTime Then
                  AddAlarm(RootPath.NextPathRetryTime, EnumTimerAlarms.AlarmMonitorRetry)
                End If
              Else
                'Try to reconnect
                If RootPath.RelItem.RestorePath(PathIdx) Then
                  RetryFailedMonitors = True
                  SetChangeJournalUse()

                  Dim TempSeverity As EventSeverity = EventSeverity.Info_Detail
                  ' A root already reported offline gets a detail-level recovery event; a recovery
                  ' that was never reported as offline is logged as a warning.
                  If Not RootPath.ReportedAsOffline Then TempSeverity = EventSeverity.Warning
                  cSyncCommon.LogEvent(TempSeverity,
                    EventCategory.System_Event_125, MELRADEX_Msg(625),
                    #1/1/1900#, RootPath.Path, True,
                    RootPath.ComServiceName, False,
                    0, 0, RootPath.RelItem.Id, False, True, -1, RootPath.PathNum, 0,
                    RootPath(False))
                  ' Cleared so that the next drop of this root is reported again.
                  RootPath.ReportedAsOffline = False

                  RecoveredAPath = True
                Else
                  'Set retry times.  Then set the global retry time if not already set, or
                  'if it's time is later than what's currently set.
                  RootPath.NextPathRetryTime = DateTime.UtcNow.AddSeconds(PathRetryWait)
                  If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > RootPath.NextPathRetryTime Then
                    AddAlarm(RootPath.NextPathRetryTime, EnumTimerAlarms.AlarmMonitorRetry)
                  End If
                End If
              End If
            End If
            RootPath = Nothing
          Next
        End If
      Next

      ' Second pass: invalid roots that are not monitored or don't use the change journal. These
      ' restore through the job's RestorePath, with CurJobItem pointed at the job only for that
      ' call, and they ignore NextPathRetryTime.
      For I As Integer = 1 To JobSet.Count
        If DateTime.UtcNow > NewRetryTime Then
          AddAlarm(DateTime.UtcNow.AddSeconds(8), EnumTimerAlarms.AlarmMonitorRetry)
          Exit For
        End If
        'For each monitored path which is marked as invalid, 
        'retry accessing the server
        If JobSet.Item(I) IsNot Nothing Then
          For PathIdx As Integer = 1 To JobSet.Item(I).Roots.Count
            If DateTime.UtcNow > NewRetryTime Then
              AddAlarm(DateTime.UtcNow.AddSeconds(8), EnumTimerAlarms.AlarmMonitorRetry)
              Exit For
            End If
            RootPath = JobSet.Item(I).Roots.Item(PathIdx)
            If Not RootPath.IsValid Then
              If Not RootPath.MonitorDir OrElse
                  Not RootPath.UseChangeJournal Then
                CurJobItem = JobSet.Item(I)
                bIsBeingWatched = CurJobItem.RestorePath(PathIdx)
                CurJobItem = Nothing
                If bIsBeingWatched Then
                  RetryFailedMonitors = True
                  RecoveredAPath = True
                  'Clear any prior error
                  cMELRADEX.MELRADEX_ErrClear()
                  Dim TempSeverity As EventSeverity = EventSeverity.Info_Detail
                  If Not RootPath.ReportedAsOffline Then TempSeverity = EventSeverity.Warning
                  cSyncCommon.LogEvent(TempSeverity,
                    EventCategory.System_Event_125, MELRADEX_Msg(625),
                    #1/1/1900#, RootPath.Path, True,
                    RootPath.ComServiceName, False,
                    0, 0, RootPath.RelItem.Id, False, True, -1, RootPath.PathNum, 0,
                    RootPath(False))
                  RootPath.ReportedAsOffline = False
                  'Now create a work item to detect any offline change in this relation.
                  If Not JobSet.Item(I).UseChangeJournal Then
                    ' With NeedClone and QueueOriginal both true, a clone of this whole-relation
                    ' subtree scan goes to the pending table writes, and the original is also
                    ' handed to the queue manager.
                    Dim NewJrnlWork As FileTaskRequest = CreateJrnlWorkItem(JobSet.Item(I), 1, "\", "*",
                      False, #1/2/2002#, DateTime.UtcNow, USN_ReasonCodes.USN_AutoScanAppRestart,
                      EventCategory.System_Event_125, New FRN With {.FRN1 = 0, .FRN2 = 0}, 0, Guid.NewGuid,
                      False, 0, FileTaskRequest.RequestFlags.SubtreeScan)
                    QueueRequestToDBQueue(NewJrnlWork, EventCategory.Events_34, True, #1/1/1900#, True)
                  End If
                Else
                  'Set the global retry time if not already set, or
                  'if it's time is later than what's currently set.
                  Dim PathRetryTime As DateTime = DateTime.UtcNow.AddSeconds(PathRetryWait)
                  ' No per-root retry time is stored on this branch; only the shared alarm is
                  ' moved earlier.
                  If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > PathRetryTime Then
                    AddAlarm(PathRetryTime, EnumTimerAlarms.AlarmMonitorRetry)
                  End If
                End If
              End If
            End If
            RootPath = Nothing
          Next
        End If
      Next

      Dim lstRestoredRelations As New List(Of Integer)

      ' Any single recovery restarts monitoring and releases held Queue rows for every loaded
      ' relation, not only for the relation whose root came back.
      If RecoveredAPath = True Then
        cQueueMgr.ClearEventFilter()

        'Search the job table for relation which need to restart change journal monitoring
        For I As Integer = 1 To JobSet.Count
          If JobSet.Item(I) IsNot Nothing Then
            'Complete the initial scan since the relation had an error condition earlier.
            NodeItem.ScanNodesForRecoveredRoot(JobSet.Item(I).Id)
            StartMonitoringRelation(I)
            lstRestoredRelations.Add(I)

            Try
              ' Uses the same mutex as WriteQueueTableItems. The in-memory Queue table is emptied
              ' so no stale rows are merged against after the SQL below changes run times in the
              ' database.
              cSyncCommon.LockTables.WaitOne()
              cSyncDBAccess.Tables.Queue.Clear()

              ' Rows held at the 1/1/2100 run time get back their recorded OrigQRunTime; the next
              ' statement moves any still-held rows to now. Example: a held row with OrigQRunTime
              ' 10:00 returns to 10:00, while one with a null OrigQRunTime becomes due
              ' immediately.
              Dim SqlCmd As String = String.Format("UPDATE Queue SET QRunTime=OrigQRunTime WHERE QRunTime={0} AND RelationId={1} and OrigQRunTime is not Null ",
                      cAdoNet.SQLDateTime(#1/1/2100#, False), JobSet.Item(I).Id)
              cAdoNet.ExecuteCmd(SqlCmd, CommandType.Text, 600, Nothing, Nothing, Nothing, False)
              'Update Queue table
              SqlCmd = String.Format("UPDATE Queue SET QRunTime={2} WHERE QRunTime={0} AND RelationId={1} ",
                cAdoNet.SQLDateTime(#1/1/2100#, False), JobSet.Item(I).Id, cAdoNet.SQLDateTime(DateTime.UtcNow, False))
              cAdoNet.ExecuteCmd(SqlCmd, CommandType.Text, 600, Nothing, Nothing, Nothing, False)
              ' A past low date makes the DBQueueLowDate <= now check in WriteQueueTableItems
              ' pass, so workers get signaled on its next run.
              DBQueueLowDate = (#1/2/2010#)
            Catch ex As Exception
              ' Rethrown to the outer handler, which reports it; Finally releases the mutex first.
              Throw
            Finally
              cSyncCommon.LockTables.ReleaseMutex()
            End Try
          End If
        Next
        'Start change journal watching for the recovered paths
        For Each idx As Integer In lstRestoredRelations
          cQueueMgr.PathRestored(idx)
          StartChangeJournals(idx)
        Next

        ' Tells the progress tracker to recount retries, because held rows were just released.
        cProgress.NeedRetryCounts = True

        'Recreate the change journal database table and start the
        'monitor threads
        If RecoveredAPath OrElse RetryFailedMonitors Then
          ' Makes the next journal work due now instead of waiting for the previously scheduled
          ' time.
          m_TimeForNextJrnlWork = DateTime.UtcNow
        End If
        SignalWorkIsReady()
      End If
    Catch ex As Exception
      AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
    Finally
      'Reset the source code file the the calling procedure
      CurJobItem = cSourceJob
      ' Runs on every exit, including after a reported exception, so the monitor alert reflects
      ' the state this pass left behind.
      SendMonitorAlert(True)
      cMELRADEX.MELRADEX_RoutinePop(RoutineItem)
    End Try

  End Function

  ''' <summary>
  ''' Stamps a request for the persistent Queue table and appends it to m_NeedToWriteQueue; nothing
  ''' reaches the database until WriteQueueTableItems drains that queue. With NeedClone, the
  ''' caller's object is changed only when QueueOriginal is set; without it, the caller's request
  ''' itself is stamped and queued. The 1/1/1900 default for NewWhenToProcess means keep the
  ''' request's own WhenToProcess.
  ''' </summary>
  Public Sub QueueRequestToDBQueue(ftRequest As FileTaskRequest,
      RetryReason As EventCategory, Optional NeedClone As Boolean = True,
      Optional NewWhenToProcess As DateTime = #1/1/1900#, Optional QueueOriginal As Boolean = False)

    Dim OtherSideFN As String = ""
    Dim RetryPathIndex As Integer
    Dim NewGuid As Guid
    Dim NewRequest As FileTaskRequest

    ' Rejected before any counter or queue is touched.
    If Len(ftRequest.PrimaryFileName) = 0 Then
      Throw New ApplicationException("Missing file name in request. ")
    End If

    NewGuid = Guid.NewGuid()
    If NewWhenToProcess = #1/1/1900# Then
      NewWhenToProcess = ftRequest.WhenToProcess
    End If

    With ftRequest
      ' A non-empty NewFileName on the trigger path makes a second entry get queued under that
      ' name further down.
      If .TriggerPathIdx >= 0 AndAlso .ActionPaths IsNot Nothing AndAlso
          .TriggerPathIdx <= UBound(.ActionPaths) Then
        OtherSideFN = .ActionPaths(.TriggerPathIdx).NewFileName
      End If
    End With
    RetryPathIndex = ftRequest.TriggerPathIdx
    ' For relations without a multi-way rule, the retry is pinned to the first action path whose
    ' ActionResult is 3 through 8; if none matches, the trigger index is kept.
    If Not JobSet.Item(ftRequest.IdxRel).HasMultiWayRule Then
      For j As Integer = 0 To ftRequest.ActionPaths.Count - 1
        Select Case ftRequest.ActionPaths(j).ActionResult
          Case 3, 4, 5, 6, 7, 8
            RetryPathIndex = CShort(ftRequest.ActionPaths(j).IdxPath)
            Exit For
        End Select
      Next
    End If

    If cMELRADEX.cMELRADEXLog.LogIsActive Then
      cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(("QueueRequestToDBQueue for SubPathAndFile={0} " & vbCrLf &
          "for local time={1}, NeedClone={2}, OldQid={3}, NewQid={4}" & vbCrLf &
          "QueueOriginal={5}, RetryReason={6}, NewName={7}, RetryPathIdx={8}"),
          ftRequest.Subfolder & ftRequest.PrimaryFileName,
          NewWhenToProcess.ToLocalTime, NeedClone,
          ftRequest.QID.ToString, NewGuid.ToString, QueueOriginal,
          RetryReason.ToString, OtherSideFN, RetryPathIndex), True, True)
    End If

    'Each scan thread calls this procedure, so lock before continuing
    SyncLock m_NeedToWriteLock
      ' Counted only while SyncStatus is 0.
      If cSyncCommon.SyncStatus = 0 Then JobSet.NumQueuedMustProcess += 1
      'Add a line to the database queue file for this request
      If NeedClone Then
        ' The stored copy gets a new QID, no parent request, and zeroed FRN and USN on every
        ' action path, so it carries no file identifiers from the original event.
        NewRequest = ftRequest.Clone(False, False, False)
        NewRequest.QID = NewGuid
        NewRequest.InQueueTable = True
        NewRequest.WhenToProcess = NewWhenToProcess
        NewRequest.RetryReason = RetryReason
        NewRequest.TriggerPathIdx = RetryPathIndex
        NewRequest.ParentRequestId = Guid.Empty
        For Each fic In NewRequest.ActionPaths
          fic.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
          fic.USN = 0
        Next
        If QueueOriginal = True Then
          ftRequest.QID = NewGuid
          ftRequest.InQueueTable = True
          ftRequest.WhenToProcess = NewWhenToProcess
          ftRequest.RetryReason = RetryReason
          ' Only when QueueOriginal is set does the original also go straight to the queue
          ' manager; a root-level folder scan it accepts marks the relation's root scan as
          ' pending.
          If cQueueMgr.QueueJrnlWork(ftRequest, False, False) Then
            If ftRequest.IsFolderScan AndAlso ftRequest.Subfolder = "\" Then
              JobSet.Item(ftRequest.IdxRel).RootScanPending = True
            End If
          Else
            cMELRADEX.cMELRADEXLog.InsertMsg("Duplicate journal request ignored. ", True, True)
          End If

        End If
        m_NeedToWriteQueue.Enqueue(NewRequest)
      Else
        ftRequest.QID = NewGuid
        ftRequest.InQueueTable = True
        ftRequest.WhenToProcess = NewWhenToProcess
        ftRequest.RetryReason = RetryReason
        ftRequest.TriggerPathIdx = RetryPathIndex
        m_NeedToWriteQueue.Enqueue(ftRequest)
      End If

      'If a copy to is specified, write to the other side
      If Len(OtherSideFN) > 0 Then
        ' When NeedClone is false, ftRequest was already stamped above, but this copy still gets
        ' its own QID and takes its folder and name from OtherSideFN.
        NewRequest = ftRequest.Clone(False, False, False)
        NewRequest.QID = Guid.NewGuid
        NewRequest.InQueueTable = True
        NewRequest.WhenToProcess = NewWhenToProcess
        NewRequest.RetryReason = RetryReason
        NewRequest.Subfolder = cMELRADEX.MELRADEX_GetDirFromPath(OtherSideFN, True)
        NewRequest.PrimaryFileName = cMELRADEX.MELRADEX_GetFileFromPath(OtherSideFN)
        For Each fic In NewRequest.ActionPaths
          fic.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
          fic.USN = 0
        Next
        m_NeedToWriteQueue.Enqueue(NewRequest)
      End If
    End SyncLock

  End Sub

  ''' <summary>
  ''' Drains m_NeedToWriteQueue into cSyncDBAccess.Tables.Queue while holding the LockTables mutex
  ''' for the whole run, then saves to the database in one DataAdapterUpdate. Items are dequeued one
  ''' at a time under m_NeedToWriteLock, so producers can keep enqueuing while rows are built.
  ''' </summary>
  Public Sub WriteQueueTableItems()

    Dim RoutineItem As Integer
    Dim NextRec As FileTaskRequest
    Dim AddedToMemoryTable As Boolean
    Dim ModName As String
    Dim OnlyRequeueWork As Boolean

    Try
      RoutineItem = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.WriteQueueTableItems", EnumMsgSeverity.Internal)

      ' Released in Finally, after RoutinePop, on every exit.
      cSyncCommon.LockTables.WaitOne()

      OnlyRequeueWork = False
      NextRec = Nothing

      Do
        NextRec = Nothing
        SyncLock m_NeedToWriteLock
          If m_NeedToWriteQueue.Count > 0 Then
            NextRec = m_NeedToWriteQueue.Dequeue
          End If
        End SyncLock
        If NextRec Is Nothing Then Exit Do
        ModName = NextRec.Subfolder & NextRec.PrimaryFileName
        ' The path is stored across four columns. When it exceeds their combined length, it is cut
        ' back to its deepest folder that fits, '*' is appended, and the item becomes a subtree
        ' scan unless it already has a scan type. Example: with a combined length of 100 and a
        ' 130-character path, the last '\' within the first 99 characters is kept and '*' added,
        ' so the result is at most 100 characters.
        If Len(ModName) > (cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength + cSyncDBAccess.Tables.Queue.QItemSubPath2Column.MaxLength + cSyncDBAccess.Tables.Queue.QItemSubPath3Column.MaxLength + cSyncDBAccess.Tables.Queue.QItemSubPath4Column.MaxLength) Then
          cMELRADEX.cMELRADEXLog.InsertMsg("Event Sub-path is too long and triggering a re-scan. ", True, True)
          Dim TrimPos As Integer = InStrRev(Left(ModName, cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength + cSyncDBAccess.Tables.Queue.QItemSubPath2Column.MaxLength + cSyncDBAccess.Tables.Queue.QItemSubPath3Column.MaxLength + cSyncDBAccess.Tables.Queue.QItemSubPath4Column.MaxLength - 1), "\")
          If TrimPos = 0 Then
            ModName = "\*"
          Else
            ModName = Left(ModName, TrimPos) & "*"
          End If

          If (NextRec.Flags And FileTaskRequest.RequestFlags.JrnlScanTypes) = 0 Then NextRec.Flags = NextRec.Flags Or FileTaskRequest.RequestFlags.SpecialSubtreeScan
        End If
        ' Loads matching rows from the database into the in-memory table first, so the merge loop
        ' below can find them.
        If m_UncachedDBQueueEntries Then
          'Load this file's records from the Queue table in order to add to a
          'wait pending entry if the file name is in the table.
          Dim NumRowsRet As Integer
          Dim strSQL As String

          ' Short paths match on the first column alone; longer ones compare against the
          ' concatenation of all four columns. Named parameters apply to SQL Server; other
          ' providers use positional '?' markers with the same value order.
          If Len(ModName) <= cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength Then
            'See if there is already an entry for this path (in any of the Q path columns) for this relation id in the Queue table
            If cAdoNet.IsSqlServer Then
              strSQL = "Select * FROM Queue WHERE RelationId=@RelationId AND QItemSubPath = @Path"
            Else
              strSQL = "Select * FROM Queue WHERE RelationId=? AND QItemSubPath = ?"
            End If
          Else
            'See if there is already an entry for this path (in all Q path columns) for this relation id in the Queue table
            If cAdoNet.IsSqlServer Then
              strSQL = "Select * FROM Queue WHERE RelationId=@RelationId AND (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) = @Path"
            Else
              strSQL = "Select * FROM Queue WHERE RelationId=? AND (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) = ?"
            End If
          End If
          Dim ParamNames() As String = {"@RelationId", "@Path"}
          cAdoNet.FillDataTable(strSQL, Nothing, CommandType.Text,
            600, New Object() {JobSet(NextRec.IdxRel).Id, ModName},
            ParamNames, True, cSyncDBAccess.Tables.Queue, NumRowsRet, Nothing, Nothing, False)

        End If
        Dim NewGUID As String = NextRec.QID.ToString

        'See if the item we want to write is already written but not
        'yet processed.  If so, assume that the time is for the earliest
        'and ignore the change
        AddedToMemoryTable = False
        ' A row for the same relation and path (case-insensitive) whose QID the queue manager
        ' isn't using absorbs the request instead of getting a second row.
        For Each QueueItem As QueueRow In cSyncDBAccess.Tables.Queue.Rows
          With QueueItem
            If .RelationId = JobSet.Item(NextRec.IdxRel).Id AndAlso
                String.Concat(.QItemSubPath, .QItemSubPath2, .QItemSubPath3,
                  .QItemSubPath4).Equals(ModName, StringComparison.InvariantCultureIgnoreCase) AndAlso
                Not cQueueMgr.QIDInUse(New Guid(.QID)) Then
              AddedToMemoryTable = True
              'The queue is not in use, so don't delay the time.
              cMELRADEX.cMELRADEXLog.InsertMsg(
                  String.Format("Updating existing entry in memory for QID={0}.",
                  .QID.ToString), True, True)
              ' The row is rewritten only when the request runs later or is a folder scan.
              ' Example: row due 10:00 and request at 10:05 moves the row to 10:05; a non-scan
              ' request at 9:55 leaves 10:00, and only the partial-copy flag below can change.
              If NextRec.WhenToProcess > .QRunTime OrElse
                  NextRec.IsFolderScan Then
                OnlyRequeueWork = True
                .QRunTime = NextRec.WhenToProcess
                If .QRunTime < DBQueueLowDate Then DBQueueLowDate = .QRunTime
                ' With InQueueTable set, the request's retry counts replace the row's counts;
                ' otherwise they are added to them.
                If NextRec.InQueueTable Then
                  .FileRetries = NextRec.FileRetriesAttempted
                  .OpenRetries = NextRec.OpenRetriesAttempted
                Else
                  .FileRetries += NextRec.FileRetriesAttempted
                  .OpenRetries += NextRec.OpenRetriesAttempted
                End If
                If NextRec.RetryReason <> EventCategory.None Then .EventType = CShort(NextRec.RetryReason)
                If NextRec.TriggerPathIdx >= 0 AndAlso NextRec.ActionPaths IsNot Nothing AndAlso
                    NextRec.TriggerPathIdx <= UBound(NextRec.ActionPaths) Then
                  .RootIdx = CShort(NextRec.ActionPaths(NextRec.TriggerPathIdx).RootIndex)
                End If
                ' Lock retries are saved right away for a merged row too, matching the new-row
                ' case below.
                If NextRec.RetryReason = EventCategory.CopyLockedDB_10 Then SaveLockRetryRecord(QueueItem)
              End If
              If ((NextRec.Flags And FileTaskRequest.RequestFlags.PartialFileCopy) <> 0) Then .Flags = .Flags Or CInt(queue_flags.is_partial_copy)
              If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(cAdoNet.DisplayRow(cSyncDBAccess.Tables.Queue, QueueItem), True, True)
              End If
              Exit For
            End If
          End With
        Next
        If Not AddedToMemoryTable Then
          Dim newRow As QueueRow = Nothing
          newRow = cSyncDBAccess.Tables.Queue.NewQueueRow()
          With newRow
            ' Only the DelEmptySubs and scan-type bits of the request flags are persisted.
            .Flags = CInt(NextRec.Flags And (FileTaskRequest.RequestFlags.DelEmptySubs Or
              FileTaskRequest.RequestFlags.JrnlScanTypes))
            .QID = NewGUID
            .EventType = CShort(NextRec.RetryReason)
            If .EventType = 0 AndAlso CBool(NextRec.Flags And FileTaskRequest.RequestFlags.JrnlScanTypes) Then .EventType = 132
            'Set searchable portion.
            .QItemSubPath = Left(ModName, cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength)
            .QItemSubPath2 = Mid(ModName, cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength + 1, cSyncDBAccess.Tables.Queue.QItemSubPath2Column.MaxLength)
            .QItemSubPath3 = Mid(ModName, cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength + cSyncDBAccess.Tables.Queue.QItemSubPath2Column.MaxLength + 1, cSyncDBAccess.Tables.Queue.QItemSubPath3Column.MaxLength)
            .QItemSubPath4 = Mid(ModName, cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength + cSyncDBAccess.Tables.Queue.QItemSubPath2Column.MaxLength + cSyncDBAccess.Tables.Queue.QItemSubPath3Column.MaxLength + 1, cSyncDBAccess.Tables.Queue.QItemSubPath4Column.MaxLength)
            .RelationId = JobSet.Item(NextRec.IdxRel).Id
            'Strategy to prevent invalid date from crashing sync
            If NextRec.WhenToProcess < #1/1/1900# Then
              cMELRADEX.cMELRADEXLog.InsertMsg("Invalid WhenToProcess date corrected. " & vbCrLf & NextRec.ToString, True, True)
              .QRunTime = #1/1/1900#
            Else
              .QRunTime = NextRec.WhenToProcess
            End If
            ' OrigQRunTime is what RetryFailedMonitors restores for held rows, so run times at or
            ' after 2100 and parent-scan retries record the current time instead.
            .OrigQRunTime = .QRunTime
            If .OrigQRunTime >= #1/1/2100# OrElse NextRec.RetryReason = EventCategory.ParentScan_19 Then
              .OrigQRunTime = DateTime.UtcNow
            End If

            .FileRetries = NextRec.FileRetriesAttempted
            .OpenRetries = NextRec.OpenRetriesAttempted
            If NextRec.TriggerPathIdx >= 0 AndAlso NextRec.ActionPaths IsNot Nothing AndAlso
                NextRec.TriggerPathIdx <= UBound(NextRec.ActionPaths) Then
              .RootIdx = CShort(NextRec.ActionPaths(NextRec.TriggerPathIdx).RootIndex)
            End If

            ' DBQueueLowDate tracks the earliest run time written, which drives the signaling
            ' check in Finally.
            If .QRunTime < DBQueueLowDate Then
              DBQueueLowDate = .QRunTime
            End If
            ' A NewQueueRow result is still detached here, so every new row whose path doesn't end
            ' in '*' or '.' updates the retry count.
            If Not ModName.EndsWith("*") AndAlso Not ModName.EndsWith(".") Then
              If newRow.RowState = DataRowState.Detached Then cProgress.RetryCountChanged()
            End If
          End With
          If newRow.RowState = DataRowState.Detached Then
            cSyncDBAccess.Tables.Queue.AddQueueRow(newRow)
          End If
          'Write lock retry record immediately to avoid losing
          'retry information by watchdog timer
          If NextRec.RetryReason = EventCategory.CopyLockedDB_10 Then
            'Before calling SaveLockRetryRecord, normally used to immeidately
            'update DB for retries, the data row must exist in the database
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
            SaveLockRetryRecord(newRow)
          End If

          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg("Adding Queue record: " & cAdoNet.DisplayRow(cSyncDBAccess.Tables.Queue, newRow), True, True)
          End If

          OnlyRequeueWork = True
        End If
      Loop
      ' Set whenever a row was added or a merged row was rewritten; a flag-only merge doesn't set
      ' it.
      If OnlyRequeueWork Then
        'Always write changes to the DB.
        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
      End If

    Catch ex As Exception
      ' Rethrown after attaching; Finally still runs the signal check and releases the mutex.
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      'In all cases, see if message threads should be signaled
      If DBQueueLowDate <= DateTime.UtcNow Then
        Dim AtLeastOneValidRelation As Boolean

        'Find a relation with more than one valid path or which should never be deleted and ready signal the queue event regardless
        'of the number of tasks currently queued (pending deletion)
        For I As Integer = 1 To JobSet.Count
          If JobSet.Item(I) IsNot Nothing Then
            ' A relation qualifies with more than one valid root path, or when
            ' NotEnoughPaths(True) is False.
            If JobSet.Item(I).Roots.NumValidPaths > 1 OrElse
                Not JobSet.Item(I).NotEnoughPaths(True) Then
              AtLeastOneValidRelation = True
              Exit For
            End If
          End If
        Next
        ' Signals only when the queue manager holds no requests, and then only if some relation
        ' qualifies or the sync object isn't Standard.
        If cQueueMgr.RequestQueueCount = 0 Then
          If AtLeastOneValidRelation OrElse SyncObjType <> MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.Standard Then
            cQueueMgr.JrnlWorkQueued.Set()
          End If
        End If
      End If

      cMELRADEX.MELRADEX_RoutinePop(RoutineItem)
      cSyncCommon.LockTables.ReleaseMutex()

    End Try

  End Sub

  ''' <summary>
  ''' Sets when a dropped root is next retried. A root that connected before, is not FTP or UNC, and
  ''' whose com service is disconnected is parked at the maximum date, so the first pass of
  ''' RetryFailedMonitors, which waits for NextPathRetryTime, never retries it. Every other root is
  ''' retried PathRetryWait seconds from now.
  ''' </summary>
  Public Sub RootPathWasDropped(RootPath As RootPathItem)
    Dim RoutineItem As Integer

    RoutineItem = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.RootPathWasDropped", EnumMsgSeverity.Internal)

    With RootPath
      If .HadValidConnection AndAlso Not .IsFtp AndAlso
          Not .RootPathInfo.IsUNC AndAlso
          Not .ComService.FileIOConnected Then
        .NextPathRetryTime = #12/31/9999#
      Else
        .NextPathRetryTime = DateTime.UtcNow.AddSeconds(PathRetryWait)
        If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > .NextPathRetryTime Then
          'Wake up the watcher when the first reconnet is scheduled.
          AddAlarm(.NextPathRetryTime, EnumTimerAlarms.AlarmMonitorRetry)
        End If
      End If
    End With
    cMELRADEX.MELRADEX_RoutinePop(RoutineItem)

  End Sub

End Class
