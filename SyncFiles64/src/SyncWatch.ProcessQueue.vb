Imports System.Collections.Concurrent
Imports System.Data.SqlTypes
Imports System.Diagnostics.Eventing.Reader
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.Remoting.Messaging
Imports System.Security.Permissions
Imports System.Threading.Thread
Imports System.Timers
Imports Microsoft.VisualBasic.ControlChars
Imports MELRADEXWPFLib
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXExtensions
Imports SyncCommonLib.SyncCommon
Imports MELRADEXLicenseLib4.MELRADEXLicense
Imports QuaroTo
Imports MELRADEXDBLib4.MELRADEXAdoNet
Imports MELRADEXDBLib4.MELRADEXDBCommon
Imports MELRADEXDBLib4.MELRADEXDBCommon.DBConnectionItem
Imports FenraLia.MELRADEXSqlAccess
Imports SyncDBLib
Imports SyncDBLib.DBTables
Imports SyncDBLib.DBTables.JobsRelationsRow
Imports SyncDBLib.SyncDBAccess
Imports MELRADEXComServiceSetLib
Imports ValriRiaLib
Imports ZendaTec.FileTaskRequest
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.MFTEnums
Imports ZendaTec

Partial Friend Class SyncWatch
   Implements IDisposable


#Region "  Class Level Declares "

#End Region

