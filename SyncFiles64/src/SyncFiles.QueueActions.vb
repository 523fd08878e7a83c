Imports MELRADEXEnumLib.MELRADEXEnums
Imports SyncCommonLib.SyncCommon
Imports DorleTra.MELRADEXCommon
Imports ZendaTec

Partial Module SyncFiles

#Region "Properties and Methods"
#Region "Process Sync Actions"

    ''' <summary>
    ''' Decides, root by root, what each location needs for the queued item and queues the resulting
    ''' requests. Every Exit Try still runs the Finally block. That block may checkpoint the
    ''' trigger, drop history, update the folder list or queue a scan of a new folder. The return
    ''' value is the alter date of the last copy request split, or the initial value if none was
    ''' split. RenameQueued is True only when a rename with a NewFileName was queued.
    ''' </summary>
    Private Function QueueActions(ByVal TriggerRequest As FileTaskRequest, ByVal NewFileName As String, ByRef RenameQueued As Boolean) As Date
        'This function moves through the historical information for the queued file. It adds the appropriate file involved in the history to the
        'action list.

        Dim SamplePos As Integer = 0

        Dim firstFolderCreateId As String = ""
        Dim firstFolderCreatePrimaryFileName As String = ""

        Dim RootCol() As Boolean
        Dim SplitDone As Boolean = False
        Dim DeleteAllowed As Boolean = True

        Dim updateFolderList As Boolean = False

        ' If no copy request is split, this initial value is returned unchanged.
        Dim lastAlterDate As New Date(599266080000000000) 'tracks the lastalterdate field of the history record that was written before SplitAndQueueRequest is called so that we can store it in the AlterDate field of the request if the request is deferred again.
        RenameQueued = False
        Try
            ' SamplePos must be kept for the matching pop in Finally.
            SamplePos = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.QueueActions", -2)

            cProgress.IncrementScanned(DirFound)


            'Delete the top level folder in all locations if it has no files
            If DirFound AndAlso CurJobItem.Roots.NumValidPaths = CurJobItem.Roots.Count Then

                'Only archive files have been created under this root folder
                Dim hasArchFiles As Boolean = False
                ' Roots and Hist are numbered from 1.
                For i As Integer = 1 To CurJobItem.Roots.Count
                    If Hist(i).AlterDate <> 0 Then
                        hasArchFiles = True
                        Exit For
                    End If
                Next

                ' Exit Try still runs Finally.
                If Not hasArchFiles AndAlso NodeItem.DeleteFolderIfMissing() Then
                    'delete of folder has been processed, move on to next action.
                    Exit Try
                End If
            End If

            'Determines if we should lock the transaction box
            cProgress.ConnectToSchedulerServers(False)

            ' iSrc of 0 means no source root, and Roots(iSrc) below needs a real index.
            If DirFound AndAlso iSrc <> 0 Then

                'Force a rescan of the destination ACLS if modifying security
                If ActnRuleNum > 0 Then
                    If CurJobItem.Rules(ActnRuleNum).Method = RuleMethods.ServerMergeOption OrElse CurJobItem.Rules(ActnRuleNum).Method = RuleMethods.ServerCustomMerge Then
                        MigrateNeededShares()
                    End If
                End If

                'For source of service based archive, make sure the compare returns the file do be deleted
                If CurJobItem.Roots(iSrc).IsArchiveRoot AndAlso CurJobItem.Roots(iSrc).ArchiveFileVersionNum = 0 AndAlso Hist(iSrc).DirAction = SyncActions.VerTrimPurgeOlder Then
                    cMELRADEX.MELRADEX_ErrClear()
                    cSyncCommon.LogEvent(EventSeverity.Info,
                        EventCategory.General,
                        MELRADEX_Msg(4504) & MELRADEX_Msg(4505),
                        New Date(599266080000000000),
                        CurJobItem.Roots(iSrc).PathFromRoot(True, True),
                        False,
                        CurJobItem.Roots(iSrc).ComServiceName,
                        False, 0, 0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(iSrc).PathNum,
                        CurJobItem.CurrentNodeItem(True, True),
                        "[" & CurJobItem.Roots(iSrc).ComService.DisplayName & "]" & CurJobItem.Roots(iSrc).PathFromRoot(True, True),
                        MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.eLogs)
                    For curRoot As Integer = 1 To CurJobItem.Roots.Count
                        Hist(curRoot).DirAction = SyncActions.CreatePassiveCopy
                    Next
                    Exit Try
                End If

            End If

            'If the file trigggering the action was a size filtered file, then delay processing until 
            'the correct size referece time
            If ActnFileSizeFiltered AndAlso (SyncRunMode = SyncRunModes.QueueSync OrElse SyncRunMode = SyncRunModes.Schedule) AndAlso SyncObjType = SyncObjectTypes.File Then
                'Check the cSyncWatch collection to see if interval has already been called for this size filter

                Dim curMaxSize As Int64 = 0
                ' The largest size across all roots picks the interval. For example, sizes 10 MB,
                ' 250 MB and 0 use the 250 MB interval.
                For curRoot As Integer = 1 To CurJobItem.Roots.Count
                    With Hist(curRoot)
                        If .FileSize > curMaxSize Then
                            curMaxSize = .FileSize
                        End If
                    End With
                Next

                Dim sizeInterval As Date = cSyncWatch.NextIntervalForSizeFilter(curMaxSize)
                ' A returned value equal to this same tick constant means an interval already
                ' covers this size, so the call only logs and stops.
                If sizeInterval = New Date(599266080000000000) Then
                    'Interval is already wathcing this file size
                    cSyncCommon.LogEvent(EventSeverity.Info,
                         EventCategory.FileSizeFilter,
                         MELRADEX_Msg(5672),
                         New Date(599266080000000000),
                         CurJobItem.SubDir & ActnFileName,
                         False,
                         CurJobItem.Roots(iSrc).ComServiceName,
                         False, 0, 0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(iSrc).PathNum,
                         CurJobItem.CurrentNodeItem(True, True),
                         CurJobItem.Roots(iSrc)(False) & CurJobItem.SubDir & ActnFileName,
                         MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.eLogs
                    )
                    Exit Try
                Else
                    'Interval has not yet fired, recreate action list with new interval
                    Dim newRequest As FileTaskRequest = TriggerRequest.Clone(False, False, False)
                    ' The clone is re-queued as a fresh Recreated change with no action and no
                    ' parent, to be processed again at the interval time.
                    With newRequest
                        .WhenToProcess = sizeInterval
                        .FileAction = FileTaskRequest.ActionRequests.SourceOnlyNoAction
                        .ChangeEvent = MELRADEXEnumLib.MELRADEXEnums.MonitorChangeEvents.Recreated
                        .Subfolder = CurJobItem.SubDir
                        .PrimaryFileName = ActnFileName
                        ' NodeItemId is the relative index, a pipe, then the upper-cased
                        ' subfolder, for example "3|DOCS\".
                        .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                        .ParentRequestId = Guid.Empty
                    End With
                    cSyncWatch.QueueRequestToDBQueue(newRequest, EventCategory.FileSizeFilterDeferred, False, New Date(599266080000000000), False)
                    Exit Try
                End If
            Else
                ' When the file is in use, the history is not written and the item is re-queued to
                ' try again 2 seconds later.
                If Not WriteFileHistory(TriggerRequest) Then
                    'file is still in use. Do not continue queue actions.
                    Dim newRequest As FileTaskRequest = TriggerRequest.Clone(False, False, False)
                    With newRequest
                        .WhenToProcess = Date.UtcNow.AddSeconds(2)
                        .FileAction = FileTaskRequest.ActionRequests.SourceOnlyNoAction
                        .ChangeEvent = MELRADEXEnumLib.MELRADEXEnums.MonitorChangeEvents.Recreated
                        .Subfolder = CurJobItem.SubDir
                        .PrimaryFileName = ActnFileName
                        .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                        .ParentRequestId = Guid.Empty
                    End With
                    cSyncWatch.QueueRequestToDBQueue(newRequest, EventCategory.FileInUse, False, New Date(599266080000000000), False)
                    Exit Try
                End If
            End If

            Dim rqst As FileTaskRequest = Nothing

            '++ Reinitialize the split list
            ReDim RootCol(CurJobItem.Roots.Count)

            ' Each pass builds at most one request in rqst, queues it, and starts over. A root is
            ' skipped once RootCol marks it. The loop ends on the first pass that leaves rqst as
            ' Nothing, so every branch that creates a request must also mark its root.
            Do
                rqst = Nothing

                For curRoot As Integer = 1 To CurJobItem.Roots.Count

                    If Not RootCol(curRoot) Then
                        If CurJobItem.Roots(curRoot).InvalidateRequested Then
                            CurJobItem.InvalidatePath(curRoot, True)
                        ElseIf Not CurJobItem.Roots(curRoot).IsFolderValid Then
                            'The root folder is unavailable. Place the mark to skip the root for now
                            RootCol(curRoot) = True 'Skip this root
                        ElseIf Not CurJobItem.Roots(curRoot).ComService.FileIOConnected Then

                            'Attempt to correct by reinitializing the communication connection before giving up
                            If CurJobItem.InvalidatePath(curRoot, True) Then Exit Try

                            'The com service for the root folder did not starts. Place the mark to skip the root for now
                            RootCol(curRoot) = True 'Skip this root

                        Else
                            'Disable Read for root which is not the source
                            If SyncRunMode = SyncRunModes.RealTime AndAlso iSrc <> 0 Then
                                ' In real-time runs, security copy is checked from the source to
                                ' every other root.
                                If Not curRoot = iSrc Then
                                    CanCopySecurity(iSrc, curRoot, False, False)
                                End If
                            End If

                            With Hist(curRoot)


                                'Inactive issue - This is a copy of the file that does not exist on a particular location. Update the DB history so that we know to put it 
                                'in the correct history table. 
                                If .DirAction = SyncActions.SkipDoNotProcess OrElse .DirAction = SyncActions.Inactive Then
                                    .DirAction = SyncActions.CreatePassiveCopy
                                End If

                                If .FileAction = SyncActions.SkipDoNotProcess Then
                                    Hist(curRoot).FileAction = SyncActions.CreatePassiveCopy
                                End If


                                Dim curSyncAction As SyncActions
                                ' For folders, the file action is used only for these four
                                ' actions; otherwise the folder action decides. VerAddNew is not
                                ' in the list, so for folders it comes only from DirAction.
                                If DirFound Then
                                    Select Case .FileAction
                                        Case SyncActions.SkipFlagged, SyncActions.SkipFileFilterExcluded, SyncActions.VerAddNewUp, SyncActions.VerPurgeAdd
                                            curSyncAction = .FileAction
                                        Case Else
                                            curSyncAction = .DirAction
                                    End Select
                                Else
                                    curSyncAction = .FileAction
                                End If


                                Select Case curSyncAction

                                    Case SyncActions.CreatePassiveCopy

                                        'Do nothing
                                    Case SyncActions.SkipNoAction, SyncActions.eNoOp

                                        'do nothing
                                    Case SyncActions.ObjectDeleted

                                        'Do nothing
                                    Case SyncActions.UpdateFromSource

                                        'Do nothing

                                    Case SyncActions.VerTrimPurgeOlder
                                        'Do nothing for now

                                    Case SyncActions.DeleteObject

                                        ' A folder delete is allowed only when the folder was
                                        ' found, the job has no archive roots, SecCopyChanges is
                                        ' not set and the rule allows truncate delete. When the
                                        ' folder was not found, the delete request is still
                                        ' created, but without the single-instance flag.
                                        If Not DirFound OrElse CurJobItem.HasArchiveRoots OrElse ((CurJobItem.Flags And MELRADEXEnumLib.MFTEnums.RelationFlags.SecCopyChanges) = MELRADEXEnumLib.MFTEnums.RelationFlags.SecCopyChanges) Then
                                            DeleteAllowed = False
                                        End If
                                        ' DeleteAllowed is never set back to True. Once one root
                                        ' or the rule rules out deletion, it stays off for later
                                        ' roots, later passes and the folder-list step in Finally.
                                        If DeleteAllowed Then
                                            DeleteAllowed = cRuleSet(ActnRuleNum).AllowTruncateDelete
                                        End If

                                        If Not DirFound OrElse DeleteAllowed Then

                                            If CreateFileTaskRequest(rqst, TriggerRequest, FileTaskRequest.ActionRequests.DeleteFolder, curRoot, ActnFileName, ActnFlags, "") Then
                                                If DirFound Then
                                                    ' Folder deletes where the folder still exists are
                                                    ' postponed 2 seconds.
                                                    rqst.WhenToProcess = Date.UtcNow.AddSeconds(2)
                                                End If
                                                'Delete everything if at least one file that should be deleted was deleted.
                                                If DeleteAllowed Then
                                                    ' Only the first action path for this root gets the
                                                    ' single-instance delete flag.
                                                    For ctr As Integer = 0 To rqst.ActionPaths.Length - 1
                                                        Dim actPath As ActionPath = rqst.ActionPaths(ctr)
                                                        If actPath.RootIndex = curRoot Then
                                                            actPath.Flags = actPath.Flags Or ActionPath.ActionPathFlags.MELRADEXIOAllowDeleteSingleInstance
                                                            Exit For
                                                        End If
                                                        actPath = Nothing
                                                    Next
                                                End If

                                                RootCol(curRoot) = True

                                                ' An FTP delete ends the pass after its own request.
                                                ' Roots after it are handled on the next pass of the
                                                ' Do loop, in a separate request.
                                                If CurJobItem.Roots(curRoot).IsFtp Then 'exit for if request is ftp
                                                    Exit For
                                                End If

                                            End If
                                        End If

                                    Case SyncActions.CreateTargetCopy, SyncActions.UpdateTarget, SyncActions.RenameTarget, SyncActions.PassiveRenameTarget

                                        'Create copy or place a new version
                                        If CurJobItem.Roots(curRoot).IsArchiveRoot AndAlso Len(ActnFileName) + 10 > 260 Then
                                            Hist(curRoot).FileAction = SyncActions.VerFaildAddLongName
                                            cSyncCommon.LogEvent(
                                                EventSeverity.Warning, EventCategory.VerAddLongName, MELRADEX_Msg(2434), New Date(599266080000000000), CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                False, CurJobItem.Roots(curRoot).ComServiceName, False, 0, 0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(curRoot).PathNum,
                                                CurJobItem.CurrentNodeItem(True, True),
                                                "[" & CurJobItem.Roots(curRoot).ComService.DisplayName & "]" & CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.eLogs
                                            )

                                        Else


                                            Select Case curSyncAction

                                                Case SyncActions.CreateTargetCopy, SyncActions.UpdateTarget

                                                    'Version History limitations for add new version 
                                                    Dim sigCopyAction As FileTaskRequest.ActionRequests
                                                    ' License limits are checked only for this product
                                                    ' category and only when some limit is configured.
                                                    ' Only limits 1 and 2 are compared, and only a
                                                    ' current value strictly above the total cancels the
                                                    ' job.
                                                    If cMELRADEX.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.ObjectMover Then
                                                        Dim limits As MELRADEXLicenseLib4.MELRADEXLicense.MELRADEX_LicenseSummary = cSyncLicense.cMELRADEXLicense.LicenseSummary(cMELRADEX.MELRADEX_ProductId)

                                                        If limits.Limit1Each > 0 OrElse limits.Limit1Total > 0 OrElse limits.Limit2Each > 0 OrElse limits.Limit2Total > 0 OrElse limits.Limit3Each > 0 OrElse limits.Limit3Total > 0 Then

                                                            'If a license limit is active we restrict the file sync
                                                            If limits.Limit1TotalCurrent > limits.Limit1Total Then
                                                                cMELRADEX.MELRADEX_ErrClear()
                                                                cSyncCommon.LogEvent(EventSeverity.Critical,
                                                                EventCategory.Licensing,
                                                                String.Format(MELRADEX_Msg(4377) & MELRADEX_Msg(4798), cMELRADEX.ProductName, cMELRADEX.MELRADEX_ByteCountToString(limits.Limit1Total), SyncObjTypeName),
                                                                New Date(599266080000000000), "", False, "", False, 0, 0, CurJobItem.Id, False, True, -1, -1, 0, "",
                                                                MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.eLicense)
                                                                cSyncWatch.CancelJob(SyncStsTypes.CanceledByScheduleExpiration)
                                                                Exit Try
                                                            End If

                                                            If limits.Limit2TotalCurrent > limits.Limit2Total Then
                                                                cMELRADEX.MELRADEX_ErrClear()
                                                                cSyncCommon.LogEvent(EventSeverity.Critical,
                                                                EventCategory.Licensing,
                                                                String.Format(MELRADEX_Msg(4379) & MELRADEX_Msg(4798), cMELRADEX.ProductName, cMELRADEX.MELRADEX_ByteCountToString(limits.Limit2Total), SyncObjTypeName),
                                                                New Date(599266080000000000), "", False, "", False, 0, 0, CurJobItem.Id, False, True, -1, -1, 0, "",
                                                                MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.eLicense)
                                                                cSyncWatch.CancelJob(SyncStsTypes.CanceledByScheduleExpiration)
                                                                Exit Try
                                                            End If
                                                        End If
                                                        limits = Nothing
                                                    End If

                                                    ' When the source no longer holds the file, the copy
                                                    ' is made from a target instead.
                                                    If (Hist(iSrc).FileAction = SyncActions.ObjectDeleted AndAlso Not DirFound) OrElse Hist(iSrc).DirAction = SyncActions.ObjectDeleted Then
                                                        'Skip this block if the action is a delete. We know this when the source has a file action of delete and the dir was not found, or the dir action is delete
                                                        sigCopyAction = FileTaskRequest.ActionRequests.TargetOnlyCopyFile 'File was already removed from the source; set to copy
                                                    Else
                                                        sigCopyAction = FileTaskRequest.ActionRequests.SourceTargetCopyFile 'source file is present, send copy file request
                                                    End If

                                                    If CurJobItem.Roots(curRoot).IsArchiveRoot Then
                                                        If Not DirFound Then
                                                            'We set this to indication that this is a passive version copy if the folder was deleted.
                                                            Hist(curRoot).ArchiveType = ArchInternalTypes.PassiveVersionCopy
                                                        Else
                                                            'We set this to indication that this is a version copy if the source folder has not been deleted
                                                            Hist(curRoot).ArchiveType = ArchInternalTypes.ArchVersionCopy
                                                        End If
                                                    End If

                                                    If CreateFileTaskRequest(rqst, TriggerRequest, sigCopyAction, curRoot, ActnFileName, ActnFlags, "") Then
                                                        RootCol(curRoot) = True
                                                        'Set the flags for the copy, so we don't then overwrite the security rights
                                                        SetCopyRequestFlags(rqst, rqst.ActionPaths(curRoot - 1), curRoot)
                                                        If (TriggerRequest.Flags And FileTaskRequest.RequestFlags.SecIsInherited) = FileTaskRequest.RequestFlags.SecIsInherited Then
                                                            'Secured as inherited file. Pass this information to latest copy that needs to be done
                                                            rqst.Flags = rqst.Flags Or FileTaskRequest.RequestFlags.SecInheritedCopy
                                                        End If
                                                    End If

                                                Case SyncActions.RenameTarget

                                                    Dim FileTaskAction As FileTaskRequest.ActionRequests = FileTaskRequest.ActionRequests.SourceOnlyRenameFile 'Default action. This could either be because we cannot proceed with a rename
                                                    'or because we cannot rename until we find a rule name.
                                                    If Len(NewFileName) > 0 Then
                                                        'This is a rename as a separate action. We know this when the NewFileName field is populated by the rule selection
                                                        FileTaskAction = FileTaskRequest.ActionRequests.SourceTargetRenameFile
                                                        RenameQueued = True

                                                    ElseIf iSrc > 0 AndAlso (Hist(curRoot).FileName <> Hist(iSrc).FileName) Then
                                                        'Trigger full copy action due to different file names
                                                        'This logic does not assume that the sync folders are the same path. 
                                                        NewFileName = CurJobItem.SubDir & Hist(iSrc).FileName
                                                        FileTaskAction = FileTaskRequest.ActionRequests.SourceTargetRenameFile
                                                    End If


                                                    If CreateFileTaskRequest(rqst, TriggerRequest, FileTaskAction, curRoot, ActnFileName, ActnFlags, NewFileName) Then
                                                        ' Security flags are set only for a source-only
                                                        ' rename. A source-target rename leaves them as
                                                        ' CreateFileTaskRequest set them.
                                                        If FileTaskAction = FileTaskRequest.ActionRequests.SourceOnlyRenameFile Then
                                                            'Set the flags for the copy, so we don't then overwrite the security rights
                                                            SetCopyRequestFlags(rqst, rqst.ActionPaths(curRoot - 1), curRoot)
                                                        End If
                                                        RootCol(curRoot) = True
                                                    End If

                                                Case SyncActions.PassiveRenameTarget

                                                    If CreateFileTaskRequest(rqst, TriggerRequest, FileTaskRequest.ActionRequests.TargetOnlyRenameFile, curRoot, ActnFileName, ActnFlags, "") Then
                                                        RootCol(curRoot) = True
                                                        'Set the flags for the copy, so we don't then overwrite the security rights
                                                        SetCopyRequestFlags(rqst, rqst.ActionPaths(curRoot - 1), curRoot)
                                                    End If

                                            End Select

                                        End If


                                    ' A flagged file ends the pass without marking RootCol, so
                                    ' roots after this one are not visited in this pass. If no
                                    ' earlier root produced a request, the Do loop ends here.
                                    Case SyncActions.SkipFlagged
                                        cMELRADEX.MELRADEX_ErrClear()

                                        With Hist(curRoot)
                                            If (.Flags And DontSyncFlag) <> 0 Then

                                                cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.NoActionNeeded, MELRADEX_Msg(424), New Date(599266080000000000), CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                                False, CurJobItem.Roots(curRoot).ComServiceName, False, 0, 0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(curRoot).PathNum,
                                                                CurJobItem.CurrentNodeItem(True, True),
                                                                "[" & CurJobItem.Roots(curRoot).ComService.DisplayName & "]" & CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                                MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.eErrors)

                                            ElseIf (.Flags And DontTransferFlag) <> 0 Then

                                                'Leave the file history alone or the sync will reload the file every time it runs, or the folder list will get re-written with a zero date

                                                cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.NoActionNeeded, MELRADEX_Msg(6162) & MELRADEX_Msg(6164), New Date(599266080000000000), CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                                False, CurJobItem.Roots(curRoot).ComServiceName, False, 0, 0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(curRoot).PathNum,
                                                                CurJobItem.CurrentNodeItem(True, True),
                                                                "[" & CurJobItem.Roots(curRoot).ComService.DisplayName & "]" & CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                                MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.eErrors)

                                            ElseIf (.Flags And DontDeleteFlag) <> 0 Then
                                                'If the file has already been deleted, then just remove the file from the file history
                                                'Else unmark for delete.  If the user wants the file deleted it will be marked again for deletion during the next sync
                                                cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.General, MELRADEX_Msg(425), New Date(599266080000000000), CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                                False, CurJobItem.Roots(curRoot).ComServiceName, False, 0, 0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(curRoot).PathNum,
                                                                CurJobItem.CurrentNodeItem(True, True),
                                                                "[" & CurJobItem.Roots(curRoot).ComService.DisplayName & "]" & CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                                MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.eLogs)

                                            Else
                                                Dim sMsg As String = MELRADEX_Msg(4796) & String.Format(MELRADEX_Msg(4797), .Flags.ToString)
                                                cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.General, sMsg, New Date(599266080000000000), CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                               False, CurJobItem.Roots(curRoot).ComServiceName, False, 0, 0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(curRoot).PathNum,
                                                               CurJobItem.CurrentNodeItem(True, True),
                                                               "[" & CurJobItem.Roots(curRoot).ComService.DisplayName & "]" & CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                               MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.eNone)
                                            End If
                                        End With
                                        Exit For

                                    Case SyncActions.SkipFileFilterExcluded

                                        If ActnRuleNum <> 0 Then
                                            cMELRADEX.MELRADEX_ErrClear()

                                            cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.FileFilterExcluded, MELRADEX_Msg(426), New Date(599266080000000000), CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                             False, CurJobItem.Roots(curRoot).ComServiceName, False, 0, 0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(curRoot).PathNum,
                                                             CurJobItem.CurrentNodeItem(True, True),
                                                             "[" & CurJobItem.Roots(curRoot).ComService.DisplayName & "]" & CurJobItem.Roots(curRoot).PathFromRoot(True, True),
                                                             MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.eLogs)

                                        End If
                                        ' iSrc is cleared for the rest of this call. Later
                                        ' real-time security checks and the preview version count
                                        ' then treat the job as having no source root.
                                        iSrc = 0 'The file extension filtered file should not be used as the source
                                        Exit For

                                    Case SyncActions.VerAddNew, SyncActions.VerPurgeAdd
                                        If curSyncAction = SyncActions.VerAddNew Then
                                            Hist(curRoot).ArchiveType = ArchInternalTypes.VerNew
                                        Else 'Purge-Add
                                            Hist(curRoot).ArchiveType = ArchInternalTypes.VerPurge
                                        End If
                                        ' ArchiveVersion is set on every archive-root path in the
                                        ' request, not only this root.
                                        If CreateFileTaskRequest(rqst, TriggerRequest, FileTaskRequest.ActionRequests.TargetOnlyNewVer, curRoot, ActnFileName, ActnFlags, "") Then

                                            'set action history flags
                                            For Each actPath As ActionPath In rqst.ActionPaths
                                                If CurJobItem.Roots(actPath.RootIndex).IsArchiveRoot Then
                                                    'Normal archive operations do not know what the archive number is until this point. Set it here
                                                    actPath.ArchiveVersion = Hist(actPath.RootIndex).ArchiveSelVer
                                                    actPath.Flags = actPath.Flags Or ActionPath.ActionPathFlags.MELRADEXIOArchiveOpMatchName
                                                End If
                                            Next
                                            RootCol(curRoot) = True

                                        End If
                                    Case SyncActions.VerAddNewUp
                                        Hist(curRoot).ArchiveType = ArchInternalTypes.ArchVersionCopy
                                        If CreateFileTaskRequest(rqst, TriggerRequest, FileTaskRequest.ActionRequests.SourceTargetNewVer, curRoot, ActnFileName, ActnFlags, "") Then

                                            'Set the flags for the copy, so we don't then overwrite the security rights
                                            SetCopyRequestFlags(rqst, rqst.ActionPaths(curRoot - 1), curRoot)
                                            'set action history flags
                                            For Each actPath As ActionPath In rqst.ActionPaths
                                                If CurJobItem.Roots(actPath.RootIndex).IsArchiveRoot Then
                                                    'Normal archive operations do not know what the archive number is until this point. Set it here
                                                    actPath.ArchiveVersion = Hist(actPath.RootIndex).ArchiveSelVer
                                                    actPath.Flags = actPath.Flags Or ActionPath.ActionPathFlags.MELRADEXIOArchiveOpMatchName
                                                End If
                                            Next
                                            RootCol(curRoot) = True

                                        End If

                                    Case SyncActions.DeleteAndSecure

                                        Hist(curRoot).ArchiveType = ArchInternalTypes.VerDeleteBackup
                                        If CreateFileTaskRequest(rqst, TriggerRequest, FileTaskRequest.ActionRequests.DeleteAndSecure, curRoot, ActnFileName, ActnFlags, "") Then
                                            RootCol(curRoot) = True
                                            'Set the flags for the copy, so we don't then overwrite the security rights
                                            SetCopyRequestFlags(rqst, rqst.ActionPaths(curRoot - 1), curRoot)

                                        End If

                                    Case Else

                                        ' The exception passes through Catch, which attaches it
                                        ' and rethrows, and Finally still runs.
                                        Throw New ApplicationException("Unrecognized SyncAction code")


                                End Select


                            End With
                        End If
                    End If
                Next

                If rqst IsNot Nothing Then

                    'End of Do Loop processing


                    If rqst.FileAction = FileTaskRequest.ActionRequests.SourceTargetRenameFile OrElse rqst.FileAction = FileTaskRequest.ActionRequests.SourceOnlyRenameFile OrElse
                        rqst.FileAction = FileTaskRequest.ActionRequests.SourceTargetNewVer OrElse rqst.FileAction = FileTaskRequest.ActionRequests.DeleteAndSecure Then

                        rqst.ActionPaths(rqst.SourcePathIdx).ActionResult = ActionPath.ActionResults.Unknown
                        rqst.SourcePathIdx = -1 'Reset so SPIIO is forced to find source location using the action flags and security rights of each root
                    End If

                    ' Preview only writes a record; SplitDone stays False, and Finally skips its
                    ' preview-excluded steps.
                    If SyncRunMode = SyncRunModes.Preview Then
                        Dim pendingAddVersionCtr As Integer = 0
                        If iSrc <> 0 AndAlso CurJobItem.Roots(iSrc).IsArchiveRoot Then
                            pendingAddVersionCtr = CurJobItem.CurrentNodeItem.NumArchiveVersions(iSrc)
                        End If
                        WritePreviewRecord(rqst, pendingAddVersionCtr)
                    Else

                        '++ Write the request
                        If Not SplitDone AndAlso Not rqst.IsFolder AndAlso cQueueMgr.RequestAlreadyExists(rqst) Then
                            'postpone any other active requests for this file to re-run 10 seconds after the earliest retry sample 
                            'Resolves: Failed copy/create or delete actions
                            rqst.WhenToProcess = Date.UtcNow.AddSeconds(10)
                            rqst.FileRetriesAttempted += 1
                            cSyncWatch.QueueRequestToDBQueue(rqst, EventCategory.SyncProcessHeld, False, New Date(599266080000000000), False)
                            cSyncWatch.WriteQueueTableItems()
                            Exit Do
                        Else
                            'found folder create request. 
                            If rqst.IsFolder AndAlso rqst.FileAction = FileTaskRequest.ActionRequests.SourceTargetCopyFile AndAlso Len(firstFolderCreateId) = 0 Then
                                'First folder
                                For Each actPath As ActionPath In rqst.ActionPaths
                                    If actPath.ActionResult = ActionPath.ActionResults.ActionRequired AndAlso actPath.SuperOpenParams.CurLastWriteTime = 0 Then
                                        firstFolderCreateId = rqst.NodeItemId
                                        firstFolderCreatePrimaryFileName = rqst.PrimaryFileName
                                        Exit For
                                    End If
                                Next
                            End If

                            'Set the date of the request so as not to damage the later files.
                            If rqst.IsCopyAction Then
                                ' lastAlterDate takes the later of the source's last-write and new
                                ' creation times, both FILETIME values in UTC. For example, last
                                ' write 10:00 and creation 10:05 give 10:05.
                                Dim srcPath As ActionPath = rqst.ActionPaths(rqst.SourcePathIdx)
                                lastAlterDate = Date.FromFileTimeUtc(srcPath.SuperOpenParams.CurLastWriteTime)
                                If srcPath.SuperOpenParams.NewCreationTime > srcPath.SuperOpenParams.CurLastWriteTime Then
                                    'change the timestamp on the request
                                    lastAlterDate = Date.FromFileTimeUtc(srcPath.SuperOpenParams.NewCreationTime)
                                End If
                                srcPath = Nothing
                            End If


                            SplitAndQueueRequest(rqst)
                            ' Once set, later passes skip the duplicate check, and Finally neither
                            ' checkpoints the trigger nor drops history.
                            SplitDone = True

                        End If

                    End If
                End If


            Loop While rqst IsNot Nothing

            ' This runs only outside preview, only when a first folder create was found and only
            ' when the job has archive roots. Completed tasks are processed and history is saved
            ' on each turn so the create can finish. The wait stops after 30 seconds or as soon as
            ' any root stops being valid.
            If Len(firstFolderCreateId) > 0 AndAlso Not SyncRunMode = SyncRunModes.Preview AndAlso CurJobItem.HasArchiveRoots Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Waiting for folder create to finish. ", True, True)
                End If
                Dim holdExpire As Date = Date.UtcNow.AddSeconds(30)
                While cQueueMgr.FileInUse(firstFolderCreateId, firstFolderCreatePrimaryFileName)
                    'Move any new file tasks that need to be processed through the processcompleted file tasks routine.
                    ProcessCompletedFileTasks(CurJobItem.CurrentNodeItem.NodeItemId)
                    SaveHistoryTables(False, False, 0)
                    If Date.UtcNow > holdExpire OrElse CurJobItem.Roots.NumValidPaths <> CurJobItem.Roots.Count Then
                        Exit While
                    End If
                    cMELRADEX.MELRADEX_Sleep(60, False)

                End While

            End If


        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally

            ' When nothing was split, the trigger is checkpointed so the same queue item is not
            ' run again. Folders and folder scans are excluded.
            If Not SplitDone AndAlso Not SyncRunMode = SyncRunModes.Preview AndAlso Not TriggerRequest.IsFolder AndAlso Not TriggerRequest.IsFolderScan Then
                'Checkpoint the queue items so we don't run throught them again. Do this until the sync fully completed
                cSyncWatch.CheckpointRequest(TriggerRequest, True)
            End If

            'Archive file that is currently being written should be deleted from the Queue table        
            If Not SplitDone AndAlso Not SyncRunMode = SyncRunModes.Preview AndAlso Not SyncRunMode = SyncRunModes.Schedule Then
                ' History is dropped only when nothing was split, a row exists and the folder is
                ' no longer found. This happens only outside preview and schedule runs, and only
                ' when history is not being saved or there is no rule.
                If Not ActnSaveHistory OrElse ActnRuleNum = 0 Then
                    'If there is no split request that has been processed then delete the folder history for the current request.
                    If (Not ActnFileActionsRow Is Nothing) AndAlso (Not DirFound) Then 'Folder no longer present. Default to an Active selection to be removed

                        DeleteDBHistory(False)
                    End If
                End If
            End If


            ' The folder is kept in the folder list if any valid root with an AlterDate has a
            ' non-delete action, or if SecCopyChanges is set. Otherwise it is removed. This step
            ' is skipped entirely once DeleteAllowed has gone False.
            If DirFound AndAlso Not SyncRunMode = SyncRunModes.Preview Then
                'determine if the sub folder list row updates are required using the same logic that updated the history. 

                If DeleteAllowed Then
                    For curRoot As Integer = 1 To CurJobItem.Roots.Count
                        With Hist(curRoot)

                            If CurJobItem.Roots(curRoot).IsValid AndAlso .AlterDate <> 0 Then
                                'Active version of folder may or may not be present depending on what that location is
                                If .DirAction <> SyncActions.DeleteObject OrElse ((CurJobItem.Flags And MELRADEXEnumLib.MFTEnums.RelationFlags.SecCopyChanges) = MELRADEXEnumLib.MFTEnums.RelationFlags.SecCopyChanges) Then
                                    'copy operation
                                    updateFolderList = True
                                    Exit For
                                End If
                            End If
                        End With
                    Next

                    If Not updateFolderList Then
                        CurJobItem.CurrentNodeItem.RemoveFromFolderList(ActnFileName)
                    End If
                End If
            End If

            ' This runs from Finally, so it also runs after an exception. firstFolderCreateId is
            ' only ever set outside preview.
            If Len(firstFolderCreateId) > 0 AndAlso TriggerRequest.IsFolder AndAlso Not TriggerRequest.IsFolderScan Then
                'A full copy attempted for all folders under this folder
                If TriggerRequest.InQueueTable OrElse CBool(TriggerRequest.Flags And FileTaskRequest.RequestFlags.SecInheritedCopy) OrElse CBool(TriggerRequest.MonReason And SyncCommonLib.SyncCommon.MonitorReasons.SingleLocFolderCreate) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Generating scan of new folder.", True, True)
                    Dim newRequest As FileTaskRequest = TriggerRequest.Clone(False, False, False)
                    With newRequest
                        .WhenToProcess = Date.UtcNow.AddSeconds(4)
                        .FileAction = FileTaskRequest.ActionRequests.SourceOnlyNoAction
                        .Flags = .Flags Or FileTaskRequest.RequestFlags.FullScanReattempt
                        .ChangeEvent = MELRADEXEnumLib.MELRADEXEnums.MonitorChangeEvents.Recreated
                        ' For example, Subfolder "Docs\" with PrimaryFileName "New" gives
                        ' "Docs\New\" scanned with "*".
                        .Subfolder = TriggerRequest.Subfolder & TriggerRequest.PrimaryFileName & "\"
                        .PrimaryFileName = "*"
                        .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                        .FileRetriesAttempted = 1
                        ' File IDs and journal numbers are cleared so the scan request does not
                        ' carry the trigger's values.
                        For Each Path As ZendaTec.ActionPath In .ActionPaths
                            Path.FRN = New ZendaTec.FRN() With {.FRN1 = 0, .FRN2 = 0}
                            Path.USN = 0
                        Next
                    End With
                    cSyncWatch.QueueRequestToDBQueue(newRequest, EventCategory.NewFolder, False, New Date(599266080000000000), False)
                End If
            End If

            ' The pop is in Finally so it runs on every exit, including a rethrown exception.
            cMELRADEX.MELRADEX_RoutinePop(SamplePos)
        End Try

        Return lastAlterDate

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Keeps what the preview would do for Request as rows of the Preview table: one for each
    ''' path that needs an action other than the source's (or one for the source alone), with the
    ''' state of the file on its source and destination roots, numbered in the order found. The
    ''' preview console lists them and a run from the preview queues them; they are written with the
    ''' table's next update.
    ''' </summary>
    Private Sub WritePreviewRecord(ByVal Request As FileTaskRequest, ByVal NumVersions As Integer)
        Static EventId As Integer
        Dim DestRoots As New List(Of Integer)
        For IdxPath As Integer = 0 To Request.ActionPaths.Length - 1
            If IdxPath <> Request.SourcePathIdx AndAlso Request.ActionPaths(IdxPath) IsNot Nothing AndAlso
                    Request.ActionPaths(IdxPath).ActionResult = ActionPath.ActionResults.ActionRequired Then DestRoots.Add(IdxPath + 1)
        Next
        If DestRoots.Count = 0 Then DestRoots.Add(0)
        For Each iDst As Integer In DestRoots
            Dim Row As SyncDBLib.DBTables.PreviewRow = cSyncDBAccess.Tables.Preview.NewPreviewRow
            EventId += 1
            With Row
                .ScheduleId = cSyncCommon.ScheduleId
                .RelationId = CurJobItem.Id
                .EventId = EventId
                .SourceRootIdx = CShort(iSrc)
                .OrigSourceRootIdx = CShort(iSrc)
                .DestRootIdx = CShort(iDst)
                .OrigDestRootIdx = CShort(iDst)
                .TriggerRootIdx = CShort(Request.TriggerPathIdx + 1)
                .NodeId = CurJobItem.CurrentNodeItem(True, True)
                .FileName = ActnFileName
                .FileAction = CByte(Request.FileAction)
                .OrigFileAction = .FileAction
                .Flags = ActnFlags
                .RuleNum = CShort(ActnRuleNum)
                .FileId = If(ActnFileActionsRow Is Nothing, 0, ActnFileActionsRow.FileId)
                .QID = If(Request.QID = Guid.Empty, "", Request.QID.ToString)
                .USN = If(Request.TriggerPathIdx >= 0, Request.ActionPaths(Request.TriggerPathIdx).USN.ToString, "")
                .NumVersions = CShort(NumVersions)
                .SourceModDate = PreviewDate(Hist(iSrc).AlterDate)
                .SourceCreateDate = PreviewDate(Hist(iSrc).CreateDate)
                .SourceAttr = Hist(iSrc).Attr
                .SourceFileSize = Hist(iSrc).FileSize
                .DestModDate = PreviewDate(Hist(iDst).AlterDate)
                .DestCreateDate = PreviewDate(Hist(iDst).CreateDate)
                .DestAttr = Hist(iDst).Attr
                .DestFileSize = Hist(iDst).FileSize
                .ArchiveFileVerNum = Hist(iDst).ArchiveFileVer
                .ArchiveSelVerNum = Hist(iDst).ArchiveSelVer
                .ArchiveType = CByte(Hist(iDst).ArchiveType)
                .FileHistoryFlags = CInt(Hist(iDst).Flags)
                .NewFileName = If(iDst > 0 AndAlso Len(Request.ActionPaths(iDst - 1).NewFileName) > 0, cMELRADEX.MELRADEX_GetFileFromPath(Request.ActionPaths(iDst - 1).NewFileName), "")
                .NewNodeId = .NodeId
                .ArchiveVerPrior = If(iDst > 0, Request.ActionPaths(iDst - 1).ArchiveVersionPrior, 0)
            End With
            cSyncDBAccess.Tables.Preview.AddPreviewRow(Row)
        Next
    End Sub

    ''' <summary>A file time as the Preview table keeps it: local time, 1/1/1900 for none.</summary>
    Private Function PreviewDate(ByVal FileTime As Long) As Date
        If FileTime = 0 Then Return #1/1/1900#
        Return Date.FromFileTime(FileTime)
    End Function

End Module
