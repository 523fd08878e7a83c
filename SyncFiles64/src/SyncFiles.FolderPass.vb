' Schedules folder-level work for the sync engine: one routine queues synthetic rename requests,
' one decides whether the current folder is descended into, and one queues a request unless its
' file is in use. GenerateRenameNewJrnl clones an incoming request into up to three rename
' requests. These cover the new name, the new folder's contents and, when archive roots exist or a
' rescan is forced, the old folder for deletes. ProcessFolderPass reads shared state such as
' ActnFlags, ActnRuleNum, ActnMethod, Hist and CurJobItem. It either sets up a new subfolder node
' and returns True, or queues the subfolder scan for later, or skips it. ProcessSQLJob either
' queues its request or cancels the job when the target file is in use.
Imports MELRADEXFileObj4
Imports sdmFileIO4
Imports sdmMsgMgrLib4
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXCommon.Enums
Imports MELRADEXDBLib4
Imports MELRADEXDBLib4.MELRADEXDBCallBack
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.MFTEnums
Imports MELRADEXLicenseLib4.MELRADEXLicense
Imports QuaroTo
Imports ValriRiaLib.ValriRia
Imports ZendaTec
Imports ZendaTec.FileTaskRequest
Imports FenraLia
Imports FenraLia.Sql
Imports FenraLia.SqlStmt
Imports MELRADEXNodeLib
Imports MELRADEXNodeLib.MELRADEXNode
Imports DorleTra.Registry
Imports SyncCommonLib
Imports SyncCommonLib.SyncCommon
Imports SyncDBLib.SyncDBSqlStmt
Imports SyncLicenseLib
Imports SyncLoggerLib
Imports SyncObjLib
Imports SyncObjSecurityLib
Imports SyncQMgrLib
Imports SyncResultLib
Imports SyncSettingsLib
Imports SyncUtilLib.SyncUtil
Imports QuaroTo.MELRADEXServerSet