#Region "   Watching Folder Events  "

   ''' <summary>
   ''' Runs one queued request from start to finish. Any exception cancels the job with
   ''' SyncStoppingError instead of reaching the caller. The Finally block checkpoints the request,
   ''' trims its queue-table row and releases the work item.
   ''' </summary>
   Private Sub ProcessQueue(ftRequest As FileTaskRequest)
      Dim ProcessId As Integer

      Try
         ProcessId = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.ProcessQueue", -2)

         ' These are cleared for every request, so a return decision made for an earlier request
         ' is not reused. They are read after the work step.
         ReturnToQueue = False
         ReturnToQueueReason = ""
         ReturnToQueueRetryReason = 0

         'Sync had stopped running even though Schedules flag showed running
         If cSyncCommon.SyncStatus >= SyncStsTypes.SyncStoppingJob Then
            ' Exiting here still runs the Finally block, which releases monitor and timer
            ' requests.
            Exit Sub
         End If
         ' WaitForCompletion is kept, so a request that arrives after draining has started does
         ' not switch the job back to running.
         If cSyncCommon.SyncStatus <> SyncStsTypes.SyncStoppingWaitForCompletion Then
            cSyncCommon.SyncStatus = SyncStsTypes.SyncRunning
         End If
         RetryJournalLockRequest = False

         ' For custom-called schedules, the CustomCalled flag is cleared in memory and in the
         ' Schedules row only once every job has all its roots valid.
         If g_LockingController IsNot Nothing AndAlso JobSet.SchedFlags.HasFlag(SchedulesFlags.CustomCalled) Then
            'IF Something was Custom Called
            'check if all paths initial scan have been done
            Dim AllPathsHaveBeenScanned = True
            With JobSet
               ' JobSet and Roots are indexed from 1.
               For Idx As Integer = 1 To .Count
                  With .Item(Idx, False)
                     If .Roots.Count <> .Roots.NumValidPaths Then AllPathsHaveBeenScanned = False : Exit For
                  End With
               Next

               If AllPathsHaveBeenScanned Then
                  'All paths have been scanned so unset lockingcontroller
                  Try
                     cSyncCommon.LockTables.WaitOne()
                     ' The Schedules table is refilled under the lock, so the flag change is
                     ' applied to the current row before it is written back.
                     cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)
                     Dim SchedRow = cSyncDBAccess.Tables.Schedules.FindByScheduleId(cSyncCommon.ScheduleId)
                     ' A missing schedule row raises an error. The outer Catch then cancels the
                     ' job, and the mutex is still released.
                     If SchedRow Is Nothing Then
                        Throw New ApplicationException(String.Format(MELRADEX_Msg(574), cSyncCommon.ScheduleId))
                     End If
                     ' Only the CustomCalled bit is removed. All other schedule flags stay as they
                     ' were.
                     JobSet.SchedFlags = JobSet.SchedFlags And Not SchedulesFlags.CustomCalled
                     SchedRow.Flags = SchedRow.Flags And Not SchedulesFlags.CustomCalled
                     cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
                  Catch ex As Exception
                     Throw
                  Finally
                     cSyncCommon.LockTables.ReleaseMutex()
                  End Try

               End If
            End With

         End If

         With ftRequest
            Dim JobItem As JobItem = JobSet.Item(.IdxRel, False)
            ' A folder change that is not a scan, with a change-time event or a modified event
            ' with no new file name, is downgraded instead of starting a directory tree sync.
            If .IsFolder AndAlso Not .IsFolderScan AndAlso (.ChangeEvent = MonitorChangeEvents.FileChangeTime OrElse (.ChangeEvent = MonitorChangeEvents.FileModified AndAlso Len(.ActionPaths(.TriggerPathIdx).NewFileName) = 0)) Then
               'If the SplitWOCreate queue item has no new file name and the change event is just a file modified event then
               ' change the event type to ChangeTimeChanged. We cannot do a costly DirTree sync.
               If .ChangeEvent = MonitorChangeEvents.FileModified Then
                  .ChangeEvent = MonitorChangeEvents.ChangeTimeChanged

               Else
                  ' A change-time event on a folder becomes a delete. A separate delayed clean of
                  ' the folder's contents is queued as well.
                  .ChangeEvent = MonitorChangeEvents.FileDeleted
                  'I have that ChangeTimeChanged for folder will generate deletes and creates
                  'I also need to check if these are for the parent folder.
                  With .Clone(False, False, False)
                     ' The clone targets the folder's contents. Example: Subfolder "\A\" with
                     ' PrimaryFileName "B" becomes Subfolder "\A\B\" with PrimaryFileName "*".
                     .Subfolder = .Subfolder & .PrimaryFileName & "\"
                     With .Self()
                        .PrimaryFileName = "*"
                        .IsFolder = True
                        .ChangeEvent = MonitorChangeEvents.FileDeleted
                        .MonReason = USN_ReasonCodes.BasicInfoChange
                        ' The subfolder is upper-cased, so paths that differ only in case map to
                        ' one node id, e.g. "3|\A\B\".
                        .NodeItemId = .IdxRel & "|" & .Subfolder.ToUpperInvariant
                        ' Only the scan-type bits are replaced with SubFldClean. All other request
                        ' flags are kept.
                        .Flags = (.Flags And Not RequestFlags.ScanTypeFlags) Or RequestFlags.SubFldClean
                        .WhenToProcess = DateTime.UtcNow.AddSeconds(5)
                        .ParentRequestId = Guid.Empty
                     End With
                     For Each AP In .ActionPaths
                        With AP
                           ' FRN and USN are cleared so the clean request is not tied to the
                           ' journal record of the original change.
                           .FRN = New FRN
                           .USN = 0
                        End With
                     Next
                     QueueRequestToDBQueue(.Self, EventCategory.CategoryFldClean, True, #1/1/1900#, True)
                  End With
               End If
            End If

            ' With fewer than two paths ready there is nothing to sync against, so no work is
            ' done.
            If JobItem.Roots.NumValidPaths <= 1 AndAlso JobItem.NotEnoughPaths(True) Then
               'This is a problem.  We are dealing with the first folder in the setup because we should have at least two paths that are ready to sync
               'before this point
               cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring queue event because there are not enough paths for a productive scan. ", True, True)
               If CurJobItem.IsSQLProtectionJob Then
                  'For SQL Protection, there is no need to retry this event
                  'Wait for the next SQLScan
                  'InQueueTable may have been flagged as false, after some attempts, so CurrentRequest may be false
                  ftRequest.ex = New MELRADEXException(MELRADEX_Msg(6714), New Exception)
                  CurJobItem.SQLTaskCompleted(ftRequest)
               Else
                  ' A request already in the queue table, or one that carries a USN, is not queued
                  ' again here.
                  If Not .InQueueTable AndAlso .ActionPaths(.TriggerPathIdx).USN = 0 Then
                     QueueRequestToDBQueue(ftRequest, EventCategory.CategoryCustomScanRetryWaitingForTargets, True, #1/1/1900#, False)
                  End If
               End If
               Exit Sub
            End If

            Dim Service As ComServiceItem = Nothing
            Dim ComputerName As String = ""
            ' ComputerName stays empty when no service matches the trigger path's server.
            If .TriggerPathIdx >= 0 Then
               Service = ServiceSet.FindServiceByComputerName(.ActionPaths(.TriggerPathIdx).ComServerName)
               ComputerName = If(Service Is Nothing, "", Service.DisplayName(False))
            End If

            ' The scan type comes from the name. A trailing "*" with Subfolder "\" is a full scan,
            ' a trailing "*" anywhere else is a subfolder scan, and "." is a single-folder scan.
            ' Any other name logs no start event here.
            If Microsoft.VisualBasic.Right(.PrimaryFileName, 1) = "*" Then
               If .Subfolder = "\" Then
                  ' The start time and file count are reset so the stats cover only this scan.
                  JobItem.FullScanStartTime = DateTime.UtcNow 'Need this to help us get a good handle on how many files were scanned
                  JobItem.FullScanNumFiles = 0
                  JobItem.NumFullScans += 1
                  JobSet.NumFullScans += 1
                  'This is a Full Scan
                  PurgeQueueForFolderAndSubfolderScan(ftRequest)
                  ' USNs are saved for the full scan only when every root is valid and the change
                  ' journal is in use.
                  If JobItem.Roots.NumValidPaths = JobItem.Roots.Count AndAlso JobItem.UseChangeJournal Then
                     'SaveUSNForFullScan() can break if a drive is offline for a long time.  Therefore, we are only going to do this Extensive function if all roots are good.
                     For IdxRoot = 1 To JobItem.Roots.Count
                        If JobItem.Roots(IdxRoot).IsValid AndAlso JobItem.Roots(IdxRoot).Volume IsNot Nothing Then JobItem.Roots(IdxRoot).Volume.SaveUSNForFullScan(ftRequest.IdxRel)
                     Next
                     ' Journals are checkpointed after all the USNs have been saved.
                     CheckpointChangeJournals(False)
                  End If
                  cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.BaselineCurReqItemFSStart, MELRADEX_Msg(2407) & DisplayScanReason(.Flags), #1/1/1900#,
                              .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, True, ComputerName, False, 0L, 0.0, -1, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.None)
               Else
                  PurgeQueueForFolderAndSubfolderScan(ftRequest)
                  JobItem.NumSubfolderScans += 1
                  JobSet.NumSubfolderScans += 1
                  cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.BaselineCurReqItemFSStart, MELRADEX_Msg(2407) & DisplayScanReason(.Flags), #1/1/1900#,
                                   .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, False, ComputerName, False, 0L, 0.0, -1, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.None)
               End If
            ElseIf .PrimaryFileName = "." Then
               PurgeQueueForSingleFolder(ftRequest)
               JobItem.NumFolderScans += 1
               JobSet.NumFolderScans += 1
               cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.BaselineCurReqItemFolderStart, MELRADEX_Msg(3535) & DisplayScanReason(.Flags), #1/1/1900#,
                     .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, False, ComputerName, False, 0L, 0.0, -1, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.None)
            End If

            'An Alert on scan start and another on scan done
            SendMonitorAlert(False)

            SyncFiles.ProcessJournalWorkItem(ftRequest) '<--  D O  T H E  W O R K ---------

            'It is possible that as we are processing an Event from the list, a Path is LOST on a Relationship
            'The item is no longer in the queue.  So the Sub Routine ProcessJournalWorkItem set the g_PathLostOnCurrentJournalItem Boolean
            'to true, indicating that a Path was removed so we can exit the Loop here.... Not go into the GetNext Loop that
            ' retrieves any remaining Events.
            If g_PathLostOnCurrentJournalItem AndAlso ftRequest.InQueueTable Then
               'Lost Path but following code replaced the true with false and the Request was deleted from work
               ' only if this is in the list then return it
               ReturnToQueue = True
               ReturnToQueueReason = MELRADEX_Msg(6715)
               ReturnToQueueRetryReason = EventCategory.DirtreeSyncLib_DitorHeavy
            End If

            ' A request is also put back when the job is stopping, so unfinished work stays
            ' queued.
            If ReturnToQueue OrElse cSyncCommon.SyncStatus >= SyncStsTypes.SyncStoppingJob Then
               'Generate an alert
               If .IsFolderScan Then
                  cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.BaselineCurReqItemFSStart, MELRADEX_Msg(5673) & ReturnToQueueReason, #1/1/1900#,
                                   .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, True, ComputerName, False, 0L, 0.0, -1, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.None)
               Else
                  cMELRADEX.cMELRADEXLog.InsertMsg("ReturnToQueue=True. " & ReturnToQueueReason, True, True)
               End If

               'Incident 5680 - need a delayed start start to prevent looping
               Dim RetryTime As Date = ftRequest.WhenToProcess
               ' A retry time already in the past is moved one minute ahead, so the request cannot
               ' be retried at once in a loop.
               If RetryTime < DateTime.UtcNow Then RetryTime = DateTime.UtcNow.AddMinutes(1) 'See QueueManager.vb

               ' #1/1/2100# parks the row. It stays in the queue table but is not handed back to
               ' the in-memory queue until every root of the job is valid again.
               If JobSet.Item(.IdxRel, False).Roots.NumValidPaths <> JobSet.Item(.IdxRel, False).Roots.Count Then
                  'all paths must be checked and available before work can be processed
                  'if not then make sure that it remains in the queue.
                  RetryTime = #1/1/2100#
               End If

               QueueRequestToDBQueue(ftRequest, ReturnToQueueRetryReason, True, RetryTime, False)
               WriteQueueTableItems()

               ' Only requests with a real retry time go back into the in-memory queue. Setting
               ' ftRequest to Nothing makes the Finally block skip the checkpoint, the queue-row
               ' cleanup, the scan counters and ReleaseJrnlWorkItem for this request.
               If RetryTime <> #1/1/2100# Then
                  cQueueMgr.ReQueueJrnlWork(ftRequest, RetryTime)
                  'Not doing anything on retry should not be counted as taking another run an extra count
                  ftRequest = Nothing
               End If

               Exit Sub
            End If

            If cSyncCommon.SyncStatus <= SyncStsTypes.SyncStoppingWaitForCompletion Then
               If Microsoft.VisualBasic.Right(.PrimaryFileName, 1) = "*" Then
                  ' The sixth argument matches the start event: it is True only for a full scan of
                  ' the root.
                  cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.BaselineCurReqItemFSStart, MELRADEX_Msg(4371), #1/1/1900#,
                         .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, .Subfolder = "\",
                         ComputerName, False, 0L, 0.0, -1, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.None)
               ElseIf .PrimaryFileName = "." Then
                  cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.BaselineCurReqItemFolderStart, MELRADEX_Msg(4372), #1/1/1900#,
                         .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, False, ComputerName, False, 0L, 0.0, -1, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.None)
               End If
            End If

            ' Follow-up work runs only after a folder scan that was not put back, while the job is
            ' still running.
            If .IsFolderScan AndAlso Not ReturnToQueue AndAlso cSyncCommon.SyncStatus <= SyncStsTypes.SyncRunning Then
               ' ReturnToQueue is false.  It may have been true if there was a Lost Event on this queue.
               ' or if the request needed to be returned to the queue for some other reason.
               Dim Ok As Boolean
               If .PrimaryFileName = "*" AndAlso .Subfolder = "\" Then
                  Dim AllPathsExist As Boolean
                  If JobItem.Roots.NumValidPaths = JobItem.Roots.Count Then
                     'at this point we know that the number of valid paths = number of paths
                     'clear first use for JobItem and any first use root
                     If JobItem.FirstUse OrElse JobItem.Flags.HasFlag(RelationFlags.FirstUse) Then
                        AllPathsExist = True
                     Else
                        For IdxRoot = 1 To JobItem.Roots.Count
                           If JobItem.Roots(IdxRoot).PathFirstUse Then
                              AllPathsExist = True
                              Exit For
                           End If
                        Next
                     End If
                     If AllPathsExist Then
                        JobItem.ClearFirstUse()
                        AllPathsExist = False
                     End If
                  End If

                  'JobItem.SaveFullScanStats This section reports on Files, Folders, entire contents of the Relationship
                  If JobItem.Roots.NumValidPaths = JobItem.Roots.Count Then
                     ' Stats are saved only when every root is valid. Otherwise Ok stays False.
                     Ok = JobItem.SaveFullScanStats()
                  End If

               End If

               ' When nothing is pending or queued for a non-library job, the job moves to
               ' WaitForCompletion so it can finish. This also happens when roots are missing,
               ' because Ok stays False only when the stats were not saved.
               If SyncObjType <> SyncObjectTypes.SyncLibJob AndAlso NodeItem.NumPendingScans = 0 AndAlso cQueueMgr.RequestQueueCount = 0 AndAlso cQueueMgr.DelayedRequestQueueCount = 0 Then
                  If Ok OrElse JobItem.Roots.NumValidPaths <> JobItem.Roots.Count Then
                     If cSyncCommon.SyncStatus <> SyncStsTypes.SyncStoppingWaitForCompletion AndAlso cSyncCommon.SyncStatus < SyncStsTypes.SyncStoppingJob Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                           cMELRADEX.cMELRADEXLog.InsertMsg("WaitForCompletion set in ProcessQueue", True, True)
                        End If
                        ' The status is set before the delayed requests are moved, so the delayed
                        ' requests are queued under the draining state.
                        cSyncCommon.SyncStatus = SyncStsTypes.SyncStoppingWaitForCompletion 'Flag that we are waiting for threads to complete work
                        cQueueMgr.QueueAllDelayedRequests()  'Once this is set then put all Delayed Requests on the standard queue
                     End If
                     'signal that work is ready so that we can kick start the work processing loop
                     SignalWorkIsReady()
                  End If
               End If
            End If
         End With


      Catch ex As Exception
         'Need at try catch around entire ProcessQueue Routine so the calling routine doesn't deadlock
         AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
         ' The job is cancelled here instead of rethrowing, so the calling loop does not wait
         ' forever.
         cSyncWatch.CancelJob(SyncStsTypes.SyncStoppingError)

      Finally
         If ftRequest IsNot Nothing Then
            ' Only monitor-thread and timer-thread requests are checkpointed, trimmed from the
            ' queue table and released here.
            If ftRequest.FileAction = ActionRequests.MonitorThread OrElse ftRequest.FileAction = ActionRequests.TimerThread Then
               ' This is skipped while another work item is still using the same QID.
               If cSyncCommon.SyncStatus <= SyncStsTypes.SyncStoppingWaitForCompletion AndAlso Not cQueueMgr.QIDInUse(ftRequest) Then
                  CheckpointRequest(ftRequest, False)
                  If ftRequest.InQueueTable AndAlso SyncRunMode <> SyncRunModes.PreparationMode Then
                     Try
                        cSyncCommon.LockTables.WaitOne()
                        ' If the row is loaded in the local table it is changed through the
                        ' adapter. Otherwise the same rule is applied with direct SQL.
                        Dim DbRow = cSyncDBAccess.Tables.Queue.FindByQID(ftRequest.QID.ToString)
                        ' Rows due within the next 5 seconds count as finished. Rows due later
                        ' were re-queued for a future run and are kept. Example: at 10:00:00 the
                        ' cutoff is 10:00:05, so a row due at 10:00:03 is deleted, and one due at
                        ' 10:01:00 is kept unless this was a folder scan.
                        Dim QRunTime As Date = DateTime.UtcNow.AddSeconds(5)
                        Dim JobItem = JobSet.Item(ftRequest.IdxRel, False)
                        'Never wait for work to start on initialize mode
                        If DbRow IsNot Nothing Then
                           '29april2014  Moved this code up here and removed it below.
                           '     Requested to reinstate this and discuss the issues more once live
                           If SyncRunMode = SyncRunModes.CustomCall OrElse SyncRunMode = SyncRunModes.InitializeOffline OrElse JobItem.Roots.Count <> JobItem.Roots.NumValidPaths Then
                              'Did not manage to make it into the queueduetime time window.
                              'Give a chance to other requests to run.
                              DbRow.QRunTime = #1/1/2100# 'For Initialize Offline. Do not Delete the item
                           ElseIf DbRow.QRunTime < QRunTime OrElse (cSyncCommon.SyncStatus <= SyncStsTypes.SyncStoppingWaitForCompletion AndAlso ftRequest.IsFolderScan) Then
                              If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                 cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deleting QID={0} from Queue table. ", ftRequest.QID.ToString), True, True)
                              End If
                              DbRow.Delete()
                              cProgress.RetryCountChanged()
                           End If
                           cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
                        Else
                           Dim RowsDeleted As Object
                           If SyncRunMode = SyncRunModes.CustomCall OrElse SyncRunMode = SyncRunModes.InitializeOffline OrElse
                           JobItem.Roots.Count <> JobItem.Roots.NumValidPaths Then
                              cAdoNet.ExecuteCmd($"UPDATE Queue SET QRunTime={cAdoNet.SQLDateTime(#1/1/2100#, False)} Where QID='{ftRequest.QID.ToString}' and RelationId={JobSet.Item(ftRequest.IdxRel, False).Id}",
                                 CommandType.Text, 600, Nothing, Nothing, RowsDeleted, False)
                           ElseIf cSyncCommon.SyncStatus <= SyncStsTypes.SyncStoppingWaitForCompletion AndAlso ftRequest.IsFolderScan Then
                              ' Jet needs "Delete * from". The other provider uses "Delete Queue".
                              If cAdoNet.IsJet Then
                                 cAdoNet.ExecuteCmd($"Delete * from Queue Where QID='{ftRequest.QID.ToString}' ",
                                    CommandType.Text, 600, Nothing, Nothing, RowsDeleted, False)
                              Else
                                 cAdoNet.ExecuteCmd($"Delete Queue Where QID='{ftRequest.QID.ToString}' ",
                                    CommandType.Text, 600, Nothing, Nothing, RowsDeleted, False)
                              End If
                           Else
                              If cAdoNet.IsJet Then
                                 cAdoNet.ExecuteCmd($"Delete * from Queue Where QID='{ftRequest.QID.ToString}' and QRunTime < {cAdoNet.SQLDateTime(QRunTime, False)}",
                                    CommandType.Text, 600, Nothing, Nothing, RowsDeleted, False)
                              Else
                                 cAdoNet.ExecuteCmd($"Delete Queue Where QID='{ftRequest.QID.ToString}' and QRunTime < {cAdoNet.SQLDateTime(QRunTime, False)}",
                                    CommandType.Text, 600, Nothing, Nothing, RowsDeleted, False)
                              End If
                           End If
                        End If
                        cProgress.RetryCountChanged()

                     Catch ex As Exception
                        Throw
                     Finally
                        cSyncCommon.LockTables.ReleaseMutex()
                     End Try

                  End If
               End If

               ' Counters are kept by scan kind: single folder, root, then subfolder.
               If ftRequest.IsFolderScan Then
                  If ftRequest.PrimaryFileName = "." Then
                     cProgress.IncrementFolderSingleScans()
                  ElseIf ftRequest.Subfolder = "\" Then
                     cProgress.IncrementFolderRootScans()
                  Else
                     cProgress.IncrementFolderAndSubScans()
                  End If
               End If

               cQueueMgr.ReleaseJrnlWorkItem(ftRequest)
               ftRequest = Nothing
            End If
         End If
         cMELRADEX.MELRADEX_RoutinePop(ProcessId)
      End Try

   End Sub

   ''' <summary>
   ''' Maps the scan-type bits to a display message. Only the ScanTypeFlags bits are compared, so
   ''' other flags do not affect the result. No scan-type bit, or a combination that matches no
   ''' single case, returns "".
   ''' </summary>
   Friend Function DisplayScanReason(ScanFlags As FileTaskRequest.RequestFlags) As String
      Dim Msg As String

      ScanFlags = ScanFlags And RequestFlags.ScanTypeFlags
      Select Case ScanFlags
         Case RequestFlags.FullScan
            Msg = MELRADEX_Msg(4478)
         Case RequestFlags.Baseline
            Msg = MELRADEX_Msg(4479)
         Case RequestFlags.RescanNextOnly
            Msg = MELRADEX_Msg(4809)
         Case RequestFlags.SubFldScan
            Msg = MELRADEX_Msg(4481)
         Case RequestFlags.SessionChange
            Msg = MELRADEX_Msg(4482)
         Case RequestFlags.SubFldSession
            Msg = MELRADEX_Msg(4483)
         Case RequestFlags.CustomCall
            Msg = MELRADEX_Msg(4484)
         Case RequestFlags.RestartLoading
            Msg = MELRADEX_Msg(4810)
         Case RequestFlags.Mirror
            Msg = MELRADEX_Msg(4486)
         Case RequestFlags.SubFldClean
            Msg = MELRADEX_Msg(4487)
         Case RequestFlags.Clean
            Msg = MELRADEX_Msg(4488)
         Case RequestFlags.SQLScan
            Msg = MELRADEX_Msg(4811)
         Case RequestFlags.SQLClean
            Msg = MELRADEX_Msg(4490)
         Case RequestFlags.SchedulerReinitialize
            Msg = MELRADEX_Msg(4491)
         Case RequestFlags.CDPFullScan
            Msg = MELRADEX_Msg(6716)
         Case RequestFlags.CDPSubFolder
            Msg = MELRADEX_Msg(6174)
         Case Else
            Msg = ""
      End Select
      Return Msg
   End Function

#End Region

End Class
