' Processes one queued journal work item for a sync relation. It selects the job and its current
' folder node, may drop the event as obsolete, and passes SQL tasks to ProcessSQLJob. Otherwise it
' walks the folder's files, then its subfolders, through a label-and-GoTo loop. Module-level state
' such as CurJobItem, DirLevel, ProcessDirsOnly, ActnRuleNum and the ReturnToQueue fields is
' shared with the called routines, and the globals guarded by g_LockCommandQueue expose the active
' request to other threads. Every early exit jumps to SkipProcessing, so the ExitProc cleanup and
' the Finally block still run.
Imports System.Threading
Imports DorleTra.MELRADEXCommon
Imports SyncCommonLib.SyncCommon
Imports SyncDBLib.SyncDB
Imports MELRADEXDBLib4.MELRADEXDB
Imports SyncQMgrLib.TaskQueueManager
Imports ZendaTec.FileTaskRequest
Imports System.Transactions
Imports ZendaTec
Imports MELRADEXEnumLib

Partial Module SyncFiles

#Region "Process WorkItem"

    ''' <summary>
    ''' PurgeRelIdx and PurgeSubfolder are Static, so they keep the relation and uppercased
    ''' subfolder of the last cache purge from one call to the next. The thread-priority statics
    ''' further down persist the same way.
    ''' </summary>
    Friend Sub ProcessJournalWorkItem(ByVal TriggerRequest As ZendaTec.FileTaskRequest)
        Const ThisTraceProc = "SyncFiles.ProcessJournalWorkItem"
        Static PurgeRelIdx As Integer
        Static PurgeSubfolder As String
        Dim ProcIdx As Integer
        Dim PriorDirLevel As Integer
        Dim RetryCountsChanged As Boolean
        Dim PriorRelIdx As Integer
        Dim PriorSubfolder As String
        Dim EndProcessing As Boolean
        Dim LastActnTime As DateTime

        Dim RenameFromFullFilename As String = ""


        Try
            ' The index returned here is handed back to the matching pop call in the Finally
            ' block, which runs on every exit path.
            ProcIdx = cMELRADEX.MELRADEX_RoutinePush(ThisTraceProc, -2)

            With TriggerRequest
                ' The request is published and the path-lost and path-recovered flags are reset
                ' under g_LockCommandQueue, so other threads never see this item's request mixed
                ' with the previous item's flags. The Finally block clears the same globals under
                ' the same lock.
                SyncLock g_LockCommandQueue
                    'I have to do this first here or the threadnum and queue will not be correct on return from ReturntoQueue
                    g_TriggerRequest = TriggerRequest
                    g_PathLostOnCurrentJournalItem = False
                    g_PathRecovered = False
                End SyncLock
                ' PathDroppedDuringProcessing is cleared so that only a path lost during this run
                ' sets it again further down, where it is written at most once.
                .Flags = .Flags And Not ZendaTec.FileTaskRequest.RequestFlags.PathDroppedDuringProcessing
                m_GeneratedRename = False
                LastActnTime = DateTime.UtcNow.AddMinutes(60) 'set this a long time in the future initially, before any actions. 

                ' CurJobItem and cRuleSet are module-level, so every routine called below works on
                ' the relation chosen by IdxRel. RootScanPending is cleared so that only a root
                ' scan requested during this run sends the item back to the queue.
                CurJobItem = JobSet(.IdxRel, False)

                cRuleSet = CurJobItem.Rules
                CurJobItem.RootScanPending = False

                ' For non-relation objects the priority definition is reapplied only when the
                ' relation's priority index differs from the one in effect. Reapplying it also
                ' resizes the shared thread pool.
                If SyncObjType <> MELRADEXEnums.SyncObjectTypes.Relation Then
                    If PriorityIdx <> CurJobItem.RelPriorityIdx Then

                        PriorityIdx = CurJobItem.RelPriorityIdx

                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Setting priority for Job" & vbCrLf & JobSet.PriorityDefs(PriorityIdx), True, True)
                        End If

                        Dim ThreadLimit = JobSet.PriorityDefs.NumThreads(PriorityIdx)
                        ' A limit of zero is raised to one when HasRemovableDrive(0) is true. For
                        ' example, NumThreads=0 with a removable drive gives a pool of 1; without
                        ' one the pool size stays 0.
                        If ThreadLimit = 0 Then
                            If HasRemovableDrive(0) Then
                                ThreadLimit = 1
                            End If
                        End If
                        cQueueMgr.MaxThreadPoolSize = ThreadLimit

                        End If
                    End If

                ' The subfolder is uppercased so the purge check below treats names differing only
                ' in letter case as the same folder.
                PriorSubfolder = .Subfolder.ToUpperInvariant

                ' This exception lands in the Catch block below, which logs a job error and then
                ' cancels or closes the job.
                If CurJobItem.Roots Is Nothing Then
                    Throw New ApplicationException(String.Format("Roots=Nothing for RelationId={0}, {1}", CurJobItem.Id, CurJobItem.Name))
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    Dim DbgJrnlCount As Integer
                    Dim DbgLowJrnlDate As DateTime
                    DbgJrnlCount = cQueueMgr.JrnlWorkQueueCount(DbgLowJrnlDate)
                    cMELRADEX.cMELRADEXLog.InsertMsg("Processing TriggerRequest" & vbCrLf &
                                            TriggerRequest.ToString & vbCrLf &
                                            vbCrLf &
                                            String.Format("RequestQueueCount={0:n0}, PendingLockCloses={1:n0}, SelfGenChangeEventsCount={2:n0}, JrnlCount={3:n0}, LowJrnlDate.ToLocalTime={4}",
                                                        cQueueMgr.RequestQueueCount, cQueueMgr.PendingLockCloses, cQueueMgr.SelfGenChangeEventsCount, DbgJrnlCount, DbgLowJrnlDate.ToLocalTime) _
                                            , True, True)
                End If

                ' For a rename the new file name is remembered. If no file gets processed, the
                ' Finally block uses it to generate a rename journal instead of requeueing.
                If .ChangeEvent = MELRADEXEnums.MonitorChangeEvents.MELRADEX_RenameOldNames Then
                    RenameFromFullFilename = .ActionPaths(.TriggerPathIdx).NewFileName
                End If

                ' InitSubfolder must run first, because the current node, the scan key and the
                ' optimized scan below all come from the subfolder set here.
                CurJobItem.InitSubfolder(.Subfolder)

                g_ActiveNode = CurJobItem.CurrentNodeItem
                If .IsFolderScan AndAlso CurJobItem.CurrentNodeItem(False, True) <> 0 Then
                    ' CLng makes the shift 64-bit; on an Integer a shift count of 32 is masked to
                    ' 0. With Id=3 and node id 5 the key is 3*4294967296+5=12884901893, so
                    ' relation and node occupy separate halves. The Finally block resets the key
                    ' to 0.
                    NodeItem.s_ActiveScanKey = (CLng(CurJobItem.Id) << 32) + CurJobItem.CurrentNodeItem(False, True)
                End If
                g_ActiveNode.GenerateOptimizedFolderScan(TriggerRequest)

                'Cache Purge
                If CurJobItem.RelIndex <> PurgeRelIdx OrElse Not PriorSubfolder = PurgeSubfolder Then
                    NodeItem.PurgeObsoleteNodes(False)
                    PurgeRelIdx = CurJobItem.RelIndex
                    PurgeSubfolder = PriorSubfolder
                End If

                ' A folder scan whose primary name ends in "*" resumes the job's scan. ExitProc
                ' pauses it again for every folder scan.
                If .IsFolderScan AndAlso .PrimaryFileName.EndsWith("*") Then
                    CurJobItem.ScanResume()
                End If
                ' A plain file event is dropped when it has a USN, has never been retried, and is
                ' older than the start of the last completed folder scan but later than a fixed
                ' cutoff. Events with any retry count go through normally. The jump still runs
                ' ExitProc and the Finally block with EndProcessing False.
                If (.EventTime < CurJobItem.CurrentNodeItem.LastCompletedFolderScanStarted) AndAlso (.EventTime > New DateTime(2010, 1, 1)) AndAlso
                        Not .IsFolderScan AndAlso Not .IsFolder AndAlso
                        .ActionPaths(.TriggerPathIdx).USN <> 0 AndAlso
                        .FileRetriesAttempted = 0 AndAlso .OpenRetriesAttempted = 0 Then

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring event made obsolete by an earlier folder scan. " & vbCrLf _
                            & String.Format("EventTime={0}, LastCompletedFolderScanStarted={1}", .EventTime, CurJobItem.CurrentNodeItem.LastCompletedFolderScanStarted),
                            True, True)
                    GoTo SkipProcessing
                End If

            End With 'TriggerRequest

            ' SQL monitoring and protection tasks are handled wholly by ProcessSQLJob. For folder
            ' scans of SQL protection jobs, ExitProc later calls SQLTaskCompleted.
            If TriggerRequest.FileAction = FileTaskRequest.ActionRequests.MonitorSQLQuery _
            OrElse TriggerRequest.FileAction = FileTaskRequest.ActionRequests.SQLProtectionTask Then
                ProcessSQLJob(TriggerRequest)
                GoTo SkipProcessing
            End If

            ' The walk starts at level 1. Whenever DirLevel is above 1 after a folder finishes,
            ' the code completes that folder and resumes at AfterStartNewDirectory.
            DirLevel = 1
            If IsJobCanceling(SyncStsTypes.Canceled) Then GoTo SkipProcessing

            '>>> Enable migrate rule
            If MELRADEXMsgManager4.cMELRADEX.ProductCategory = ProductCategories.eBranenex Then
                ' Only a root-level folder scan re-evaluates migrate rules. MigrateRuleIdx starts
                ' at -1 and takes a rule number only when a same-station share migration succeeds
                ' and the rule has MigrateEnableRule; a later qualifying rule overwrites an
                ' earlier one.
                If TriggerRequest.IsFolderScan AndAlso TriggerRequest.Subfolder = "\" Then
                    CurJobItem.MigrateRuleIdx = -1
                    ActnFileName = ""
                    For RuleNum As Integer = 1 To CurJobItem.Rules.Count
                        If CurJobItem.Rules(RuleNum).Method = RuleMethods.MigrateAlways OrElse
                            CurJobItem.Rules(RuleNum).Method = RuleMethods.MigrateOnReadOnly Then

                            ' Every root other than the rule's source root is treated as a
                            ' destination, with Rules and Roots indexed from 1. Nothing is copied
                            ' or migrated in SyncDiag mode.
                            For SecondRoot = 1 To CurJobItem.Roots.Count
                                If SyncRunMode <> SyncRunModes.SyncDiag Then
                                    ActnRuleNum = RuleNum
                                    If SecondRoot <> CurJobItem.Rules(RuleNum).iSourceRoot Then

                                        Dim FirstRoot As Integer = CurJobItem.Rules(RuleNum).iSourceRoot
                                        Hist(FirstRoot).FileName = ""
                                        Hist(SecondRoot).FileName = ""

                                        ' Each PermissionMask bit adds one security section:
                                        ' auditing adds the SACL, owner adds the owner, and
                                        ' permissions add the DACL. A mask with owner and
                                        ' permissions therefore copies OWNER|DACL. A failed copy
                                        ' throws, which ends the item through the Catch block.
                                        If CurJobItem.Rules(ActnRuleNum).PermissionMask <> 0 Then
                                            Dim SecurityInfoFlags As WinAPIs.SECURITY_INFORMATION = 0
                                            If (CurJobItem.Rules(ActnRuleNum).PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing) <> 0 Then _
                                                    SecurityInfoFlags = SecurityInfoFlags Or WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
                                            If (CurJobItem.Rules(ActnRuleNum).PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner) <> 0 Then _
                                                    SecurityInfoFlags = SecurityInfoFlags Or WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
                                            If (CurJobItem.Rules(ActnRuleNum).PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions) <> 0 Then _
                                                    SecurityInfoFlags = SecurityInfoFlags Or WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION

                                            If Not FileCopySecurity(FirstRoot, SecondRoot, CurJobItem.Roots.Item(SecondRoot).Path, SecurityInfoFlags, False) Then
                                                Dim ErrMsg As String = MELRADEX_Msg(4374)
                                                Throw New Exception(String.Format(ErrMsg, CurJobItem.Roots.Item(FirstRoot).Path, CurJobItem.Roots.Item(SecondRoot).Path))
                                            End If
                                        End If

                                        If (CurJobItem.Rules(RuleNum).Flags2 And RuleItem.Flags2Enum.MigrateSameStation) <> 0 Then
                                            If MigratePro.MigrateShare(CurJobItem.Roots.Item(FirstRoot).Server,
                                                                       CurJobItem.Roots.Item(FirstRoot).ComService,
                                                                       CurJobItem.Roots.Item(SecondRoot).Server,
                                                                       CurJobItem.Roots.Item(SecondRoot).ComService,
                                                                       CurJobItem.Roots.Item(FirstRoot).Path,
                                                                       CurJobItem.Roots.Item(SecondRoot).Path,
                                                                       CurJobItem.Rules(ActnRuleNum)) Then

                                                If (CurJobItem.Rules(RuleNum).Flags2 And RuleItem.Flags2Enum.MigrateEnableRule) <> 0 Then
                                                    CurJobItem.MigrateRuleIdx = RuleNum
                                                End If
                                            End If
                                        End If

                                    End If
                                End If 'NOT SyncDiag

                            Next 'Dst slot

                        End If
                    Next 'RuleNum
                End If
            End If            '<<< Migrate rule

            ' ActnRuleNum is reset so a value left from an earlier item cannot trigger archive
            ' thinning below. TryAgain_From_CloudCleanJob is re-entered after each subfolder pass,
            ' which repeats the progress step and the priority check.
            ActnRuleNum = 0
TryAgain_From_CloudCleanJob:
            If SyncObjType = MELRADEXEnums.SyncObjectTypes.Relation Then
                cProgress.StartStep(CurJobItem.Name, CurJobItem.Id, False, False)
            End If

            'set thread priority
            Static PriorThreadPriority As Threading.ThreadPriority
            Static PriorPriorityClass As Boolean
            ' Priorities change only on the first call or when the task priority changes. The
            ' process class follows the task level and the thread is set one step lower, except
            ' for Lowest, where the process goes Idle and the thread stays Lowest.
            If Not PriorPriorityClass OrElse JobSet.PriorityDefs.TaskPriority(PriorityIdx) <> PriorThreadPriority Then
                With JobSet.PriorityDefs
                    PriorPriorityClass = True
                    PriorThreadPriority = .TaskPriority(PriorityIdx)
                    Select Case PriorThreadPriority
                        Case Threading.ThreadPriority.Lowest
                            System.Diagnostics.Process.GetCurrentProcess.PriorityClass = ProcessPriorityClass.Idle
                            System.Threading.Thread.CurrentThread.Priority = PriorThreadPriority
                        Case Threading.ThreadPriority.BelowNormal
                            System.Diagnostics.Process.GetCurrentProcess.PriorityClass = ProcessPriorityClass.BelowNormal
                            System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Lowest
                        Case Threading.ThreadPriority.Normal
                            System.Diagnostics.Process.GetCurrentProcess.PriorityClass = ProcessPriorityClass.Normal
                            System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.BelowNormal
                        Case Threading.ThreadPriority.AboveNormal
                            System.Diagnostics.Process.GetCurrentProcess.PriorityClass = ProcessPriorityClass.AboveNormal
                            System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Normal
                        Case Threading.ThreadPriority.Highest
                            System.Diagnostics.Process.GetCurrentProcess.PriorityClass = ProcessPriorityClass.High
                            System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.AboveNormal
                    End Select


                End With
            End If


            'Check for device recovery after path changed in folder scan or file event - otherwise ManageFolderScans fails for folders on a source device.
            If TriggerRequest.IsFolderScan Then
                ' When a device path has been recovered, the folder scan is sent back to the queue
                ' before any directory is opened, so it reruns with that path.
                If cSyncWatch.CheckForPathsToRecover() Then
                    ReturnToQueue = True
                    ReturnToQueueRetryReason = EventCategory.MELRADEX_ProgressPathRecovered
                    ReturnToQueueReason = "PathRecovered"
                    GoTo SkipProcessing
                End If
            End If
            ' The first level opens the trigger's own file name and deeper levels open every
            ' entry. If a directory cannot be started, file processing is skipped and control goes
            ' straight to AfterProcessLevel.
            If DirLevel = 1 Then
                If Not StartNewDirectory(TriggerRequest.PrimaryFileName, TriggerRequest) Then
                    ProcessDirsOnly = True
                    GoTo AfterProcessLevel
                End If
            Else
                If Not StartNewDirectory("*", TriggerRequest) Then
                    ProcessDirsOnly = True
                    GoTo AfterProcessLevel
                End If

            End If

AfterStartNewDirectory:

            If IsJobCanceling(SyncStsTypes.Canceled) Then GoTo SkipProcessing

            ' RootScanPending was cleared at the start, so it is True here only if a routine
            ' called during this run set it. The item is then requeued instead of processed.
            If CurJobItem.RootScanPending Then
                ReturnToQueue = True
                ReturnToQueueRetryReason = EventCategory.MELRADEX_ProgressRootScanPending
                ReturnToQueueReason = "RootScanPending"
                GoTo SkipProcessing
            End If

            ' The scan start is recorded only when every root is valid, and it is set one minute
            ' back. When it is later adopted as LastCompletedFolderScanStarted, events from that
            ' last minute are therefore not treated as obsolete by the check above.
            If TriggerRequest.IsFolderScan AndAlso CurJobItem.Roots.Count = CurJobItem.NumValidPaths Then
                CurJobItem.CurrentNodeItem.LastFolderScanStarted = DateTime.UtcNow.AddMinutes(-1)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(
                        String.Format("LastFolderScanStarted={0} for {1}",
                                    CurJobItem.CurrentNodeItem.LastFolderScanStarted,
                                    CurJobItem.CurrentNodeItem.FullSubFolder) _
                        , True, True)
                End If
            End If

ProcessNextFile:
            If PriorDirLevel = 0 Then cProgress.StartFolder(TriggerRequest)

            ' ReturnToQueue is tested at the head of every iteration, so it stops both the file
            ' pass and the subfolder pass.
            If ReturnToQueue Then
                cMELRADEX.cMELRADEXLog.InsertMsg("ReturnToQueue=True. Aborting folder scan. ", True, True)
                GoTo SkipProcessing
            End If

            cSyncWatch.WriteQueueTableItems()

            CheckForInvalidPaths()

            If IsJobCanceling(SyncStsTypes.Canceled) Then GoTo SkipProcessing

            ' Any root becoming invalid marks the item as having lost a path. That keeps the scan
            ' date from being adopted at the end, and the flag is set on the request only once.
            If CurJobItem.Roots.NumValidPaths <> CurJobItem.Roots.Count Then
                g_PathLostOnCurrentJournalItem = True
                If ((TriggerRequest.Flags And ZendaTec.FileTaskRequest.RequestFlags.PathDroppedDuringProcessing) = 0) Then
                    TriggerRequest.Flags = TriggerRequest.Flags Or ZendaTec.FileTaskRequest.RequestFlags.PathDroppedDuringProcessing
                    cMELRADEX.cMELRADEXLog.InsertMsg("Trigger marked with PathDroppedDuringProcessing", True, True)
                End If
            End If

            ' A path that was lost and then recovered during a folder scan means some files were
            ' scanned without it. The scan is therefore rescheduled instead of completed.
            If TriggerRequest.IsFolderScan AndAlso g_PathRecovered AndAlso g_PathLostOnCurrentJournalItem Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Exiting to re-schedule folder scan since a path has been restored. "), True, True)
                End If
                ReturnToQueue = True
                ReturnToQueueReason = MELRADEX_Msg(MELRADEXMsgManager.MsgNumbers.Msg6704_FolderScanChangeRestoredPaths)
                ReturnToQueueRetryReason = EventCategory.MELRADEX_ProgressScheduled
                GoTo SkipProcessing
            End If

            ProcessCompletedFileTasks(CurJobItem.CurrentNodeItem.NodeItemId)

            ' When NextFile returns False, both passes fall through to AfterProcessLevel.
            If CurJobItem.CurrentNodeItem.NextFile() Then
                ' In the subfolder pass ProcessFolderPass handles one subfolder. A True result
                ' restarts at TryAgain_From_CloudCleanJob; False jumps to the paths check at
                ' AfterProcessing.
                If ProcessDirsOnly Then
                    If Not ProcessFolderPass(TriggerRequest, PriorRelIdx, LastActnTime) Then GoTo AfterProcessing
                    GoTo TryAgain_From_CloudCleanJob
                Else
                    '*** Process the file ***
                    Dim CloudAccessTime As DateTime = ProcessAction(TriggerRequest)
                    ' Once any file has been processed, the Finally block no longer generates a
                    ' rename journal or requeues an in-use file.
                    EndProcessing = True
                    If IsJobCanceling(SyncStsTypes.Canceled) Then GoTo SkipProcessing

                    If ActnRuleNum <> 0 AndAlso
                                            Not SyncRunMode = SyncRunModes.SyncDiag AndAlso
                                            Not SyncRunMode = SyncRunModes.EmulateSend Then
                        ' Archive destinations of the matched rule are thinned using the access
                        ' time returned by ProcessAction. The empty Case leaves CloudToLocal,
                        ' SQLBackup and ArchiveFolders actions without thinning.
                        Select Case ActnMethod
                            Case RuleMethods.CloudToLocal, RuleMethods.SQLBackup, RuleMethods.ArchiveFolders
                            Case Else
                                Dim DestRoot As Integer
                                For RuleDstNum = 1 To CurJobItem.Rules(ActnRuleNum).NumDestRoots
                                    DestRoot = CurJobItem.Rules(ActnRuleNum)(RuleDstNum)
                                    If CurJobItem.Roots.Item(DestRoot).IsArchiveRoot Then
                                        CurJobItem.Roots.Item(DestRoot).ArchiveThinFromCache(CloudAccessTime)
                                    End If
                                Next
                        End Select
                    ElseIf ActnRuleNum = 0 AndAlso CurJobItem.HasArchiveRoots AndAlso
                                            Not SyncRunMode = SyncRunModes.SyncDiag AndAlso
                                            Not SyncRunMode = SyncRunModes.EmulateSend Then
                        MarkDeletesToCleanArchive()
                        If (ActnFlags And RuleItem.ActnFlagsEnum.CleanStorage) <> 0 Then
                            ActnMethod = RuleMethods.Delete
                            For RootNum = 1 To CurJobItem.Roots.Count
                                If CurJobItem.Roots.Item(RootNum).IsArchiveRoot Then
                                    CurJobItem.Roots.Item(RootNum).DeleteNoRuleArchiveFiles()
                                End If
                            Next
                        End If
                    End If

                    ' ReturnToQueue causes reschedule of scan.
AfterProcessing:
                    ' The loop continues only while enough paths remain. Otherwise the item is
                    ' queued for retry and control falls to AfterProcessLevel, whose own paths
                    ' check then jumps to SkipProcessing.
                    If Not CurJobItem.NotEnoughPaths(True) Then
                        GoTo ProcessNextFile
                    Else
                        cMELRADEX.cMELRADEXLog.InsertMsg("Discontinuing processing because there are not enough paths for a productive scan. ", True, True)
                        ReturnToQueue = True
                        ReturnToQueueRetryReason = EventCategory.MELRADEX_ProgressScheduled
                        ReturnToQueueReason = MELRADEX_Msg(MELRADEXMsgManager.MsgNumbers.Msg4503_JobCancelingDueToInsufficientPaths)
                    End If
                End If
            End If


AfterProcessLevel:

            If IsJobCanceling(SyncStsTypes.Canceled) Then GoTo SkipProcessing

            If CurJobItem.NotEnoughPaths(True) Then
                'No need to continue processing if (on some last pass) some of the paths couldn't be opened.
                'It is possible that we could be off by one pass because this number could change during processing.
                'Job canceling is already handled.
                ReturnToQueue = True
                ReturnToQueueRetryReason = EventCategory.MELRADEX_ProgressScheduled
                ReturnToQueueReason = MELRADEX_Msg(MELRADEXMsgManager.MsgNumbers.Msg4503_JobCancelingDueToInsufficientPaths)
                GoTo SkipProcessing

            End If

            ' Files are handled in a first pass. If the node has subfolders, a second pass over
            ' the same node runs with ProcessDirsOnly set, after the file records are released.
            If CurJobItem.CurrentNodeItem.HasSubfolders AndAlso Not ProcessDirsOnly Then

                'SEP ST-213 was happening because data that was no longer needed after ProcessAction() was being held in resultset until next read of folder.
                ProcessDirsOnly = True
                CurJobItem.CurrentNodeItem.ReleaseNonFolderRecords()
                GoTo ProcessNextFile

            End If

            'Want the delayed requests to be fully processed by the time all folders have been enumerated.
            cQueueMgr.TestDelayedRequestQueue = True

            ' Deeper levels complete their own folder and resume at AfterStartNewDirectory rather
            ' than finishing the whole scan.
            If DirLevel > 1 Then
                ProcessDirComplete(TriggerRequest)
                cProgress.StartFolder(TriggerRequest)
                GoTo AfterStartNewDirectory
            End If

            ' A finished top-level folder scan counts toward progress. If a path was lost, the
            ' scan date is not adopted, and a NextArchiveThin holding the first marker value is
            ' moved to the second; any other value is left alone. Otherwise the recorded start
            ' becomes LastCompletedFolderScanStarted.
            If TriggerRequest.IsFolderScan Then
                cProgress.IncrementFolderScans()
                'Only update the LastCompletedFolderScanStarted of the current folder path.
                'If there is a recovered path, old files must be scanned on it before we adopt this date
                If g_PathLostOnCurrentJournalItem OrElse
                        CurJobItem.Roots.Count <> CurJobItem.Roots.NumValidPaths Then
                    'Mark tables needing an archive thin scan
                    If CurJobItem.CurrentNodeItem.NextArchiveThin = New DateTime(2099, 12, 31) Then
                        CurJobItem.CurrentNodeItem.NextArchiveThin = New DateTime(2100, 1, 1)
                    End If
                Else
                    CurJobItem.CurrentNodeItem.LastCompletedFolderScanStarted = CurJobItem.CurrentNodeItem.LastFolderScanStarted
                End If

                CurJobItem.CurrentNodeItem.ScanCompleted(((TriggerRequest.PrimaryFileName = "*")))
            End If


SkipProcessing:


        Catch ex As Exception
            Dim SaveDescription As String
            Dim SaveErr As Integer
            ' The exception is attached first so its description and number can be read back from
            ' the shared error state.
            MELRADEX_AssertErrAttach(ex, "", "")
            With cMELRADEX
                SaveDescription = .MELRADEXErr_Description
                SaveErr = .MELRADEXErr_Number
            End With
            ' One specific error number is logged only as a diagnostic catastrophic-error event.
            ' Every other error is logged as a generic job error.
            If SaveErr = -2147210503 Then
                cSyncCommon.LogEvent(EventSeverity.Diag,
                                        EventCategory.MELRADEX_ProgressCatastrophicError,
                                        "", #1/1/1900#, "", False, "", False, 0L, 0.0, -1, False, True, -1, -1, 0, "",
                                        MFTEnums.AlertFilter_FilterTypes.All)
            Else
                cSyncCommon.LogEvent(EventSeverity.Error,
                                        EventCategory.MELRADEX_ProgressJobError,
                                        MELRADEX_Msg(MELRADEXMsgManager.MsgNumbers.Msg419_GenericJobError),
                                        #1/1/1900#, "", False, "", False, 0L, 0.0, -1, False, True, -1, -1, 0, "",
                                        MFTEnums.AlertFilter_FilterTypes.All)
            End If
            ' For a relation not already in error, a path-not-found message (case-sensitive match)
            ' only rechecks the paths and sets the status to NoJobSet; any other failure cancels
            ' the job with Error. Otherwise SyncDiag runs cancel, and other object types close
            ' only the current relation.
            If SyncObjType = MELRADEXEnums.SyncObjectTypes.Relation Then
                If cSyncCommon.SyncStatus <> SyncStsTypes.Error Then

                    If InStr(SaveDescription, MELRADEX_Msg(MELRADEXMsgManager.MsgNumbers.Msg3550_CannotFindPathSpecified), CompareMethod.Binary) > 0 OrElse
                            InStr(SaveDescription, MELRADEX_Msg(MELRADEXMsgManager.MsgNumbers.Msg3551_PathSpecifiedNotFound), CompareMethod.Binary) > 0 Then
                        CheckForInvalidPaths()
                        cSyncCommon.SyncStatus = SyncStsTypes.NoJobSet
                    Else
                        cSyncWatch.CancelJob(SyncStsTypes.Error)
                    End If
                Else
                    cSyncWatch.CancelJob(SyncStsTypes.Error)
                End If
            ElseIf SyncRunMode = SyncRunModes.SyncDiag Then
                cSyncWatch.CancelJob(SyncStsTypes.Error)
            Else
                JobSet.CloseRelation(CurJobItem.RelIndex)
            End If

        End Try


' This cleanup runs after normal completion, after every jump to SkipProcessing, and after any
' handled exception. An error here is reported and cancels the job.
ExitProc:
        Try

            If Not CurJobItem Is Nothing Then
                ' Every folder scan pauses the job's scan here, pairing with ScanResume above, and
                ' SQL protection jobs report their task as completed.
                If TriggerRequest.IsFolderScan Then
                    If RetryCountsChanged Then
                        cSyncWatch.WriteQueueTableItems()
                        cProgress.NeedRetryCounts = True
                    End If
                    'Executed each time the folder scan runs,
                    'so the TaskName is set to monitor again once the database is up and valid
                    CurJobItem.ScanPause()
                    If CurJobItem.IsSQLProtectionJob Then
                        CurJobItem.SQLTaskCompleted(TriggerRequest)
                    End If
                End If
                ' NoScanSubDir is cleared on each root so no subfolder exclusion carries into the
                ' next item.
                If CurJobItem.Roots IsNot Nothing Then
                    For RootNum = 1 To CurJobItem.Roots.Count
                        CurJobItem.Roots.Item(RootNum).NoScanSubDir = ""
                    Next
                End If

                ' If a path came back during this item, the relation's nodes are rescanned for the
                ' recovered root, and queued node ids of deleted folders are removed.
                If g_PathRecovered Then
                    NodeItem.ScanNodesForRecoveredRoot(CurJobItem.Id)
                End If

                If g_NodeIdsToDelete.Count > 0 Then
                    NodeItem.DeleteNodeIdsForDeletedFolders()
                End If

            End If
        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            cSyncWatch.CancelJob(SyncStsTypes.Error)
        Finally

            ' EndProcessing is False when no file reached ProcessAction, which covers skipped,
            ' requeued and failed items alike.
            If Not EndProcessing Then
                'This rename handling is crude and is only triggered for qualifying renames that result in folder scans
                'OR if the file is in use. It does not capture all renames.  That work is done in ProcessAction()
                If Len(RenameFromFullFilename) > 0 Then
                    GenerateRenameNewJrnl(RenameFromFullFilename, TriggerRequest, False)
                Else
                    'Requeue in use files for a retry
                    If TriggerRequest.ChangeEvent = MELRADEXEnums.MonitorChangeEvents.MELRADEX_FileChanged OrElse
                        TriggerRequest.ChangeEvent = MELRADEXEnums.MonitorChangeEvents.MELRADEX_RenameOldNames Then
                        ' The in-use lookup is keyed by relation index and uppercased subfolder.
                        ' For example, IdxRel 4 with subfolder "\Docs" gives "4|\DOCS", and the
                        ' requeued copy uses the same form for NodeItemId.
                        If cQueueMgr.FileInUse(TriggerRequest.IdxRel.ToString & "|" & TriggerRequest.Subfolder.ToUpperInvariant, TriggerRequest.PrimaryFileName) Then

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("File is in use and must be re-queued to retry. ", True, True)
                            ' The clone is retried five seconds later as a plain journal item for
                            ' an existing file with no parent request. It is written to the queue
                            ' table immediately.
                            Dim NewRequest As ZendaTec.FileTaskRequest = TriggerRequest.Clone(False, False, False)
                            With NewRequest
                                .WhenToProcess = DateTime.UtcNow.AddSeconds(5)
                                .FileAction = ZendaTec.FileTaskRequest.ActionRequests.JrnlProcessing
                                .ChangeEvent = MELRADEXEnums.MonitorChangeEvents.MELRADEX_FileExists
                                .Subfolder = TriggerRequest.Subfolder
                                .PrimaryFileName = TriggerRequest.PrimaryFileName
                                .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                                .InQueueTable = True
                                .ParentRequestId = Guid.Empty
                            End With
                            cSyncWatch.QueueRequestToDBQueue(NewRequest, EventCategory.MELRADEX_ProgressFileInUse, False, #1/1/1900#, False)
                            cSyncWatch.WriteQueueTableItems()
                        End If
                    End If
                End If
            End If

            ' The globals published at the start are cleared under the same lock, so other threads
            ' never see this item as active after it returns.
            SyncLock g_LockCommandQueue
                NodeItem.s_ActiveScanKey = 0
                g_TriggerRequest = Nothing
                g_ActiveNode = Nothing
            End SyncLock

            ' History tables are saved and the routine stack is popped on every exit path,
            ' including failures in the cleanup block.
            SaveHistoryTables(False, False, 0)
            cMELRADEX.MELRADEX_RoutinePop(ProcIdx)
        End Try

    End Sub

#End Region

End Module