Partial Module SyncFiles
    ''' <summary>
    ''' Queues rename requests that make the new name be rescanned, plus the new folder's contents
    ''' and, if needed, the old folder location. ftRequest is only read and cloned, never queued
    ''' itself. ForceOldFolderScan queues the old-folder request even when the job has no archive
    ''' roots.
    ''' </summary>
    Private Sub GenerateRenameNewJrnl(ByVal NewFileName As String, ByVal ftRequest As FileTaskRequest,
                                      Optional ByVal ForceOldFolderScan As Boolean = False)
        ' An empty NewFileName queues nothing.
        If Len(NewFileName) > 0 Then
            Dim ftNewRequest As FileTaskRequest
            'need to create a dummy jrnl record to force re-scan of new name collection
            ' when SPI_ReconstructPath is used
            ftNewRequest = ftRequest.Clone()
            With ftNewRequest
                ' The name-level request is due in 3 seconds, ahead of the 5-second folder
                ' requests queued below.
                .WhenToProcess = Date.UtcNow.AddSeconds(3)
                .FileAction = FileTaskRequest.ActionRequests.RenameObject
                .ChangeEvent = MonitorChangeEvents.Renamed
                ' Subfolder and PrimaryFileName are taken from NewFileName with the path helpers,
                ' so the request points at the new name instead of the original one.
                .Subfolder = cMELRADEX.MELRADEX_GetDirFromPath(NewFileName, True)
                .PrimaryFileName = cMELRADEX.MELRADEX_GetFileFromPath(NewFileName)
                ' The node key is IdxRel, a bar, then the upper-cased subfolder; for IdxRel 7 and
                ' Subfolder "Data\New\" it becomes "7|DATA\NEW\", so case differences in the path
                ' give the same key.
                .NodeItemId = $"{.IdxRel}|{ .Subfolder.ToUpperInvariant()}"
                ' Clearing ParentRequestId leaves the clone unlinked from the request it was
                ' copied from.
                .ParentRequestId = Guid.Empty
                ' File reference numbers and USN values are zeroed on every action path, so the
                ' queued request carries no identifiers from the original object.
                For Each AP As ActionPath In .ActionPaths
                    AP.FRN = New FRN() With {.FRN1 = 0, .FRN2 = 0}
                    AP.USN = 0
                Next
            End With
            ' Queued as a priority scan; the new name must be looked at again.
            cSyncWatch.QueueRequestToDBQueue(ftNewRequest, EventCategory.PriorityScan, True, #1/1/1900#, True)

            ' Only a folder rename needs its contents rescanned.
            If ftRequest.IsFolder Then

                'generate request for the files.
                ftNewRequest = ftRequest.Clone()
                With ftNewRequest
                    .WhenToProcess = Date.UtcNow.AddSeconds(5)
                    .FileAction = FileTaskRequest.ActionRequests.RenameObject
                    .ChangeEvent = MonitorChangeEvents.Renamed
                    ' The whole new path becomes the subfolder, with a trailing backslash, and the
                    ' name is the "*" wildcard, so the request covers everything inside the
                    ' renamed folder.
                    .Subfolder = cMELRADEX.MELRADEX_BackslashAtEnd(NewFileName)
                    .PrimaryFileName = "*"
                    .NodeItemId = $"{.IdxRel}|{ .Subfolder.ToUpperInvariant()}"
                    .ParentRequestId = Guid.Empty
                    For Each AP As ActionPath In .ActionPaths
                        AP.FRN = New FRN() With {.FRN1 = 0, .FRN2 = 0}
                        AP.USN = 0
                    Next
                End With
                cSyncWatch.QueueRequestToDBQueue(ftNewRequest, EventCategory.PriorityScan, True, #1/1/1900#, True)

                'if using archive roots, generate a folder delete for the old folder name
                If CurJobItem.HasArchiveRoots OrElse ForceOldFolderScan Then
                    ftNewRequest = ftRequest.Clone()
                    With ftNewRequest
                        .WhenToProcess = Date.UtcNow.AddSeconds(5)
                        .FileAction = FileTaskRequest.ActionRequests.RenameObject
                        .ChangeEvent = MonitorChangeEvents.Renamed
                        ' The original subfolder plus the original name gives the old folder path;
                        ' Subfolder "Data\" with PrimaryFileName "Old" becomes "Data\Old\".
                        .Subfolder &= .PrimaryFileName & "\"
                        .PrimaryFileName = "*"
                        .NodeItemId = $"{.IdxRel}|{ .Subfolder.ToUpperInvariant()}"
                        .ParentRequestId = Guid.Empty
                        For Each AP As ActionPath In .ActionPaths
                            AP.FRN = New FRN() With {.FRN1 = 0, .FRN2 = 0}
                            AP.USN = 0
                        Next
                    End With
                    ' Queued under CheckForDeletes instead of PriorityScan, since the old location
                    ' should now hold nothing.
                    cSyncWatch.QueueRequestToDBQueue(ftNewRequest, EventCategory.CheckForDeletes,
                                                     True, #1/1/1900#, True)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns True only after starting a new subfolder node for ActnFileName, raising DirLevel and
    ''' recording each root's folder existence. Every skip, and every deferred monitor-mode scan,
    ''' returns False.
    ''' </summary>
    Private Function ProcessFolderPass(ByVal TriggerRequest As FileTaskRequest, ByVal InitialFileEventCount As Integer,
                                       ByVal QueueSubfolderTime As Date) As Boolean
        Dim Copy1to1destFound As Boolean
        Dim PathsToProcess As Integer
        Dim UnNestFolders As Boolean

        ' False is set first so each early Exit Function below reports "not un-nested".
        ProcessFolderPass = False
        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
            cMELRADEX.cMELRADEXLog.InsertMsg("ProcessDirsOnly: FileActionsFlags.Actions=" &
                                   CBool((ActnFlags And FileActionsFlags.Actions) <> 0) &
                                   ", FileActionsFlags.RuleParent=" &
                                   CBool((ActnFlags And FileActionsFlags.RuleParent) <> 0) &
                                   vbCrLf & "ActnRuleNum=" & ActnRuleNum &
                                   ", SyncRunMode<>FromPreview=" & CBool(SyncRunMode <> SyncRunModes.FromPreview) &
                                   ", ChangeEvent=" & TriggerRequest.ChangeEvent.ToString &
                                   vbCrLf & "TriggerRequest.IsFolder=" & TriggerRequest.IsFolder &
                                   ", IsFolderScan=" & TriggerRequest.IsFolderScan &
                                   ", PrimaryFileName=" & TriggerRequest.PrimaryFileName &
                                   ", ActnMethod=" & ActnMethod.ToString &
                                   vbCrLf & "Path=" & CurJobItem.SubDir & ActnFileName, True)

        If TriggerRequest.IsFolder Then
            ' A folder rename already produced its own rescan requests, so un-nesting here is
            ' skipped.
            If m_GeneratedRename Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Skipping folder un-nest due to folder rename.", True)
                Exit Function
            ElseIf TriggerRequest.ChangeEvent = MonitorChangeEvents.Deleted OrElse
                        TriggerRequest.ChangeEvent = MonitorChangeEvents.ForcedDelete OrElse
                        TriggerRequest.ChangeEvent = MonitorChangeEvents.ForcedScan Then
                ' A delete, forced delete or forced scan of a folder under a multi-way rule jumps
                ' past the single-event check below and always reaches the flag tests.
                If ActnRuleNum > 0 AndAlso cRuleSet(ActnRuleNum).MultiWayRule Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Will un-nest for single folder event of multi-way folder delete.", True)
                    GoTo CheckFlags
                End If
            End If
            ' If a single folder event, don't un-nest Folder events, do this only for folder scans.
            If Not TriggerRequest.IsFolderScan AndAlso Not TriggerRequest.InQueueTable Then

                 'not a monitor event scan (from some user request) OR triggered by a non error, non monitor interrupt record
                If (TriggerRequest.MonReason And MonitorChangeEventsFlag.AllKnownEventsExcludingErrors) = 0 _
                        OrElse (TriggerRequest.MonReason And MonitorChangeEventsFlag.CommandCancel) _
                            = MonitorChangeEventsFlag.CommandCancel Then
                    ' Reached for a request that is neither a folder scan nor from the queue
                    ' table, and whose MonReason holds no known non-error event or holds
                    ' CommandCancel.
                    cMELRADEX.cMELRADEXLog.InsertMsg("No folder un-nesting because of single folder event.", True)
                    Exit Function
                End If

            End If
        End If

CheckFlags:

        ' Un-nesting is considered only when there are actions, the folder is a rule parent, or a
        ' rule is active; otherwise the function falls through with False.
        If (ActnFlags And FileActionsFlags.Actions) <> 0 OrElse
                (ActnFlags And FileActionsFlags.RuleParent) <> 0 OrElse
                ActnRuleNum > 0 Then
            ' DontScan is tested before UnNestDir, so it wins when both are set.
            If (ActnFlags And FileActionsFlags.DontScan) <> 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("ProcessDirsOnly: FileActionsFlags.DontScan triggering folder skip. ", True)
            ElseIf (ActnFlags And FileActionsFlags.UnNestDir) = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("ProcessDirsOnly: FileActionsFlags.UnNestDir=0 triggering folder skip. ", True)
            Else
                ' A SyncFolders rule that is not the rule parent marks the node to skip the folder
                ' instead of un-nesting it.
                CurJobItem.CurrentNodeItem.SkipProcessingFolder = (ActnMethod = RuleMethods.SyncFolders) _
                                                                  AndAlso (ActnFlags And FileActionsFlags.RuleParent) =
                                                                      0
                If CurJobItem.CurrentNodeItem.SkipProcessingFolder Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                            "ProcessDirsOnly: SkipProcessingFolder=" & CurJobItem.CurrentNodeItem.SkipProcessingFolder &
                            ", Folder skipped. ", True)
                Else
                    ' Wildcard names and delete events skip these direct checks and go on to the
                    ' path counting.
                    If Not TriggerRequest.PrimaryFileName.EndsWith("*") _
                        AndAlso TriggerRequest.ChangeEvent <> MonitorChangeEvents.ForcedDelete _
                        AndAlso TriggerRequest.ChangeEvent <> MonitorChangeEvents.Deleted Then
                        ' If any root's history shows the folder deleted or archived, its
                        ' subfolders must be walked, so the counting is bypassed.
                        For Idx As Integer = 1 To CurJobItem.Roots.Count
                            If Hist(Idx).DirAction = SyncActions.DeleteFolder OrElse Hist(Idx).DirAction = SyncActions.Archived Then
                                'folder delete then unnest must happen
                                cMELRADEX.cMELRADEXLog.InsertMsg("ProcessDirsOnly: Folder delete triggering subfolder scan. ", True)
                                GoTo UnNestFolder

                            End If
                        Next

                        If (TriggerRequest.ChangeEvent <> MonitorChangeEvents.Deleted) Then
                            ' Without a delete in the history, a single folder event, or an entry
                            ' named ".", ends here without un-nesting.
                            If TriggerRequest.IsFolder OrElse
                                TriggerRequest.PrimaryFileName = "." Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("ProcessDirsOnly: Folder event does not require unnesting. ", True)
                                Exit Function
                            End If
                        End If
                    End If
                    PathsToProcess = 0
                    Copy1to1destFound = False
                    For Idx As Integer = 1 To CurJobItem.Roots.Count
                        ' A flags value equal to Nothing means the Copy1to1DestPath bit is clear;
                        ' roots with the bit set are only noted in Copy1to1destFound and never
                        ' counted.
                        If (Hist(Idx).Flags And ActionPath.FileHistoryFlags.Copy1to1DestPath) = Nothing Then
                            'count the number of roots that have events to process
                            'second condition is true when current path changed
                            'from when folder event was queued
                            If (ActnFlags And FileActionsFlags.RuleParent) <> 0 Then
                                'any child folder source root triggers must be run down the entire rule
                                'so set PathsToProcess to the number of dest paths
                                'If this folder only triggered on dest path then pathstoprocess will be equal to 1
                                For RulNum As Integer = 1 To CurJobItem.Rules.Count
                                    ' For a rule parent, a root that is a destination of any
                                    ' Delete, ForcedMaster or Compare rule forces un-nesting at
                                    ' once.
                                    For DstRoot As Integer = 1 To CurJobItem.Rules(RulNum).NumDestRoots
                                        If Idx = CurJobItem.Rules(RulNum)(DstRoot) Then
                                            Select Case CurJobItem.Rules(RulNum).Method
                                                Case _
                                                    RuleMethods.Delete,
                                                    RuleMethods.ForcedMaster,
                                                    RuleMethods.Compare
                                                    cMELRADEX.cMELRADEXLog.InsertMsg("ProcessDirsOnly: Delete, Forced Master," &
                                                                           " or Compare triggered folder scan. ", True)
                                                    GoTo UnNestFolder
                                            End Select
                                        End If
                                    Next
                                Next
                            End If
                            ' Counts each root at most once, and only if it is a destination of
                            ' the active rule; with destination roots 2 and 3 and no 1:1 flags,
                            ' PathsToProcess ends at 2.
                            If ActnRuleNum <> 0 Then
                                For Idx2 As Integer = 1 To CurJobItem.Rules(ActnRuleNum).NumDestRoots
                                    If Idx = CurJobItem.Rules(ActnRuleNum)(Idx2) Then
                                        PathsToProcess += 1
                                        Exit For
                                    End If
                                Next
                            End If
                        ElseIf Not Copy1to1destFound Then
                            Copy1to1destFound = True

                        End If
                    Next
                    ' Only 1:1 destination roots remained, so there is nothing to walk.
                    If Copy1to1destFound AndAlso PathsToProcess = 0 Then
                        'only process a 1/1 dest path if the number of paths to
                        'process equals zero, cactus, never, if the system was
                        'already processing a 1/1 and a folder event triggers the unnest
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                            "ProcessDirsOnly: MissingFolder And PathsToProcess = 0 triggered folder skip. ", True)
                        Exit Function
                    End If
                    ' A rule parent goes on to un-nest even with no counted paths; any other
                    ' folder stops here.
                    If PathsToProcess = 0 AndAlso (ActnFlags And FileActionsFlags.RuleParent) = 0 Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                            "ProcessDirsOnly: PathsToProcess = 0 And FileActionsFlags.RuleParent = 0 triggered folder skip. ",
                            True)
                        Exit Function
                    End If
UnNestFolder:
                    ' With archiving on, a valid root whose history shows an existing directory
                    ' (AlterDate set, Directory attribute) being deleted sets UnNestFolders, which
                    ' also prevents the deferral below.
                    If (CurJobItem.Flags And JobItemFlags.ArchiveOption) <> 0 OrElse CurJobItem.HasArchiveRoots Then
                        For Idx As Integer = 1 To CurJobItem.Roots.Count
                            With Hist(Idx)
                                If CurJobItem.Roots(Idx).IsValid _
                                        AndAlso .AlterDate <> Nothing _
                                        AndAlso (.Attr And FileAttributes.Directory) <> Nothing _
                                        AndAlso .DirAction = SyncActions.DeleteFolder Then _
                                    UnNestFolders = True : Exit For
                            End With
                        Next
                    End If
                    ' In monitor mode, a folder scan is deferred when lock closes are pending,
                    ' self-generated events reach 10000, or QueueSubfolderTime has passed.
                    If SyncRunMode = SyncRunModes.Monitor AndAlso TriggerRequest.IsFolderScan AndAlso Not UnNestFolders AndAlso
                                (cQueueMgr.PendingLockCloses > 0 OrElse cQueueMgr.SelfGenChangeEventsCount >= 10000 OrElse Date.UtcNow > QueueSubfolderTime) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                            cMELRADEX.cMELRADEXLog.InsertMsg($"IsFolderScan={TriggerRequest.IsFolderScan}, " &
                                                   $"PendingLockCloses={cQueueMgr.PendingLockCloses:n0}, " &
                                                   $"SelfGenChangeEventsCount={cQueueMgr.SelfGenChangeEventsCount:n0}, " &
                                                   $"QueueSubfolderTime.ToLocalTime={QueueSubfolderTime.ToLocalTime}", True)
                        ' The current node is saved because StartNewSubfolder replaces it; it is
                        ' restored after the scan request is issued, and the function returns
                        ' False.
                        Dim CurrentNode As NodeItem
                        CurrentNode = CurJobItem.CurrentNodeItem
                        CurJobItem.StartNewSubfolder(ActnFileName)
                        ' The progress text shows how many scans are pending.
                        cProgress.StartInitTask(String.Format(MELRADEX_Msg(6705) & MELRADEX_Msg(6706), NodeItem.NumPendingScans))
                        CurJobItem.CurrentNodeItem.ScanRequest(TriggerRequest.Flags, True)
                        CurJobItem.CurrentNodeItem = CurrentNode
                        Exit Function
                    Else
                        ' The immediate path makes the new subfolder both the job's current node
                        ' and the global active node before going one level deeper.
                        CurJobItem.StartNewSubfolder(ActnFileName)
                        g_ActiveNode = CurJobItem.CurrentNodeItem
                        'dir level of zero is always the first sub called under a rule, and IntializeRules
                        'was called in this module
                        DirLevel += 1
                        For Idx As Integer = 1 To CurJobItem.Roots.Count
                            ' Each root's folder counts as tested, and as existing when its
                            ' history has an AlterDate; Nothing means it was absent.
                            CurJobItem.CurrentNodeItem.FolderInfoByPath(Idx).FolderTested = True
                            CurJobItem.CurrentNodeItem.FolderInfoByPath(Idx).FolderExists =
                                CBool(Hist(Idx).AlterDate <> Nothing)
                        Next
                        ProcessFolderPass = True

                    End If
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Queues SQLRequest unless its file is in use, in which case the job is cancelled with an
    ''' informational status.
    ''' </summary>
    Private Sub ProcessSQLJob(ByVal SQLRequest As FileTaskRequest)

        Dim RoutineHdl As Integer
        Try
            ' The routine handle is pushed here and popped in Finally, so the pop also runs on an
            ' early Exit Sub or an exception.
            RoutineHdl = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.ProcessSQLJob")

            ' In-use is checked by node key and primary file name.
            If cQueueMgr.FileInUse(SQLRequest.NodeItemId, SQLRequest.PrimaryFileName) Then
                'This file is in use.  This Job will be skipped.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("File is in use.  This Job will be skipped. ", True)
                ' The error state is cleared before the informational event is logged and the job
                ' is cancelled.
                cMELRADEX.MELRADEX_ErrClear()
                cSyncCommon.LogEvent(EventSeverity.Informational, EventCategory.Status, MELRADEX_Msg(6160) & MELRADEX_Msg(6161),
                                     #1/1/1900#, "", False, "", False, 0L, 0.0, g_CurRelationId, False, True, -1, -1, 0, "",
                                     AlertFilter_FilterTypes.SyncQueued)
                cSyncWatch.CancelJob(SyncStsTypes.Info)
                Exit Sub
            End If

            QueueFileTaskRequest(SQLRequest)

        Catch ex As Exception
            ' Exceptions are reported as critical and then rethrown, so callers still see the
            ' failure.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineHdl)
        End Try
    End Sub

End Module
