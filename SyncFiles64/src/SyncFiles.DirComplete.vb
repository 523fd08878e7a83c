' Finishes a folder once its scan request completes, and switches a run from preview to
' synchronization. ProcessDirComplete reloads per-root state from the parent node's cache through
' LoadHistFromNodeCache, picks a source root, and pushes mismatched directory actions up into the
' parent cache. It then queues, or writes as a preview record, a request for roots whose
' delete-tree action still applies. LoadHistFromNodeCache fills the shared Hist array and the
' module-level Actn* fields that the later per-root loops read, so it must run first.
' SyncUsingPreview clears the preview's job log and reinitialises the job set in Synchronize mode,
' holding cSyncCommon.LockTables around shared table work and releasing it in Finally.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Permissions

Imports PInvoke.Kernel32
Imports PInvoke.ktmw32

Imports MELRADEXAPIStructs
Imports MELRADEXAPIconstants
Imports MELRADEXAPIEnums

Imports ZendaTec
Imports ZendaTec.ActionPath
Imports SyncCommonLib.SyncCommon
Imports DorleTra.MELRADEXMsgManager4
Imports SyncDBLib.DBTables
Imports MELRADEXEnumLib.MELRADEXEnums

Partial Friend Module SyncFiles
    ''' <summary>
    ''' Complete processing a folder scan request.
    ''' Task includes beginning folder compare, process folder deletions and queue any files within the folder.
    ''' </summary>
    Private Sub ProcessDirComplete(ByVal TriggerRequest As FileTaskRequest)
        Const hSP As Int32 = -2
        ' The rc returned here is handed back to RoutinePop in the outer Finally, so the push is
        ' popped on every exit path.
        Dim rc As Int32 = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.ProcessDirComplete", hSP)
        Try
            Dim NodeId As Int32 = CurJobItem.CurrentNodeItem.NodeId(False)
            Dim SubDirName As String = CurJobItem.CurrentNodeItem.NodeName.Trim($"\")
            ' Reloads this node's FileActions from the database only when the run mode is neither
            ' CreateLog nor Synchronize, the node has a positive id, NextArchiveThin is at or past
            ' 12/31/2099, no scan is pending, and the in-memory table holds no row for this
            ' relation and node.
            If _
                SyncRunMode <> SyncRunModes.CreateLog AndAlso SyncRunMode <> SyncRunModes.Synchronize AndAlso
                NodeId > 0 AndAlso CurJobItem.CurrentNodeItem.NextArchiveThin >= #12/31/2099# AndAlso
                Not CurJobItem.CurrentNodeItem.ScanPending AndAlso
                cSyncDBAccess.Tables.FileActions.Select(
                    "RelationId=" & CurJobItem.Id & " and NodeId=" & NodeId).Length = 0 Then
                Try
                    ' The mutex covers both the history save and the fill so the shared tables are
                    ' not touched by another holder in between; the Finally releases it even if
                    ' either call throws.
                    cSyncCommon.LockTables.WaitOne()
                    SaveHistoryTables(False, True, 0)

                    With cAdoNet
                        ' Fetches at most one matching row (top 1) into the in-memory FileActions
                        ' table, with a 600 second command timeout.
                        .FillDataTable("Select top 1 * from FileActions Where RelationId=" & CurJobItem.Id &
                                       " and NodeId=" & NodeId,
                                       Nothing, CommandType.Text, 600, Nothing, Nothing, True,
                                       cSyncDBAccess.Tables.FileActions, Nothing, Nothing, Nothing, False)
                        Dim LstCnt As Int32 =
                                cSyncDBAccess.Tables.FileActions.Select(
                                    "RelationId=" & CurJobItem.Id & " and NodeId=" & NodeId).Length
                    End With
                Catch Ex As Exception
                    Throw
                Finally
                    cSyncCommon.LockTables.ReleaseMutex()
                End Try
            End If
            DirFound = True
            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(
                    $"Completing folder for NodeId={CurJobItem.CurrentNodeItem.NodeId(False)}, Subfolder={CurJobItem.CurrentNodeItem.NodeName}", True, True)
            ' Drops the last character of NodeName, so "Docs\" becomes "Docs"; an empty NodeName
            ' gives a length of -1 and Substring throws.
            ActnFileName = CurJobItem.CurrentNodeItem.NodeName.Substring(0,
                                                                         CurJobItem.CurrentNodeItem.NodeName.Length - 1)
            ActnFlags = 0
            ' Rebuilds Hist and the Actn* fields from the parent node's cache entries for this
            ' folder; this also resets ActnFlags.
            LoadHistFromNodeCache(CurJobItem.CurrentNodeItem.ParentNodeItem)
            ' Zero means no source root; the loop leaves iSrc at the last root that qualifies.
            iSrc = 0
            Dim Rcnt As Int32 = CurJobItem.Roots.Count
            For iRoot As Int32 = 1 To Rcnt
                With Hist(iRoot)
                    ' An aborting sync or an invalid root folder forces that root to delete-only
                    ' scanning with no directory action, which also keeps it out of the source
                    ' selection below.
                    If cSyncCommon.SyncStatus = SyncStsTypes.Aborting OrElse
                       Not CurJobItem.Roots(iRoot).IsFolderValid Then
                        .FileAction = SyncActions.ScanOnlyDelete10
                        .Flags = .Flags Or ActionPath.FileHistoryFlags.DoDeleteOnly
                        .DirAction = SyncActions.NoAction
                    End If
                    ' Only roots whose FileAction is below ScanOnlyDelete10 and whose DirAction is
                    ' Delete4 or ResurrectDir17 become the source; if roots 1 and 3 both have
                    ' Delete4, iSrc ends as 3.
                    Select Case .FileAction
                        Case Is < SyncActions.ScanOnlyDelete10
                            If .FileAction = SyncActions.Skip2 Then .FileAction = SyncActions.NoAction
                            Select Case .DirAction
                                Case SyncActions.Delete4, SyncActions.ResurrectDir17
                                Case Else
                                    Continue For
                            End Select
                            iSrc = iRoot
                    End Select
                End With
            Next
            ' The completed-scan time is copied only when every root path is valid.
            If TriggerRequest.IsFolderScan AndAlso CurJobItem.Roots.Count = CurJobItem.NumValidPaths Then _
                CurJobItem.CurrentNodeItem.LastCompletedFolderScanStarted =
                    CurJobItem.CurrentNodeItem.LastFolderScanStarted
            ' CurNode keeps the node finished here, because CurrentNodeItem is read again after
            ' StartParentSubfolder and the end of this routine updates CurNode, not that node.
            Dim CurNode As NodeItem = CurJobItem.CurrentNodeItem
            DirLevel -= 1
            CurJobItem.StartParentSubfolder()
            g_ActiveNode = CurJobItem.CurrentNodeItem
            ProcessDirsOnly = True
            If SyncRunMode <> SyncRunModes.Synchronize Then
                Dim PNode As NodeItem = CurJobItem.CurrentNodeItem.ParentNodeItem
                If PNode IsNot Nothing Then
                    For iRoot As Int32 = 1 To CurJobItem.Roots.Count
                        If PNode.CacheEntryByRoot(iRoot) IsNot Nothing Then
                            With Hist(iRoot)
                                ' A DirAction above Delete4 and no higher than AutoResurrect9
                                ' replaces a cached Skip2 FileAction.
                                If .DirAction > SyncActions.Delete4 AndAlso
                                    PNode.CacheEntryByRoot(iRoot).FileAction = SyncActions.Skip2 AndAlso
                                    (.DirAction <= SyncActions.AutoResurrect9) Then _
                                    PNode.CacheEntryByRoot(iRoot).FileAction = .DirAction
                                ' Any remaining mismatch between the cached FileAction and either
                                ' Hist action marks the parent cache entry ReScan12.
                                If PNode.CacheEntryByRoot(iRoot).FileAction <> .DirAction OrElse
                                    PNode.CacheEntryByRoot(iRoot).FileAction <> .FileAction Then _
                                    PNode.CacheEntryByRoot(iRoot).FileAction = SyncActions.ReScan12
                            End With
                        End If
                    Next
                End If
            End If

            ' ReadFiles mode queues no requests for this folder.
            If SyncRunMode <> SyncRunModes.ReadFiles Then
                Dim CurRq As FileTaskRequest = Nothing
                For iRoot As Int32 = 1 To CurJobItem.Roots.Count
                    If CurJobItem.Roots(iRoot).IsFolderValid Then
                        With Hist(iRoot)
                            Select Case .DirAction
                                Case SyncActions.ScanDeleteTreeBreak7, SyncActions.ScanDeleteTreeNoBreak8
                                    ' A delete-tree action with no recorded AlterDate (zero) is
                                    ' cancelled to NoAction instead of being queued.
                                    If .AlterDate = 0L Then
                                        .DirAction = SyncActions.NoAction
                                    Else

                                        ActnRuleNum = CurJobItem.CurrentNodeItem.CacheEntryByRoot(iRoot).RuleNumber
                                        ' A request is built only when the folder exists under the
                                        ' root path, SubDir and ActnFileName, and
                                        ' CreateFileTaskRequest reports success.
                                        If CurJobItem.Roots(iRoot).DirExists(CurJobItem.Roots(iRoot).Path & CurJobItem.SubDir & ActnFileName) AndAlso
                                            CreateFileTaskRequest(CurRq, TriggerRequest, 3, iRoot, ActnFileName,
                                                                  ActnFlags, "") Then
                                            ' Clears AllChildren on the request built for this
                                            ' folder.
                                            CurRq.Flags = CurRq.Flags And Not FileTaskRequest.RequestFlags.AllChildren
                                        End If
                                    End If
                            End Select
                        End With
                    End If
                Next
                ' One CurRq is carried through the whole root loop and handled once after it.
                If CurRq IsNot Nothing Then
                    If SyncRunMode = SyncRunModes.CreateLog Then
                        Dim ArchiveVersions As Int32 = 0
                        ' Archive versions are counted only for an archive source root; with iSrc
                        ' at zero the preview gets 0.
                        If iSrc <> 0 AndAlso CurJobItem.Roots(iSrc).IsArchiveRoot Then _
                            ArchiveVersions = CurJobItem.CurrentNodeItem.NumArchiveVersions(iSrc)
                        WritePreviewRecord(CurRq, ArchiveVersions)
                    Else
                        ' Processing is deferred two seconds from now, in UTC, before the request
                        ' is split and queued.
                        CurRq.WhenToProcess = DateTime.UtcNow.AddSeconds(2)
                        SplitAndQueueRequest(CurRq)
                    End If
                End If
                CurRq = Nothing
            End If
            ' SubHasActions follows whether the current node has subfolders, set or cleared each
            ' time.
            If CurJobItem.CurrentNodeItem.HasSubfolders Then
                ActnFlags = ActnFlags Or FileTaskRequest.FileActionsFlags.SubHasActions
            Else
                ActnFlags = ActnFlags And Not FileTaskRequest.FileActionsFlags.SubHasActions
            End If
            ' When a path was lost or any root is invalid, the scan is not recorded as completed;
            ' a NextArchiveThin of exactly 12/31/2099 moves to 1/1/2100 and any other value is
            ' left as is.
            If g_PathLostOnCurrentJournalItem OrElse
                CurJobItem.Roots.Count <> CurJobItem.Roots.NumValidPaths Then
                If CurNode.NextArchiveThin = #12/31/2099# Then CurNode.NextArchiveThin = #1/1/2100#
            Else
                CurNode.LastCompletedFolderScanStarted = CurNode.LastFolderScanStarted
            End If
            ' ScanCompleted gets True only when the trigger's primary file name is "*".
            CurNode.ScanCompleted(TriggerRequest.PrimaryFileName = "*")
            PurgeSelfGenFilters(False)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, MELRADEX_Msg(432), "")
            Throw
        Finally
            ' Runs in Finally, so a folder scan is counted even when completing it failed.
            If TriggerRequest.IsFolderScan Then cProgress.IncrementFolderScans()
            cMELRADEX.MELRADEX_RoutinePop(rc)
        End Try
    End Sub

    ''' <summary>
    ''' Load Hist record for each root from node cache.
    ''' </summary>
    Private Sub LoadHistFromNodeCache(ByVal ParentNode As NodeItem)
        Const hSP As Int32 = -2
        Dim rc As Int32 = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.LoadHistFromNodeCache", hSP)
        Try
            ' Clears the Actn* fields so values from an earlier folder do not carry over when no
            ' root has a live row.
            ActnFileActionsRow = Nothing
            ActnRuleNum = 0
            ActnSaveHistory = False
            ActnArchiveVersion = 0
            ActnMethod = RuleMethods.None0
            ActnFlags = 0
            For iRoot As Int32 = 1 To CurJobItem.Roots.Count
                With Hist(iRoot)
                    ' Flags from every root's cache entry are OR'd together, but a live row later
                    ' overwrites ActnFlags outright, so root 2's row flags replace whatever roots
                    ' 1 and 2 had OR'd in.
                    ActnFlags = ActnFlags Or ParentNode.CacheEntryByRoot(iRoot).ActnFlags
                    ' Overwritten for each root, so after the loop it holds the last root's row,
                    ' which can be Nothing even when an earlier root had one.
                    ActnFileActionsRow = ParentNode.CacheEntryByRoot(iRoot).FileActionsRow
                    If ActnFileActionsRow IsNot Nothing Then
                        ' Deleted or detached rows are dropped from the cache along with their
                        ' history row, since reading fields of a deleted DataRow throws.
                        If ActnFileActionsRow.RowState = DataRowState.Deleted OrElse
                            ActnFileActionsRow.RowState = DataRowState.Detached Then
                            ActnFileActionsRow = Nothing
                            ParentNode.CacheEntryByRoot(iRoot).FileActionsRow = Nothing
                            ParentNode.CacheEntryByRoot(iRoot).FileHistoryRow = Nothing
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg(
                                    "Removing actions and history from cache due to row already deleted.", True, True)
                        Else
                            ActnRuleNum = ActnFileActionsRow.RuleNumber
                            ActnSaveHistory = ActnFileActionsRow.SaveHistory
                            ActnArchiveVersion = ActnFileActionsRow.ArchiveVersion
                            ActnMethod = CType(ActnFileActionsRow.Method, RuleMethods)
                            ActnFlags = CType(ActnFileActionsRow.Flags, FileTaskRequest.FileActionsFlags)
                        End If
                    End If
                    .AccessDate = ParentNode.CacheEntryByRoot(iRoot).AccessDate
                    .AlterDate = ParentNode.CacheEntryByRoot(iRoot).AlterDate
                    .ArchiveSelVer = ParentNode.CacheEntryByRoot(iRoot).ArchVersion
                    .ArchiveType = ParentNode.CacheEntryByRoot(iRoot).ArchiveType
                    .Attr = ParentNode.CacheEntryByRoot(iRoot).Attr
                    .CreateDate = ParentNode.CacheEntryByRoot(iRoot).CreateDate
                    ' Per-folder working values (Differ, ErrorCount, security write flags) are
                    ' reset rather than copied from the cache.
                    .Differ = FileDifferences.None0
                    .DirAction = ParentNode.CacheEntryByRoot(iRoot).DirAction
                    .EntryCreateTime = ParentNode.CacheEntryByRoot(iRoot).EntryCreateTime
                    .ErrorCount = 0
                    .FileAction = ParentNode.CacheEntryByRoot(iRoot).FileAction
                    .FileHistoryRow = ParentNode.CacheEntryByRoot(iRoot).FileHistoryRow
                    .FileName = ParentNode.CacheEntryByRoot(iRoot).FileName
                    .FileSize = ParentNode.CacheEntryByRoot(iRoot).FileSize
                    .Flags = ParentNode.CacheEntryByRoot(iRoot).HistFlags
                    .OrigAttr = ParentNode.CacheEntryByRoot(iRoot).OrigAttr
                    .OrigDate = ParentNode.CacheEntryByRoot(iRoot).OrigDate
                    .OrigDirAction = ParentNode.CacheEntryByRoot(iRoot).OrigDirAction
                    .OrigFileAction = ParentNode.CacheEntryByRoot(iRoot).OrigFileAction
                    .WriteSecurity = False
                    .WriteSecurityAfter = False
                    With CurJobItem.Roots(iRoot)
                        ' NoScanSubDir is cleared once SubDir no longer starts with it: with
                        ' "A\B\" and SubDir "A\C\", Left gives "A\C\" and the value is cleared.
                        If Len(.NoScanSubDir) > 0 AndAlso Left(CurJobItem.SubDir, Len(.NoScanSubDir)) <>
                            .NoScanSubDir Then
                            .NoScanSubDir = ""
                        End If
                    End With
                End With
            Next
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rc)
        End Try
    End Sub

    ''' <summary>
    ''' Prepare the job set to synchronize from a previously collected preview.
    ''' </summary>
    Friend Function SyncUsingPreview() As Boolean
        Const hSP As Int32 = -2
        ' Declared outside the Try so the Finally can pop whatever was pushed.
        Dim rc As Int32
        Try
            rc = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.SyncUsingPreview", hSP)
            ' Clears any termination request left from the preview run.
            cMELRADEX.MELRADEX_TerminateProgram = False

            If cProgress.TimerPreview IsNot Nothing Then cProgress.TimerPreview.StopTimer()
            JobSet.BytesDeleted = 0
            Try
                cSyncCommon.LockTables.WaitOne()
                ' Runs the DelJobLogByExecId stored procedure for the current ExecId under the
                ' table lock, with a 600 second timeout.
                cAdoNet.ExecuteCmd("DelJobLogByExecId", CommandType.StoredProcedure, 600,
                                   New Object() {cSyncCommon.ExecId}, New String() {"@paramExecId"}, Nothing, False)
            Catch ex As Exception
                Throw
            Finally
                cSyncCommon.LockTables.ReleaseMutex()
            End Try
            SyncRunMode = SyncRunModes.Synchronize
            ' Status moves to Executing only while it is below Complete, so a finished or error
            ' status is kept.
            If cSyncCommon.SyncStatus < SyncStsTypes.Complete Then cSyncCommon.SyncStatus = SyncStsTypes.Executing
            ' A standalone relation initialises from StandAloneRelId, any other object type from
            ' ScheduleId; a failed initialisation returns False.
            If SyncObjType = SyncObjectTypes.Relation Then
                If Not JobSet.InitializeRelSet(StandAloneRelId, True, False, Nothing) Then Return False
            Else
                If Not JobSet.InitializeRelSet(cSyncCommon.ScheduleId, True, False, Nothing) Then Return False
            End If
            ' The change journal is turned off for every non-Nothing job in the set.
            For iRel As Int32 = 1 To JobSet.Count
                If JobSet(iRel, False) IsNot Nothing Then _
                    JobSet(iRel, False).UseChangeJournal = False
            Next
            CurJobItem = JobSet(1, False)
            SyncRunMode = SyncRunModes.Synchronize
            If cSyncCommon.SyncStatus < SyncStsTypes.Complete Then cSyncCommon.SyncStatus = SyncStsTypes.Executing
            cProgress.StartJob()
            ' One progress step per job in the set.
            cProgress.StepCount = JobSet.Count
            cProgress.StartInitTask(MELRADEX_Msg(3469), False, True)
            cProgress.CheckIfStatusTimerIsNeeded()
            Return True
        Catch ex As Exception
            ' After notifying, the job is cancelled with ErrorComplete and the function falls
            ' through to return False.
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            cSyncWatch.CancelJob(SyncStsTypes.ErrorComplete)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rc)
        End Try
    End Function

End Module
