' Handles a file task request that has finished, along with each of its ActionPath results. It
' back-fills missing timestamps and reclassifies per-path results such as disconnects, remote
' failures, SQL protection jobs and sharing errors. It adds bytes and item counts to the job, the
' global JobSet and cProgress, and can write one JobStatistics row per path. While walking the
' paths it builds a single RetryTime and RetryEventCat, where cDateNull means no retry. Afterwards
' it decides whether all paths completed, may queue follow-up requests, writes history, logs
' per-path errors, and requeues the request when a retry time was set; any exception cancels the
' job, and the Finally block always runs its cleanup.
Imports SyncUtilLib.SyncUtil
Imports DorleTra.MELRADEXCommon
Imports ZendaTec
Imports SyncDBLib.SyncDBDataSet.FileHistoryDataTable
Imports MELRADEXEnumLib.WinAPIs
Imports ZendaTec.FileTaskRequest
Imports ZendaTec.MELRADEXFileRequest
Imports ZendaTec.MELRADEXFileRequest2
Imports MELRADEXEnumLib.MFTEnums
Imports MELRADEXEnumLib.MELRADEXEnums
Imports SyncCommonLib.SyncCommon


Partial Friend Module SyncFiles

#Region "Move/Unmove"

    ''' <summary>Processes the results of a completed file task request, updates statistics and queues any retries</summary>
    Friend Sub ProcessCompletedFileTask(ByVal ftRequest As FileTaskRequest, ByVal CurNodeItemId As String)
        ' The locals below carry state across every pass of the action-path loop. RetryTime stays
        ' cDateNull until some path asks for a retry. OpenRetriesIncrement and
        ' FileRetriesIncrement drop to zero after their first use, so one completion adds at most
        ' one open attempt and one file attempt to the request, however many paths fail.
        Dim intStep As Integer
        Dim PathRetryPending As Boolean
        Dim NodeStarted As Boolean
        Dim OpenPendingRetry As Boolean
        Dim RequestRemoved As Boolean
        Dim SourceBytes As Long
        Dim FileSizeTransmitted As Long
        Dim DeltaCompression As Single
        ' Set when a CopyFile request is downgraded to UpdatePathOnly for the rest of this call.
        ' Just before requeueing, the request is switched back to CopyFile so the retry does a
        ' full copy.
        Dim CopyPendingRetry As Boolean = False
        Dim OpenRetriesIncrement As Integer = 1
        Dim FileRetriesIncrement As Integer = 1
        ' Set when a path failed with a FileIONameNotAllowed error. It selects the branch at the
        ' end that queues a cloned request at once, instead of sending this request to the DB
        ' queue at RetryTime.
        Dim bRetryTimeSetting As Boolean = False
        ' Once a path sets this to SyncCancel, later exception categories no longer overwrite it,
        ' so SyncCancel sticks for the rest of the request.
        Dim RetryEventCat As EventCategory = EventCategory.None
        Dim IsVCoreLocal As Boolean
        Dim RetryTime As Date
        Dim AllDestPathsCompleted As Boolean
        Try
            ' The step returned here is popped in Finally. Finally also runs after the Exit Sub
            ' statements further down, so the routine trace stays balanced on every exit.
            intStep = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncFiles.ProcessCompletedFileTask", -2)
            ' CurJob is the job the request belongs to, found by IdxRel. Several later statements
            ' read the same item again through Globals.JobSet(ftRequest.IdxRel).
            Dim CurJob As JobItem = Globals.JobSet(ftRequest.IdxRel)

            ' Missing timestamps are filled in as a chain. Finish falls back to now, start to
            ' finish, queue to start, and journal start to queue. A request with no times at all
            ' therefore gets four equal UtcNow values and a TaskDuration of zero.
            If ftRequest.TaskFinishTime < MinIODate Then ftRequest.TaskFinishTime = Date.UtcNow
            If ftRequest.TaskStartTime < MinIODate Then ftRequest.TaskStartTime = ftRequest.TaskFinishTime
            If ftRequest.TaskQueueTime < MinIODate Then ftRequest.TaskQueueTime = ftRequest.TaskStartTime
            If ftRequest.JrnlStartTime < MinIODate Then ftRequest.JrnlStartTime = ftRequest.TaskQueueTime
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(ftRequest.ToString(), True, True)
            ' PathRenameForDeletes is cleared before any history write or requeue below, so the
            ' flag does not travel with this request into its next run.
            ftRequest.Flags = ftRequest.Flags And (Not RequestFlags.PathRenameForDeletes)
            ' TaskDuration is in seconds and stays 0 unless both start and finish are later than
            ' MinIODate. It is passed to every LogEvent call and to each statistics row.
            Dim TaskDuration As Double = 0
            If ftRequest.TaskFinishTime > MinIODate AndAlso ftRequest.TaskStartTime > MinIODate Then
                TaskDuration = (ftRequest.TaskFinishTime - ftRequest.TaskStartTime).TotalSeconds
            End If
            ' When the whole request failed with a disconnect, that error is pushed down to each
            ' path on the same communication server that had an action. Remote roots get
            ' ErrActionRemoteFailure and the local service gets ErrActionUnknown, each with its
            ' own clone of the exception. Paths still marked Cancel become ErrActionUnknown. If
            ' any path took the error, the request-level exception is cleared, so the
            ' request-level LogEvent below is skipped.
            If Not ftRequest.ex Is Nothing AndAlso
                                            ftRequest.ex.EventCategory = EventCategory.FileIOErrDisconnect Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                    "Marking dropped paths for exception: " & vbCrLf & ftRequest.ex.ToString(), True, True)
                For Each ap In ftRequest.ActionPaths
                    If ap.ComServerNameUpper = ftRequest.ComServerNameUpper AndAlso ap.ActionResult <> ActionPath.ActionResults.NoAction Then
                        If Not CurJob.Roots(ap.RootIndex).ComService Is ServiceSet.LocalServiceItem Then
                            ap.ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure
                        Else
                            ap.ActionResult = ActionPath.ActionResults.ErrActionUnknown
                        End If
                        ap.ResultEx = ftRequest.ex.Clone()
                        RequestRemoved = True
                    ElseIf ap.ActionResult = ActionPath.ActionResults.Cancel Then
                        ap.ActionResult = ActionPath.ActionResults.ErrActionUnknown
                    End If
                Next
                If RequestRemoved Then ftRequest.ex = Nothing
            End If
            ' First pass over the paths: it fixes parent folder ids and reclassifies disconnect
            ' results before any counting starts.
            For Each ap In ftRequest.ActionPaths
                ' A path with a severe error but no parent folder id takes the node id of the
                ' request's own node, so the later LogEvent calls have a folder to attach to. If
                ' the node is no longer found, the id stays as it was.
                If Not ap.ResultEx Is Nothing AndAlso ap.ResultEx.EventSeverity >= EventSeverity.SyncErrRootPath _
                    AndAlso ap.ParentFolderId <= 0 Then
                    Dim n As NodeItem = NodeItem.FindNodeByNodeItemId(ftRequest.NodeItemId)
                    If Not n Is Nothing Then ap.ParentFolderId = n.NodeId(True)
                End If
                ' A per-path disconnect gets the same remote or local classification as the
                ' request-level one above, judged by whether the path's root uses the local
                ' service.
                If Not ap.ResultEx Is Nothing AndAlso
                                                ap.ResultEx.EventCategory = EventCategory.FileIOErrDisconnect Then
                    If Not CurJob.Roots(ap.RootIndex).ComService Is ServiceSet.LocalServiceItem Then
                        ap.ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure
                    Else
                        ap.ActionResult = ActionPath.ActionResults.ErrActionUnknown
                    End If
                End If
                If ap.ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure AndAlso Not ap.ResultEx Is Nothing AndAlso
                            ap.ResultEx.EventCategory = EventCategory.FileIOErrDisconnect AndAlso CurJob.Roots(ap.RootIndex).ComService Is ServiceSet.LocalServiceItem Then
                    ap.ActionResult = ActionPath.ActionResults.ErrActionUnknown
                End If
                ' A path-not-found warning sets OpenPendingRetry. Further down, this turns every
                ' warning path in the request into ErrActionFailure. For sync types other than
                ' Files, OpenRetriesAllowed is raised from 0 to 1, so those failures are not
                ' converted at once to NotExecuted by the non-Files check.
                If ap.ActionResult = ActionPath.ActionResults.ErrActionWarning AndAlso Not ap.ResultEx Is Nothing AndAlso
                        ap.ResultEx.EventCategory = EventCategory.FileIOPathNotFound Then
                    OpenPendingRetry = True
                    'Ensure target directories will be created if possible
                    If SyncObjType <> SyncObjectTypes.Files AndAlso ftRequest.OpenRetriesAllowed = 0 Then ftRequest.OpenRetriesAllowed = 1
                End If
            Next
            ' The request-level exception is logged once, with the subfolder joined to the primary
            ' file name as its item. Requests flagged IgnoreActionFailures or IsOrphanedRecord are
            ' logged at SyncErrFilesOnRetry severity instead of their own.
            If Not ftRequest.ex Is Nothing Then
                If (ftRequest.Flags And RequestFlags.IgnoreActionFailures) <> 0 OrElse
                    (ftRequest.Flags And RequestFlags.IsOrphanedRecord) <> 0 Then
                    ftRequest.ex.EventSeverity = EventSeverity.SyncErrFilesOnRetry
                End If
                cSyncCommon.LogEvent(ftRequest.ex, "", "", False, 0, TaskDuration, Globals.JobSet(ftRequest.IdxRel).Id, -1, -1, 0,
                                        String.Concat(ftRequest.Subfolder, ftRequest.PrimaryFileName))
            End If

            ' Transmitted bytes are added to the job total and the global total once per
            ' completion, not once per path. cProgress then saves the job's new figure.
            CurJob.BytesTransmitted += ftRequest.BytesTransmitted
            JobSet.BytesTransmitted += ftRequest.BytesTransmitted 'Global value
            cProgress.SaveBytesTransmitted(Globals.JobSet(ftRequest.IdxRel))

            ' RetryTime is reset before the main loop. Some branches set it only while it is still
            ' cDateNull, so an earlier path's time survives; others overwrite it. cDateMaxValue
            ' marks a path whose root is no longer valid.
            RetryTime = cDateNull
            For Each ap In ftRequest.ActionPaths
                'Allocate stats for each action path
                Dim numFilesDeleted As Integer = 0
                Dim numFilesUpdated As Integer = 0
                Dim numFilesAdded As Integer = 0
                Dim numFilesReplaced As Integer = 0
                Dim numFoldersDeleted As Integer = 0
                Dim numFoldersUpdated As Integer = 0
                Dim numFoldersAdded As Integer = 0
                Dim BytesCopied As Long = 0
                Dim BytesUpdated As Long = 0
                With ap
                    'Invalidate the root if its path no longer exists
                    If Not .ResultEx Is Nothing AndAlso .ResultEx.EventSeverity >= EventSeverity.SyncErrResults Then
                        ' Only roots that are still valid and not already flagged are probed. The
                        ' probe is RPI.DirExists on the root path with a trailing backslash. A
                        ' missing directory only sets InvalidateRequested; the root is not
                        ' invalidated here.
                        Dim RPI As RootPathItem = CurJob.Roots(.RootIndex)
                        If RPI.IsValid AndAlso Not RPI.InvalidateRequested Then
                            ' ErrNumber holds the API error negated, so it is negated back before
                            ' matching APIErrors. Drive and network errors always probe the root.
                            ' File-not-found and path-not-found probe it only for the copy-like
                            ' and folder actions listed. Any other error probes only when the
                            ' message contains both "IOException" and "I/O device error".
                            Select Case CType(-ap.ResultEx.ErrNumber, APIErrors)

                                Case APIErrors.ErrorInvalidDrive, APIErrors.ErrorNotReady, APIErrors.ErrorBadNetPath, APIErrors.ErrorDevNotExist,
                                    APIErrors.ErrorNetNameDeleted, APIErrors.ErrorBadNetName, APIErrors.ErrorBadDevice, APIErrors.ErrorConnectionUnavail,
                                    APIErrors.ErrorNoNetOrBadPath, APIErrors.ErrorNoNetwork, APIErrors.ErrorNetworkUnreachable
                                    'Check path, then path could have moved or renamed or network could be down. Invalidate path if not there
                                    'Verify the path was not deleted
                                    If Not RPI.DirExists(MELRADEXMsgManager4.cMELRADEX.MELRADEX_BackslashAtEnd(RPI.Path)) Then
                                        'Directory does not exist - invalidate
                                        RPI.InvalidateRequested = True
                                    End If
                                Case APIErrors.ErrorFileNotFound, APIErrors.ErrorPathNotFound
                                    Select Case ftRequest.FileAction
                                        Case ActionRequests.UpdatePathOnly, ActionRequests.CopyFile, ActionRequests.RestoreFiles, ActionRequests.MoveFolder,
                                            ActionRequests.FileRetention, ActionRequests.CreateSQLDb, ActionRequests.FileNotification
                                            'Verify the path was not deleted
                                            If Not RPI.DirExists(MELRADEXMsgManager4.cMELRADEX.MELRADEX_BackslashAtEnd(RPI.Path)) Then
                                                'Directory does not exist - invalidate
                                                RPI.InvalidateRequested = True
                                            End If
                                    End Select
                                Case Else
                                    'Check for error that could be halted by moving a physical drive
                                    If ap.ResultEx.Message.Contains("IOException") AndAlso
                                        ap.ResultEx.Message.Contains("I/O device error") AndAlso
                                        Not RPI.DirExists(MELRADEXMsgManager4.cMELRADEX.MELRADEX_BackslashAtEnd(RPI.Path)) Then
                                        'Directory does not exist - invalidate
                                        RPI.InvalidateRequested = True
                                    End If
                            End Select
                        End If
                    End If
                    ' For SQL protection jobs, every failure-type result becomes NotExecuted, and
                    ' its exception drops to SyncErrRootPath severity. These jobs also skip the
                    ' whole retry-classification block further down, which is guarded by
                    ' IsSQLProtectionJob.
                    If Not CurJobItem Is Nothing AndAlso CurJobItem.IsSQLProtectionJob Then
                        If .ActionResult = ActionPath.ActionResults.ErrActionFailure OrElse
                            .ActionResult = ActionPath.ActionResults.ErrActionRetryDownCancel OrElse
                            .ActionResult = ActionPath.ActionResults.ErrActionWarning OrElse
                            .ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure OrElse
                            .ActionResult = ActionPath.ActionResults.ErrActionUnknown Then
                            .ActionResult = ActionPath.ActionResults.NotExecuted
                            If Not .ResultEx Is Nothing Then .ResultEx.EventSeverity = EventSeverity.SyncErrRootPath
                        End If
                    End If
                    ' Once the first pass has set OpenPendingRetry, every warning path becomes
                    ' ErrActionFailure, including the path-not-found one, whatever its position in
                    ' the list. Such paths then go through the open-retry branches instead of the
                    ' warning branch.
                    If .ActionResult = ActionPath.ActionResults.ErrActionWarning AndAlso OpenPendingRetry Then .ActionResult = ActionPath.ActionResults.ErrActionFailure
                    ' A path opened with UseBackupRead turns off AllowBackupRead on its root's
                    ' volume, whatever the path's result was.
                    If (.OpenFlags And MELRADEX_File_Request_Flags.UseBackupRead) <> 0 Then CurJob.Roots(.RootIndex).Volume.AllowBackupRead = False
                    ' A result message that contains the text of message 6165 marks this path
                    ' NotExecuted and sets the global sync status to SyncCanceled.
                    If Not .ResultEx Is Nothing AndAlso .ResultEx.Message.Contains(MELRADEX_Msg(6165)) Then
                        .ActionResult = ActionPath.ActionResults.NotExecuted
                        cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.SyncCanceled
                    End If
                    'If the source path failed remotely then mark all other paths not executed
                    If ftRequest.IsCopyAction AndAlso ftRequest.ActionPaths(ftRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure AndAlso
                                  Not .IsSourcePath Then
                        .ResultEx = Nothing
                        If .ActionResult <> ActionPath.ActionResults.NoAction Then .ActionResult = ActionPath.ActionResults.NotExecuted
                    End If
                    ' A remote failure is downgraded to ErrActionUnknown without touching the root
                    ' when its service is still connected and sent a message within the last two
                    ' minutes. That last-message time must also lie before a fixed far-future
                    ' cutoff less one day. Any other remote failure sets
                    ' InvalidateForConnectionLoss on the root.
                    If .ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure Then
                        If CurJob.Roots(.RootIndex).ComService.FileIOConnected Then
                            If CurJob.Roots(.RootIndex).ComService.FileIOLastMsgTime > Date.UtcNow.AddMinutes(-2) Then
                                If CurJob.Roots(.RootIndex).ComService.FileIOLastMsgTime < #12/31/2078#.AddDays(-1) Then .ActionResult = ActionPath.ActionResults.ErrActionUnknown : GoTo SkipInvalidate
                            End If
                        End If
                        CurJob.Roots(.RootIndex).InvalidateForConnectionLoss = True
                    End If
' The connected-service case above jumps to this label to skip setting
' InvalidateForConnectionLoss.
SkipInvalidate:
                    ' For sync types other than Files, a failure with no open retries allowed
                    ' becomes NotExecuted at SyncErrRootPath. For Files, a NotExecuted path with
                    ' access-denied and error number -32 becomes ErrActionFailure, and so does the
                    ' source path. Error -5 or -32 in any other category promotes only destination
                    ' paths, together with the source. These promotions send the paths into the
                    ' open-retry branches below.
                    If SyncObjType <> SyncObjectTypes.Files Then
                        If .ActionResult = ActionPath.ActionResults.ErrActionFailure AndAlso ftRequest.OpenRetriesAllowed = 0 Then
                            .ActionResult = ActionPath.ActionResults.NotExecuted
                            If Not .ResultEx Is Nothing Then .ResultEx.EventSeverity = EventSeverity.SyncErrRootPath
                        End If
                    ElseIf .ActionResult = ActionPath.ActionResults.NotExecuted AndAlso Not .ResultEx Is Nothing Then
                        If .ResultEx.EventCategory = EventCategory.FileIOErrAccessDenied AndAlso .ResultEx.ErrNumber = -32 Then
                            .ActionResult = ActionPath.ActionResults.ErrActionFailure
                            If ftRequest.SourcePathIdx >= 0 Then
                                ftRequest.ActionPaths(ftRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.ErrActionFailure
                            End If
                        ElseIf .ResultEx.ErrNumber = -5 OrElse .ResultEx.ErrNumber = -32 Then
                            If Not .IsSourcePath Then
                                .ActionResult = ActionPath.ActionResults.ErrActionFailure
                                If ftRequest.SourcePathIdx >= 0 Then
                                    ftRequest.ActionPaths(ftRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.ErrActionFailure
                                End If
                            End If
                        End If
                    End If
                    ' Per-action counting runs only when the request is not flagged
                    ' IgnoreActionFailures. An unexpected FileAction throws here, and the Catch
                    ' turns that into a severe job cancel.
                    If (ftRequest.Flags And RequestFlags.IgnoreActionFailures) = 0 Then

                        Select Case ftRequest.FileAction
                            ' LogHistoryItem and FileNotification requests have no counts to
                            ' record.
                            Case ActionRequests.LogHistoryItem

                            Case ActionRequests.FileNotification
                            ' A folder delete that has CopyStats counts the recursive folder and
                            ' file totals from CopyStats. Anything else counts as one item. Only
                            ' the one-item branch advances CurJob.NumFilesDeleted, the counter
                            ' checked against MaxDelCancel and MaxDelWarning just below.
                            Case ActionRequests.DeleteFiles
                                ' check actionpath result to see if action completed
                                If .ActionResult = ActionPath.ActionResults.Completed OrElse (Not .CopyStats Is Nothing AndAlso ftRequest.IsFolder) Then
                                    If (Not .CopyStats Is Nothing AndAlso ftRequest.IsFolder) Then
                                        numFoldersDeleted += .CopyStats.NumFolders
                                        cProgress.IncrementDeleted(True, .CopyStats.NumFolders)
                                        numFilesDeleted += .CopyStats.NumFiles
                                        cProgress.IncrementDeleted(False, .CopyStats.NumFiles)
                                    Else
                                        CurJob.NumFilesDeleted += 1 'Local copy only
                                        cProgress.IncrementDeleted(ftRequest.IsFolder)
                                        If ftRequest.IsFolder Then
                                            numFoldersDeleted = 1
                                        Else
                                            numFilesDeleted = 1
                                        End If
                                    End If
                                    ' The deleted byte count is the path's
                                    ' SuperOpenParams.CurFileSize, added to both the job total and
                                    ' the global total.
                                    .BytesDeleted = .SuperOpenParams.CurFileSize
                                    JobSet.BytesDeleted += .BytesDeleted
                                    CurJob.BytesDeleted += .BytesDeleted
                                    ' With MaxDelCancel 100 and MaxDelWarning 50, every delete
                                    ' from the 50th to the 99th logs a warning, and the 100th
                                    ' cancels the job. The cancel exits the Sub at once: Finally
                                    ' still runs, but the history, logging and requeue steps below
                                    ' are skipped.
                                    If CurJob.MaxDelCancel > 0 AndAlso CurJob.NumFilesDeleted >= CurJob.MaxDelCancel Then
                                        cSyncCommon.LogEvent(EventSeverity.SyncErrJobCanceled, EventCategory.SyncTextWarning, MELRADEX_Msg(3474), cDateNull,
                                            ftRequest.FullPath(ap.IdxPath), False,
                                            CurJob.Roots(.RootIndex).ComService.DisplayName(), False, 0, TaskDuration, CurJob.Id, False, True,
                                            -1, CurJob.Roots(.RootIndex).PathNum, CType(ap.ParentFolderId, Integer), ftRequest.FullPath(ap.IdxPath),
                                            AlertFilter_FilterTypes.Errors)
                                        cSyncWatch.CancelJob(SyncCommonLib.SyncCommon.SyncStsTypes.SyncCanceled)
                                        Exit Sub
                                    ElseIf CurJob.MaxDelWarning > 0 AndAlso CurJob.NumFilesDeleted >= CurJob.MaxDelWarning Then
                                        cSyncCommon.LogEvent(EventSeverity.SyncErrResults, EventCategory.SyncTextWarning,
                                                             String.Format(MELRADEX_Msg(4802), CurJob.NumFilesDeleted) & MELRADEX_Msg(4803), cDateNull,
                                                             ftRequest.FullPath(ap.IdxPath), False,
                                                             CurJob.Roots(.RootIndex).ComService.DisplayName(), False, 0, TaskDuration, CurJob.Id, False,
                                                             True, -1, CurJob.Roots(.RootIndex).PathNum, CType(ap.ParentFolderId, Integer),
                                                             ftRequest.FullPath(ap.IdxPath), AlertFilter_FilterTypes.Warnings)
                                    End If 'Max deletion warning
                                End If
                            ' For moves and renames, only completed destination paths count, as
                            ' one altered folder or file. Backup flags in FileHistFlags add a
                            ' message to the exception. A pre-transfer backup on a job past its
                            ' first use also raises severity to SyncErrRootPath, and for moves
                            ' this applies to files only.
                            Case ActionRequests.MoveFile, ActionRequests.RenamePath
                                If .ActionResult = ActionPath.ActionResults.Completed AndAlso .IsSourcePath = False Then
                                    cProgress.IncrementAltered(ftRequest.IsFolder)
                                    If ftRequest.IsFolder Then numFoldersUpdated = 1 Else numFilesUpdated = 1
                                    If Not .ResultEx Is Nothing Then
                                        If (.FileHistFlags And FileHistoryFlags.RestoredFromBackup) <> 0 Then
                                            .ResultEx.AddMessage(MELRADEX_Msg(6166))
                                        ElseIf (.FileHistFlags And FileHistoryFlags.BackupPriorToTransfer) <> 0 AndAlso Not ftRequest.IsFolder Then
                                            If CurJob.FirstUse Then
                                                .ResultEx.AddMessage(MELRADEX_Msg(6167))
                                            Else
                                                .ResultEx.AddMessage(MELRADEX_Msg(6168))
                                                .ResultEx.EventSeverity = EventSeverity.SyncErrRootPath 'Notify the user
                                            End If
                                        End If
                                    End If
                                ElseIf ftRequest.FileAction = ActionRequests.RenamePath AndAlso Not .ActionResult = ActionPath.ActionResults.Completed AndAlso
                               Not .ResultEx Is Nothing Then
                                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Clearing rename error since it will be retried on each path as a modify event. ", True, True)
                                    .ResultEx = Nothing
                                End If
                            ' ProcessCompletedFileCopy runs first for every path. After it, a
                            ' source path adds its CopyStats.BytesCopied to the job and global
                            ' source totals. A completed destination path is classified as folders
                            ' added, a file replaced, or a file added.
                            Case ActionRequests.UpdatePathOnly, ActionRequests.CopyFile, ActionRequests.RestoreFiles
                                '************** Copy **************
                                ProcessCompletedFileCopy(ftRequest, ap)
                                If .IsSourcePath Then
                                    If Not .CopyStats Is Nothing Then
                                        BytesCopied = .CopyStats.BytesCopied
                                        CurJob.SourceBytes += .CopyStats.BytesCopied
                                        JobSet.SourceBytes += .CopyStats.BytesCopied 'Global value
                                    End If
                                Else
                                    '************** Destination **************
                                    If .ActionResult = ActionPath.ActionResults.Completed Then
                                        'For each added if the item is a folder then increment added folders col
                                        'Copy stats should be for all sub-objects added (recursive)
                                        If Not .CopyStats Is Nothing AndAlso .CopyStats.NumFolders > 0 Then
                                            'Add subfolders in the subfolder copy request
                                            numFoldersAdded += .CopyStats.NumFolders
                                            cProgress.IncrementAdded(True, .CopyStats.NumFolders)
                                        End If
                                        ' A copied folder counts as one added folder only when
                                        ' CopyStats did not already count subfolders. A file
                                        ' counts as replaced when the destination had a non-zero
                                        ' CurLastWriteTime and its root is not an archive root;
                                        ' otherwise it counts as added.
                                        If ftRequest.IsFolder Then
                                            If .CopyStats Is Nothing OrElse .CopyStats.NumFolders = 0 Then
                                                numFoldersAdded += 1
                                                cProgress.IncrementAdded(ftRequest.IsFolder)
                                            End If
                                            'Replaced
                                        ElseIf Not .SuperOpenParams.CurLastWriteTime = 0 AndAlso Not CurJob.Roots(.RootIndex).IsArchiveRoot Then
                                            numFilesReplaced = 1
                                            cProgress.IncrementReplaced()
                                            'Added
                                        Else
                                            numFilesAdded = 1
                                            cProgress.IncrementAdded(ftRequest.IsFolder)
                                        End If
                                        If Not .ResultEx Is Nothing Then
                                            If (.FileHistFlags And FileHistoryFlags.RestoredFromBackup) <> 0 Then
                                                .ResultEx.AddMessage(MELRADEX_Msg(6166))
                                            ElseIf (.FileHistFlags And FileHistoryFlags.BackupPriorToTransfer) <> 0 Then
                                                If CurJob.FirstUse Then
                                                    .ResultEx.AddMessage(MELRADEX_Msg(6167))
                                                Else
                                                    .ResultEx.AddMessage(MELRADEX_Msg(6168))
                                                    .ResultEx.EventSeverity = EventSeverity.SyncErrRootPath 'Notify the user
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' For a destination, BytesCopied prefers the source path's
                                    ' CopyStats, so the row carries the source figure even when
                                    ' this destination did not complete. BytesUpdated is this
                                    ' destination's own copied count and also advances the step
                                    ' progress.
                                    If ftRequest.SourcePathIdx >= 0 AndAlso Not ftRequest.ActionPaths(ftRequest.SourcePathIdx).CopyStats Is Nothing Then
                                        'Need to update source even if the destination did not complete
                                        BytesCopied = ftRequest.ActionPaths(ftRequest.SourcePathIdx).CopyStats.BytesCopied
                                    ElseIf Not .CopyStats Is Nothing Then
                                        BytesCopied = .CopyStats.BytesCopied
                                    End If
                                    If Not .CopyStats Is Nothing Then
                                        BytesUpdated = .CopyStats.BytesCopied

                                        cProgress.IncrementStepBytesCopied(BytesUpdated)

                                        ' Delta and local-copy byte counts are added to both the
                                        ' job and the global totals. DeltaModeBytes grows only for
                                        ' paths whose OpenFlags had DeltaModeOn.
                                        CurJob.SourceBytesForDelta += .CopyStats.DeltaBytes
                                        CurJob.LocalDeltaBytes += .CopyStats.BytesFromLocal
                                        JobSet.SourceBytesForDelta += .CopyStats.DeltaBytes
                                        JobSet.LocalDeltaBytes += .CopyStats.BytesFromLocal
                                        If (.OpenFlags And MELRADEX_File_Request_Flags.DeltaModeOn) <> 0 Then
                                            CurJob.DeltaModeBytes += .CopyStats.BytesCopied
                                            JobSet.DeltaModeBytes += .CopyStats.BytesCopied
                                        End If
                                    End If
                                End If
                                ' A CopyFile path that is NotExecuted, failed remotely or ended
                                ' unknown downgrades the request to UpdatePathOnly and sets
                                ' CopyPendingRetry. Later paths in the same loop then see
                                ' UpdatePathOnly, which still lands in this Case.
                                If .ActionResult = ActionPath.ActionResults.NotExecuted OrElse .ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure OrElse
                                    .ActionResult = ActionPath.ActionResults.ErrActionUnknown Then
                                    If ftRequest.FileAction = ActionRequests.CopyFile Then
                                        ftRequest.FileAction = ActionRequests.UpdatePathOnly
                                        CopyPendingRetry = True
                                    End If
                                End If
                            ' DeleteFolders counts only completed destination paths, one item
                            ' each. It advances NumFilesDeleted and the deleted byte totals but
                            ' does not check the deletion limits.
                            Case ActionRequests.DeleteFolders
                                If .ActionResult = ActionPath.ActionResults.Completed AndAlso .IsSourcePath = False Then
                                    .BytesDeleted = .SuperOpenParams.CurFileSize
                                    CurJob.NumFilesDeleted += 1 'Local copy only
                                    JobSet.BytesDeleted += .BytesDeleted
                                    CurJob.BytesDeleted += .BytesDeleted

                                    cProgress.IncrementDeleted(ftRequest.IsFolder, 1)
                                    If ftRequest.IsFolder Then
                                        numFoldersDeleted = 1
                                    Else
                                        numFilesDeleted = 1
                                    End If
                                End If
                            Case ActionRequests.AddDir  'Adds (copies) should not increment the add at the root level
                                If .ActionResult = ActionPath.ActionResults.Completed AndAlso .IsSourcePath = False Then
                                    cProgress.IncrementAltered(ftRequest.IsFolder)
                                    If ftRequest.IsFolder Then numFoldersUpdated = 1 Else numFilesUpdated = 1
                                End If

                            ' The second test holds only for a path that is neither the source nor
                            ' a SQL database. So one added file is counted for a completed
                            ' non-database source, or a completed non-database destination. A path
                            ' that did not complete and has SQLBackupFileType 0 sets
                            ' JobSet.ForceFullSQLBackup.
                            Case ActionRequests.CreateSQLDb
                                If .ActionResult = ActionPath.ActionResults.Completed Then
                                    If .IsSourcePath AndAlso Not .IsSQLDb Then
                                        cProgress.IncrementAdded(False)
                                        numFilesAdded += 1
                                    ElseIf (.IsSourcePath OrElse Not .IsSQLDb) AndAlso Not .IsSourcePath Then
                                        cProgress.IncrementAdded(False)
                                        numFilesAdded += 1
                                    End If
                                ElseIf .SQLBackupFileType = 0 Then
                                    '!!! Force full backup on next cycle !!!
                                    JobSet.ForceFullSQLBackup = True
                                End If

                            Case Else
                                Throw New ApplicationException("Unexpected FileAction")
                        End Select

                    End If 'If ~ IgnoreActionFailures

                    ' This block sorts each path's result into a retry time and retry category.
                    ' Paths that completed, or are NotExecuted on a healthy root, set neither.
                    If CurJobItem.IsSQLProtectionJob = False Then 'Neither log nor send system normal notifications if processing Sql files

                        ' NodeStarted marks a folder delete whose CopyStats already show files
                        ' removed. IsVCoreLocal marks a folder encryption error still worth
                        ' retrying: Files sync, fewer than 3 file attempts, or its child node key
                        ' in use in the queue manager. The key is NodeItemId plus the upper-cased
                        ' name plus a backslash.
                        If .ActionResult = ActionPath.ActionResults.ErrActionRetryDownCancel Then 'Network down type error
                            If RetryTime = cDateNull Then
                                NodeStarted = ftRequest.IsFolder AndAlso ftRequest.FileAction = ActionRequests.DeleteFiles AndAlso
                                                                        Not .CopyStats Is Nothing AndAlso .CopyStats.NumFiles <> 0

                                IsVCoreLocal = Not .ResultEx Is Nothing AndAlso .ResultEx.EventCategory = EventCategory.FileIOErrEncryption AndAlso
                               ftRequest.IsFolder AndAlso (SyncObjType = SyncObjectTypes.Files OrElse
                                                ftRequest.FileRetriesAttempted < 3 OrElse cQueueMgr.NodeInUse(ftRequest.NodeItemId & ftRequest.PrimaryFileName.ToUpperInvariant & "\"))

                                'If error close to end then continue to retry for a quite a while
                                If Not NodeStarted AndAlso ftRequest.FileRetriesAttempted >= ftRequest.FileRetriesAllowed AndAlso Not IsVCoreLocal Then
                                    If .ResultEx Is Nothing OrElse Not .ResultEx.EventCategory = EventCategory.FileIODiskFull OrElse       'Only retry for limited time
                                            ftRequest.FileRetriesAttempted >= 20 OrElse
                                            SyncObjType <> SyncObjectTypes.Files Then
                                        .ActionResult = ActionPath.ActionResults.NotExecuted
                                        If .ResultEx Is Nothing Then
                                            ' A missing exception is created empty at
                                            ' SyncErrResults severity, so the prefix message has
                                            ' an exception to attach to.
                                            .ResultEx = New DorleTra.MELRADEXException(MELRADEXMsgManager4.cMELRADEX, "", 0)
                                            .ResultEx.EventSeverity = EventSeverity.SyncErrResults
                                        End If
                                        .ResultEx.AddMessagePrefix(MELRADEX_Msg(4304))
                                        GoTo SkipLog
                                    End If
                                End If
                                ' Each path's exception category replaces the previous one unless
                                ' SyncCancel is already recorded. SyncErrCopyRetry is used when no
                                ' category was found.
                                If Not .ResultEx Is Nothing AndAlso RetryEventCat <> EventCategory.SyncCancel Then RetryEventCat = .ResultEx.EventCategory
                                If RetryEventCat = EventCategory.None Then RetryEventCat = EventCategory.SyncErrCopyRetry
                                ' On a valid root, a started node is retried at once under
                                ' NodeOperationsInProgress. Otherwise the file attempt count
                                ' rises, once per request, and the retry is FileRetryDelay seconds
                                ' away. An invalid root gets cDateMaxValue, which the 30-second
                                ' floor below leaves as is.
                                If Globals.JobSet(ftRequest.IdxRel).Roots(.RootIndex).IsValid Then
                                    If RetryTime = cDateNull Then
                                        If NodeStarted Then
                                            RetryTime = Date.UtcNow
                                            RetryEventCat = EventCategory.NodeOperationsInProgress
                                        Else
                                            ftRequest.FileRetriesAttempted += FileRetriesIncrement
                                            FileRetriesIncrement = 0
                                            RetryTime = Date.UtcNow.AddSeconds(ftRequest.FileRetryDelay)
                                            If Not .ResultEx Is Nothing AndAlso .ResultEx.EventCategory = EventCategory.FileIONameNotAllowed Then bRetryTimeSetting = True
                                            ' Only on exactly the 20th file attempt in the
                                            ' encryption case is the wait stretched to 30 minutes
                                            ' and an encryption event logged with the exception
                                            ' attached. Attempts 21 and later use FileRetryDelay
                                            ' again.
                                            If IsVCoreLocal AndAlso ftRequest.FileRetriesAttempted = 20 Then 'May be repeating encrypted files with deleted certificates
                                                RetryTime = Date.UtcNow.AddMinutes(30)
                                                MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(Exception:= .ResultEx)
                                                Globals.cSyncCommon.LogEvent(EventSeverity.SyncErrRootPath, EventCategory.FileIOErrEncryption, MELRADEXMsgManager4.MELRADEX_Msg(6709), cDateNull, ftRequest.FullPath(ap.IdxPath), False,
                                                    ap.ComServerName, False, 0, TaskDuration, Globals.JobSet(ftRequest.IdxRel).Id, False, True, -1,
                                                    Globals.JobSet(ftRequest.IdxRel).Roots(.RootIndex).PathNum,
                                                    CType(ap.ParentFolderId, Integer), "[" & ap.ComServerName & "]" & ftRequest.FullPath(ap.IdxPath),
                                                    AlertFilter_FilterTypes.Errors Or AlertFilter_FilterTypes.Warnings)
                                            End If
                                        End If
                                    End If
                                Else
                                    RetryTime = cDateMaxValue
                                End If
                            End If
                        ' For a failed source open in sync types other than Files, reaching
                        ' OpenRetriesAllowed ends the retries. The path becomes NotExecuted at
                        ' SyncErrRootPath, and RetryTime becomes cDateMaxValue, overriding any
                        ' earlier time.
                        ElseIf .ActionResult = ActionPath.ActionResults.ErrActionFailure AndAlso .IsSourcePath AndAlso Not .ResultEx Is Nothing Then 'Do not log an error if it's the source path to conserver opens
                            If ftRequest.OpenRetriesAttempted >= ftRequest.OpenRetriesAllowed AndAlso SyncObjType <> SyncObjectTypes.Files Then
                                '!!! Sync Only - do not try to open a file more than the defined retries - exception if the last error
                                .ActionResult = ActionPath.ActionResults.NotExecuted
                                .ResultEx.AddMessagePrefix(MELRADEX_Msg(4305) & MELRADEX_Msg(6710)) 'Retries for MODIFIED files are exceeded.
                                .ResultEx.EventSeverity = EventSeverity.SyncErrRootPath
                                RetryEventCat = EventCategory.FileIOErrAccessDenied
                                RetryTime = cDateMaxValue
                            Else
                                ' This applies to Files sync where the rule allows delta transfer
                                ' and the source was neither opened in delta mode nor forced to a
                                ' full copy. The retry is switched to delta mode by setting
                                ' DeltaModeOn in SuperOpenParams, plus LocalDeltaCopy when the
                                ' rule allows local copies. An event is logged here only if the
                                ' status is missing-dependency or the job is canceling.
                                If (Globals.JobSet(ftRequest.IdxRel).Rules(ftRequest.RuleNum).Flags And RuleFlags.AllowDeltaFileTransfer) <> 0 AndAlso
                                   SyncObjType = SyncObjectTypes.Files AndAlso
                                    (.SuperOpenParams.Flags And MELRADEX_File_Request_Flags2.DeltaModeOn) = 0 AndAlso
                                    (.OpenFlags And MELRADEX_File_Request_Flags.ForceFullFileCopy) = 0 Then
                                    .SuperOpenParams.Flags = .SuperOpenParams.Flags Or MELRADEX_File_Request_Flags2.DeltaModeOn
                                    If (Globals.JobSet(ftRequest.IdxRel).Rules(ftRequest.RuleNum).Flags And RuleFlags.AllowLocalCopy) <> 0 Then
                                        .SuperOpenParams.Flags = .SuperOpenParams.Flags Or MELRADEX_File_Request_Flags2.LocalDeltaCopy
                                    End If
                                    If cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.SyncMissDepedency OrElse IsJobCanceling(SyncCommonLib.SyncCommon.SyncStsTypes.SyncCanceled) Then
                                        cSyncCommon.LogEvent(EventSeverity.SyncErrRootPath, EventCategory.FileIOErrAccessDenied, MELRADEX_Msg(4509) & String.Format(MELRADEX_Msg(4804), SyncObjTypeName), cDateNull, ftRequest.FullPath(ap.IdxPath), False, CurJob.Roots(.RootIndex).ComService.DisplayName(), False, 0, TaskDuration, Globals.JobSet(ftRequest.IdxRel).Id, False, True, Globals.JobSet(ftRequest.IdxRel).Roots(ap.IdxPath).PathNum, -1, CType(ap.ParentFolderId, Integer),
                                        "[" & ap.ComServerName & "]" & ftRequest.FullPath(ap.IdxPath), AlertFilter_FilterTypes.Errors Or AlertFilter_FilterTypes.Warnings)
                                    End If
                                ElseIf ((ftRequest.OpenRetriesAllowed > 0 AndAlso ftRequest.OpenRetriesAttempted = ftRequest.OpenRetriesAllowed) OrElse
                                    ftRequest.OpenRetriesAllowed = 0 AndAlso ftRequest.OpenRetriesAttempted = 10) Then
                                    Dim LogSev As EventSeverity = EventSeverity.SyncErrRootPath
                                    If SyncObjType = SyncObjectTypes.Files OrElse (ftRequest.Flags And RequestFlags.IsOrphanedRecord) <> 0 Then
                                        LogSev = EventSeverity.SyncErrFilesOnRetry
                                    End If
                                    cSyncCommon.LogEvent(LogSev, EventCategory.FileIOErrAccessDenied,
                                    String.Format(MELRADEX_Msg(4511), ftRequest.OpenRetriesAttempted) & MELRADEX_Msg(4512), cDateNull,
                                    ftRequest.FullPath(ap.IdxPath), False, CurJob.Roots(.RootIndex).ComService.DisplayName(), False, 0, TaskDuration, Globals.JobSet(ftRequest.IdxRel).Id, False,
                                    True, CurJob.Roots(.RootIndex).PathNum, -1, CType(ap.ParentFolderId, Integer),
                                    "[" & ap.ComServerName & "]" & ftRequest.FullPath(ap.IdxPath), AlertFilter_FilterTypes.Errors Or AlertFilter_FilterTypes.Warnings)
                                End If
                                ' Open attempts rise once per request, and the wait is
                                ' OpenRetryDelay seconds. Once attempts reach the allowed count
                                ' and the delay is under 300, the wait becomes three minutes. With
                                ' 2 allowed and a 30-second delay, the first completion waits 30
                                ' seconds and the second waits three minutes.
                                RetryEventCat = EventCategory.FileIOErrAccessDenied
                                If Globals.JobSet(ftRequest.IdxRel).Roots(.RootIndex).IsValid Then
                                    If RetryTime = cDateNull Then
                                        ftRequest.OpenRetriesAttempted += OpenRetriesIncrement
                                        OpenRetriesIncrement = 0
                                        RetryTime = Date.UtcNow.AddSeconds(ftRequest.OpenRetryDelay)
                                        If ftRequest.OpenRetriesAttempted >= ftRequest.OpenRetriesAllowed AndAlso
                                            ftRequest.OpenRetriesAttempted > 0 AndAlso ftRequest.OpenRetryDelay < 300 Then
                                            RetryTime = Date.UtcNow.AddMinutes(3)
                                        End If
                                    End If
                                Else
                                    RetryTime = cDateMaxValue
                                End If
                            End If
                        ' For a failed destination open in Files sync, the first attempt of a copy
                        ' action clears the pending error state and logs one access-denied event.
                        ' Retries are counted as for the source, but after the allowed attempts
                        ' the wait is five minutes.
                        ElseIf .ActionResult = ActionPath.ActionResults.ErrActionFailure AndAlso SyncObjType = SyncObjectTypes.Files AndAlso
               Not .IsSourcePath AndAlso Not .ResultEx Is Nothing Then 'This is a bi-directional file sync
                            RetryEventCat = EventCategory.FileIOErrAccessDenied
                            If Globals.JobSet(ftRequest.IdxRel).Roots(.RootIndex).IsValid Then
                                If ftRequest.OpenRetriesAttempted = 0 AndAlso ftRequest.IsCopyAction Then
                                    Dim LogSev As EventSeverity = EventSeverity.SyncErrRootPath
                                    If SyncObjType = SyncObjectTypes.Files OrElse (ftRequest.Flags And RequestFlags.IsOrphanedRecord) <> 0 Then
                                        LogSev = EventSeverity.SyncErrFilesOnRetry
                                    End If
                                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
                                    cSyncCommon.LogEvent(LogSev, EventCategory.FileIOErrAccessDenied,
                                    MELRADEX_Msg(4513) & MELRADEX_Msg(4514), cDateNull,
                                    ftRequest.FullPath(ap.IdxPath), False, CurJob.Roots(.RootIndex).ComService.DisplayName(), False, 0, TaskDuration, Globals.JobSet(ftRequest.IdxRel).Id, False,
                                    True, CurJob.Roots(.RootIndex).PathNum, -1, CType(ap.ParentFolderId, Integer),
                                    "[" & ap.ComServerName & "]" & ftRequest.FullPath(ap.IdxPath), AlertFilter_FilterTypes.Errors Or AlertFilter_FilterTypes.Warnings)
                                End If
                                If RetryTime = cDateNull Then
                                    ftRequest.OpenRetriesAttempted += OpenRetriesIncrement
                                    OpenRetriesIncrement = 0
                                    RetryTime = Date.UtcNow.AddSeconds(ftRequest.OpenRetryDelay)
                                    If ftRequest.OpenRetriesAttempted >= ftRequest.OpenRetriesAllowed AndAlso
                                                    ftRequest.OpenRetriesAttempted > 0 AndAlso ftRequest.OpenRetryDelay < 300 Then
                                        RetryTime = Date.UtcNow.AddMinutes(5)
                                    End If
                                End If
                            Else
                                RetryTime = cDateMaxValue
                            End If

                        ' Warnings retry without counting an attempt. A path-not-found warning
                        ' sets RetryTime to OpenRetryDelay from now, overwriting any earlier time.
                        ' Any other warning retries at once if nothing was set yet. The exception
                        ' is dropped, and Continue For skips this path's statistics row.
                        ElseIf .ActionResult = ActionPath.ActionResults.ErrActionWarning Then
                            ' PathRetryPending stays set for the rest of the loop, so statistics
                            ' rows for later paths record no error counts.
                            PathRetryPending = True
                            If Not .ResultEx Is Nothing AndAlso .ResultEx.EventCategory = EventCategory.FileIOPathNotFound Then
                                RetryTime = Date.UtcNow.AddSeconds(ftRequest.OpenRetryDelay)
                                RetryEventCat = .ResultEx.EventCategory
                            ElseIf RetryTime = cDateNull Then
                                RetryTime = Date.UtcNow
                                RetryEventCat = EventCategory.FileIOPathNotFound
                            End If
                            .ResultEx = Nothing
                            Continue For

                        ' This covers unknown results, remote failures, and NotExecuted paths on
                        ' an invalid or flagged root. A healthy root retries after FileRetryDelay
                        ' if no time is set yet; a flagged or invalid root gets cDateMaxValue. The
                        ' category comes from the exception, except disconnect,
                        ' volume-not-connected and VSS failures, and it defaults to SyncCancel.
                        ElseIf .ActionResult = ActionPath.ActionResults.ErrActionUnknown OrElse
                            .ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure OrElse
                      (.ActionResult = ActionPath.ActionResults.NotExecuted AndAlso
                        (Not CurJob.Roots(.RootIndex).IsValid OrElse CurJob.Roots(.RootIndex).InvalidateRequested OrElse
                        CurJob.Roots(.RootIndex).InvalidateForConnectionLoss)) Then
                            'Only queue the node if the request was removed from the queue because the root was invalid
                            If Globals.JobSet(ftRequest.IdxRel).Roots(.RootIndex).IsValid AndAlso
                                Not CurJob.Roots(.RootIndex).InvalidateRequested AndAlso Not CurJob.Roots(.RootIndex).InvalidateForConnectionLoss Then
                                If RetryTime = cDateNull Then
                                    RetryTime = DateTime.UtcNow.AddSeconds(ftRequest.FileRetryDelay)
                                End If
                            Else
                                RetryTime = cDateMaxValue
                            End If
                            If Not .ResultEx Is Nothing AndAlso
                                .ResultEx.EventCategory <> EventCategory.FileIOErrDisconnect AndAlso
                                .ResultEx.EventCategory <> EventCategory.VolumeNotConnected AndAlso
                                .ResultEx.EventCategory <> EventCategory.VssFailure AndAlso
                                RetryEventCat <> EventCategory.SyncCancel Then
                                RetryEventCat = .ResultEx.EventCategory
                            End If
                            If RetryEventCat = EventCategory.None Then RetryEventCat = EventCategory.SyncCancel
                        End If
                    End If 'If not ~ IsSQLProtectionJob

' Exhausted network-down retries jump here, past the rest of the classification, but still get
' statistics.
SkipLog:
                    ' While any retry is pending, even one set by an earlier path, remote and
                    ' unknown exceptions drop to SyncErrFilesOnRetry severity.
                    If Not RetryTime = cDateNull Then
                        If Not .ResultEx Is Nothing Then
                            If .ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure OrElse
                                .ActionResult = ActionPath.ActionResults.ErrActionUnknown Then
                                .ResultEx.EventSeverity = EventSeverity.SyncErrFilesOnRetry
                            End If
                        End If
                    End If
                    ' Transfer figures and statistics rows are produced only for final results,
                    ' that is Completed, NotExecuted, remote failure or unknown. Moves, folder
                    ' adds, history items, file deletes and renames are excluded.
                    If .ActionResult = ActionPath.ActionResults.Completed OrElse
                        .ActionResult = ActionPath.ActionResults.NotExecuted OrElse
                        .ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure OrElse
                        .ActionResult = ActionPath.ActionResults.ErrActionUnknown Then
                        Select Case ftRequest.FileAction
                            Case ActionRequests.MoveFile, ActionRequests.AddDir, ActionRequests.LogHistoryItem, ActionRequests.DeleteFiles, ActionRequests.RenamePath
                            Case Else
                                'Compute bytes transfered to progress bar
                                If .IsSourcePath Then SourceBytes = ftRequest.BytesTransmitted
                                If Not .CopyStats Is Nothing AndAlso
                            (ftRequest.Flags And RequestFlags.IgnoreActionFailures) = 0 AndAlso
                            .CopyStats.DeltaBytes > 0 Then
                                    FileSizeTransmitted = .CopyStats.BytesCopied
                                    DeltaCompression = 0
                                    ' Example: BytesFromLocal 800, DeltaBytes 200 and BytesCopied
                                    ' 1000 give (800 - 200) / 1000 = 0.6. The ratio stays 0 when
                                    ' BytesFromLocal or BytesCopied is zero, and the result is
                                    ' formatted into message 6169 on the exception.
                                    If .CopyStats.BytesFromLocal > 0 AndAlso .CopyStats.BytesCopied > 0 Then
                                        DeltaCompression = CSng(CType(.CopyStats.BytesFromLocal - .CopyStats.DeltaBytes, Double) / .CopyStats.BytesCopied)
                                    End If
                                    If Not .ResultEx Is Nothing Then .ResultEx.AddMessage(String.Format(MELRADEX_Msg(6169), DeltaCompression))
                                End If
                                ' Error counts are 1 when the exception's severity is above
                                ' SyncErrRootPath (special) or equal to it (warning). Each row is
                                ' written to the database and the table cleared right away, so
                                ' every path's row is saved on its own. The subfolder is cut to
                                ' 255 characters when cAdoNet.IsJet is set, else 4000.
                                If JobSet.WriteFileStatistics AndAlso
                                (ftRequest.Flags And RequestFlags.IgnoreActionFailures) = 0 Then
                                    Dim NumSpecialErrors As Integer
                                    Dim NumWarningErrors As Integer
                                    If Not .ResultEx Is Nothing AndAlso Not PathRetryPending Then
                                        If .ResultEx.EventSeverity > EventSeverity.SyncErrRootPath Then
                                            NumSpecialErrors = 1
                                        ElseIf .ResultEx.EventSeverity = EventSeverity.SyncErrRootPath Then
                                            NumWarningErrors = 1
                                        End If
                                    End If
                                    Dim BytesFromLocal As Long = 0
                                    If Not .CopyStats Is Nothing Then BytesFromLocal = .CopyStats.BytesFromLocal
                                    cSyncDBAccess.Tables.JobStatistics.AddJobStatisticsRow(cSyncCommon.ExecId, JobSet.NextJobStatisticsEventId,
                                    CurJob.Id, cSyncCommon.ScheduleId, ftRequest.TaskStartTime, ftRequest.TaskFinishTime, TaskDuration, BytesUpdated, .BytesDeleted,
                                    SourceBytes, BytesCopied, FileSizeTransmitted, BytesFromLocal, DeltaCompression,
                                    numFoldersAdded, numFoldersUpdated, numFoldersDeleted, 0, numFilesAdded, numFilesReplaced, numFilesUpdated, numFilesDeleted, 0, NumSpecialErrors,
                                    NumWarningErrors, DorleTra.MachineName.LocalMachine.ComputerName, Environment.UserDomainName & "\" & Environment.UserName, 0,
                                     CurJob.Roots(.RootIndex).PathNum,
                                       If(cAdoNet.IsJet, Left(ftRequest.Subfolder, 255), Left(ftRequest.Subfolder, 4000)), .FileName, .IsSourcePath,
                                     (.OpenFlags And MELRADEX_File_Request_Flags.DeltaModeOn) <> 0, ftRequest.FileAction)
                                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobStatistics)
                                    cSyncDBAccess.Tables.JobStatistics.Clear()
                                    ' A source of over 5,000,000 bytes moved faster than 50,000
                                    ' bytes per second caps the thread pool at one less than the
                                    ' job's volume count, or at 1 for a single volume. With 3
                                    ' volumes and a pool of 8, the pool becomes 2. The cap only
                                    ' ever lowers the pool size.
                                    If SourceBytes > 5000000 AndAlso SourceBytes / TaskDuration > 50000 AndAlso
                                        cQueueMgr.MaxThreadPoolSize > (TotalNumberOfVolumes(CurJob.Id) - 1) Then
                                        If TotalNumberOfVolumes(CurJob.Id) = 1 Then
                                            If cQueueMgr.MaxThreadPoolSize <> 1 Then
                                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                                                    String.Format(
                                                        "Restricting Max Threads to {0} based on volume count of {1} and Bytes/Sec={2}. ",
                                                        1, TotalNumberOfVolumes(CurJob.Id), SourceBytes / TaskDuration), True, True)
                                                cQueueMgr.MaxThreadPoolSize = 1
                                            End If
                                        Else
                                            If Not cQueueMgr.MaxThreadPoolSize = (TotalNumberOfVolumes(CurJob.Id) - 1) Then
                                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                                                    String.Format(
                                                        "Restricting Max Threads to {0} based on volume count of {1} and Bytes/Sec={2}. ",
                                                        TotalNumberOfVolumes(CurJob.Id) - 1, TotalNumberOfVolumes(CurJob.Id), SourceBytes / TaskDuration), True, True)
                                                cQueueMgr.MaxThreadPoolSize = TotalNumberOfVolumes(CurJob.Id) - 1
                                            End If
                                        End If
                                    End If
                                End If
                        End Select

                    End If
                End With
            Next
            ' Requests flagged IgnoreActionFailures, such as the temp-folder delete queued below,
            ' are never retried, whatever the paths reported.
            If (ftRequest.Flags And RequestFlags.IgnoreActionFailures) <> 0 Then
                RetryTime = cDateNull
            End If
            ' SQL protection jobs hand the finished request to CurJobItem.SQLTaskCompleted once
            ' all paths have been processed.
            If CurJobItem.IsSQLProtectionJob Then CurJobItem.SQLTaskCompleted(ftRequest)

            ' AllDestPathsCompleted needs no pending retry and every path, source included, to be
            ' Completed or NoAction. Each path that breaks this is logged. Service tasks also need
            ' no split item still queued.
            AllDestPathsCompleted = (RetryTime = cDateNull)
            If AllDestPathsCompleted Then

                For Each ap In ftRequest.ActionPaths
                    If ap.ActionResult <> ActionPath.ActionResults.Completed AndAlso
                        ap.ActionResult <> ActionPath.ActionResults.NoAction Then
                        AllDestPathsCompleted = False
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                            String.Concat("An action failed. Root=", CurJob.Roots(ap.RootIndex)(False), "; ActionResult = ", ap.ActionResult.ToString(), "; FileAction = ", ftRequest.FileAction.ToString()),
                            True, True)
                    End If
                Next
                If AllDestPathsCompleted AndAlso (ftRequest.Flags And RequestFlags.ServiceTask) <> 0 Then
                    AllDestPathsCompleted = Not SplitItemStillQueued(ftRequest)
                End If
            End If
            ' For sync types other than Files, a retry is never scheduled sooner than 30 seconds
            ' out, except for a started node. cDateMaxValue stays as it is.
            If Not RetryTime = cDateNull AndAlso Not SyncObjType = SyncObjectTypes.Files AndAlso
            Not NodeStarted Then
                Dim Next30Sec As Date = DateTime.UtcNow.AddSeconds(30)
                If RetryTime < Next30Sec Then RetryTime = Next30Sec
            End If
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AllDestPathsCompleted={0}, RetryTime.ToLocalTime={1}", AllDestPathsCompleted, RetryTime.ToLocalTime()), True, True)
            ' A CopyFile that left any path NotExecuted, remote or unknown, or whose source asked
            ' for a forced full-file open retry, is downgraded with CopyPendingRetry set. This is
            ' the same treatment the loop gives.
            If ftRequest.FileAction = ActionRequests.CopyFile Then
                'Retried failed open with full file copy
                For Each ap In ftRequest.ActionPaths
                    If ap.ActionResult = ActionPath.ActionResults.NotExecuted OrElse 'This path needs to be opened
                        ap.ActionResult = ActionPath.ActionResults.ErrActionRemoteFailure OrElse 'Force a full copy if previous update failed
                        ap.ActionResult = ActionPath.ActionResults.ErrActionUnknown OrElse
                        (ap.IsSourcePath AndAlso (ap.OpenFlags And MELRADEX_File_Request_Flags.ForceFullFileOpenRetry) <> 0) Then
                        ftRequest.FileAction = ActionRequests.UpdatePathOnly
                        CopyPendingRetry = True
                        Exit For
                    End If
                Next
                ' A CopyFile that fully completed with no retry queues a clone that stands alone,
                ' with no parent request id. A folder becomes a CreateFolder sent to the DB queue
                ' as NodeCreatedFromHistory; a file becomes a DeleteFiles request. The clone's
                ' source path becomes a non-source path in Cancel, found through the original's
                ' SourcePathIdx because the clone's was already set to -1.
                If ftRequest.FileAction = ActionRequests.CopyFile AndAlso RetryTime = cDateNull Then
                    If AllDestPathsCompleted Then
                        Dim CopyUpdateRequest As FileTaskRequest = ftRequest.Clone()
                        With CopyUpdateRequest
                            .FileAction = ActionRequests.DeleteFiles
                            .ChangeEvent = MonitorChangeEvents.JrnlTimer 'These should be null events
                            .SourcePathIdx = -1
                            .ParentRequestId = Guid.Empty
                            .WhenToProcess = Date.UtcNow
                            Dim srcAP As ActionPath = .ActionPaths(ftRequest.SourcePathIdx)
                            srcAP.ActionResult = ActionPath.ActionResults.Cancel
                            srcAP.IsSourcePath = False

                            If .IsFolder Then
                                .FileAction = ActionRequests.CreateFolder
                                .ChangeEvent = MonitorChangeEvents.JrnlTimer
                                cSyncWatch.QueueRequestToDBQueue(CopyUpdateRequest, EventCategory.NodeCreatedFromHistory)
                            Else
                                QueueFileTaskRequest(CopyUpdateRequest, True)
                            End If
                        End With
                    End If
                End If
            End If
            ' For file copies of a job that is not canceling, a folder DeleteFiles request for the
            ' queue manager's temp folder is queued four seconds out. Only destinations that
            ' completed take part; others get NoAction and an empty name, matched to the original
            ' paths through IdxPath. Nothing is queued when no destination completed.
            If Not ftRequest.IsFolder AndAlso ftRequest.IsCopyAction AndAlso ftRequest.FileAction <> ActionRequests.LogHistoryItem AndAlso
                Not IsJobCanceling(SyncCommonLib.SyncCommon.SyncStsTypes.SyncCanceled) Then
                'Delete the temp folder on the destination paths that completed
                Dim TmpRenameRequest As FileTaskRequest = ftRequest.Clone()
                Dim QueueTempRenameRequest As Boolean = False
                With TmpRenameRequest
                    .FileAction = ActionRequests.DeleteFiles
                    .ChangeEvent = MonitorChangeEvents.JrnlTimer 'This will prevent the path from being overwritten
                    .IsFolder = True
                    ' IgnoreActionFailures on this request means its own completion skips counting
                    ' and is never requeued.
                    .Flags = .Flags Or RequestFlags.IgnoreActionFailures
                    .PrimaryFileName = cQueueMgr.SureSyncTempFolder
                    .SourcePathIdx = -1
                    .WhenToProcess = Date.UtcNow.AddSeconds(4)
                    .ParentRequestId = Guid.Empty
                    For Each ap In .ActionPaths
                        If ftRequest.ActionPaths(ap.IdxPath).ActionResult = ActionPath.ActionResults.Completed AndAlso
                            Not ftRequest.ActionPaths(ap.IdxPath).IsSourcePath Then
                            ap.ActionResult = ActionPath.ActionResults.Cancel
                            ap.FileName = TmpRenameRequest.PrimaryFileName
                            QueueTempRenameRequest = True
                        Else
                            ap.ActionResult = ActionPath.ActionResults.NoAction
                            ap.FileName = ""
                        End If
                    Next
                    If QueueTempRenameRequest Then
                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Queuing temp folder delete request. RequestQueueCount={0:n0}", cQueueMgr.RequestQueueCount), True, True)
                        QueueFileTaskRequest(TmpRenameRequest, True)
                    End If
                End With
            End If

            'Reset journal flag when no retry is needed
            Dim CurJobNodeItem As NodeItem = NodeItem.FindNodeByNodeItemId(ftRequest.NodeItemId)
            ' IsJournalRecord is kept only for requests that will be retried, because the requeue
            ' step below uses it to requeue the journal entry.
            If RetryTime = cDateNull Then ftRequest.Flags = ftRequest.Flags And Not RequestFlags.IsJournalRecord
            ' History is written only while the request's node still exists. A completed delete of
            ' a folder other than the temp folder marks that folder's child node scan as
            ' completed.
            If Not CurJobNodeItem Is Nothing Then
                WriteCompletedHistory(ftRequest, AllDestPathsCompleted)

                If AllDestPathsCompleted AndAlso ftRequest.FileAction = ActionRequests.DeleteFiles AndAlso
                ftRequest.PrimaryFileName <> Globals.cQueueMgr.SureSyncTempFolder Then
                    Dim n As NodeItem = NodeItem.FindNodeByNodeItemId(ftRequest.NodeItemId & ftRequest.PrimaryFileName.ToUpperInvariant() & "\")
                    If Not n Is Nothing Then n.ScanCompleted(True)
                End If
            End If

            ' Final per-path logging, skipped for requests flagged IgnoreActionFailures.
            If (ftRequest.Flags And RequestFlags.IgnoreActionFailures) = 0 Then
                'Log any errors found when the request was processed - excluding those for the backup copy to user folder
                For Each ap In ftRequest.ActionPaths
                    ' A completed path that saved a prior version to the backup folder gets a note
                    ' on its exception and moves the node's next backup thinning date.
                    If ap.ActionResult = ActionPath.ActionResults.Completed AndAlso
                            (ap.OpenFlags And MELRADEX_File_Request_Flags.UseBackupFolder) <> 0 AndAlso
                            Not ap.ResultEx Is Nothing Then
                        ap.ResultEx.AddMessage("Prior version was saved to the Backup Folder. ")
                        'ap.ParentFolderId can be zero if all paths unbound during move
                        Dim n As NodeItem
                        ' With no parent folder id, the request's node supplies one; otherwise the
                        ' node is looked up by job id and folder id.
                        If ap.ParentFolderId <= 0 Then
                            n = NodeItem.FindNodeByNodeItemId(ftRequest.NodeItemId)
                            If Not n Is Nothing Then ap.ParentFolderId = n.NodeId(True)
                        Else
                            n = NodeItem.FindNodeByNodeId(CurJob.Id, CType(ap.ParentFolderId, Integer))
                        End If
                        ' A retention of 0 pushes thinning to a fixed far date. Otherwise
                        ' thinning moves earlier only, never later. A folder whose node is gone
                        ' gets no thinning date.
                        If Not n Is Nothing Then
                            If CurJob.Roots(ap.RootIndex).BackupRetention = 0 Then
                                n.SetNextBackupThin(#12/31/2099#, False, False)
                            Else
                                ' With BackupRetention 7, the candidate date is now plus seven
                                ' days. It replaces NextBackupThin only when it is earlier.
                                Dim isoBackupTime As Date = Date.UtcNow.AddDays(CurJob.Roots(ap.RootIndex).BackupRetention)
                                If isoBackupTime < n.NextBackupThin Then n.SetNextBackupThin(isoBackupTime, False, False)
                            End If
                        End If
                    End If
                    ' Paths still in network-down, failure or warning states are not logged here.
                    ' A severe NotExecuted path with no pending retry gets message 6170 appended.
                    ' Severity drops to SyncErrFilesOnRetry when the request's exception is at
                    ' least as severe, or when the record is orphaned.
                    If Not ap.ResultEx Is Nothing AndAlso
                        ap.ActionResult <> ActionPath.ActionResults.ErrActionRetryDownCancel AndAlso
                        ap.ActionResult <> ActionPath.ActionResults.ErrActionFailure AndAlso
                        ap.ActionResult <> ActionPath.ActionResults.ErrActionWarning Then
                        If ap.ResultEx.EventSeverity >= EventSeverity.SyncErrResults AndAlso
                            ap.ActionResult = ActionPath.ActionResults.NotExecuted AndAlso
                            RetryTime = cDateNull Then ap.ResultEx.AddMessage(MELRADEX_Msg(6170))
                        If (ftRequest.ex IsNot Nothing AndAlso ftRequest.ex.EventSeverity >= ap.ResultEx.EventSeverity) OrElse
                            (ftRequest.Flags And RequestFlags.IsOrphanedRecord) <> 0 Then
                            ap.ResultEx.EventSeverity = EventSeverity.SyncErrFilesOnRetry
                        End If
                        Dim IsSqlDbAction As Boolean = ftRequest.FileAction = ActionRequests.CreateSQLDb
                        ' The byte figure is CopyStats.BytesCopied, or else
                        ' SuperOpenParams.NewFileSize, or else 0. The root's PathNum goes into the
                        ' source or the destination slot depending on IsSourcePath.
                        cSyncCommon.LogEvent(ap.ResultEx, CurJob.Roots(ap.RootIndex).ComService.DisplayName(), ftRequest.FullPath(ap.IdxPath, IsSqlDbAction), False, If(ap.CopyStats Is Nothing, If(ap.SuperOpenParams Is Nothing, 0, ap.SuperOpenParams.NewFileSize), ap.CopyStats.BytesCopied),
                            TaskDuration, Globals.JobSet(ftRequest.IdxRel).Id, If(ap.IsSourcePath, CurJob.Roots(ap.RootIndex).PathNum, -1), If(ap.IsSourcePath, -1, CurJob.Roots(ap.RootIndex).PathNum), CType(ap.ParentFolderId, Integer), "[" & ap.ComServerName & "]" & ftRequest.FullPath(ap.IdxPath, IsSqlDbAction))
                    ElseIf ap.ActionResult = ActionPath.ActionResults.Completed AndAlso ap.IsSourcePath Then
                        ' A completed source that still needs a full-copy retry because of
                        ' ForceFullFileOpenRetry logs an encryption-category event built from
                        ' three messages.
                        If CopyPendingRetry AndAlso (ap.OpenFlags And MELRADEX_File_Request_Flags.ForceFullFileOpenRetry) <> 0 Then
                            cSyncCommon.LogEvent(EventSeverity.SyncErrRootPath, EventCategory.FileIOErrEncryption,
                                MELRADEX_Msg(6711) & MELRADEX_Msg(6712) & MELRADEX_Msg(6713), cDateNull, ftRequest.FullPath(ap.IdxPath), False,
                                CurJob.Roots(ap.RootIndex).ComService.DisplayName(), False, 0, 0, Globals.JobSet(ftRequest.IdxRel).Id, False,
                                True, CurJob.Roots(ap.RootIndex).PathNum, -1, CType(ap.ParentFolderId, Integer), "[" & ap.ComServerName & "]" & ftRequest.FullPath(ap.IdxPath),
                                AlertFilter_FilterTypes.Errors Or AlertFilter_FilterTypes.Warnings)
                        End If
                    End If
                Next
            End If

            ' For renames, the NewFileName of the last path that neither completed nor had no
            ' action goes to GenerateRenameNewJrnl. Nothing is generated when every path
            ' completed.
            If ftRequest.FileAction = ActionRequests.RenamePath Then
                Dim OldFolderName As String = ""
                For Each ap In ftRequest.ActionPaths
                    If ap.ActionResult <> ActionPath.ActionResults.Completed AndAlso ap.ActionResult <> ActionPath.ActionResults.NoAction Then
                        OldFolderName = ap.NewFileName

                    End If
                Next
                If Len(OldFolderName) > 0 Then
                    GenerateRenameNewJrnl(OldFolderName, ftRequest)
                End If
            End If

            'Requeue current node if open failed
            If RetryTime = cDateNull AndAlso
                (ftRequest.Flags And RequestFlags.AlternateDataStream) <> 0 Then
                ' Alternate data stream requests with no other retry are requeued. The open
                ' attempt count rises by one, and a 30-second delay becomes 480 seconds, which
                ' stays on the request for later runs.
                RetryEventCat = EventCategory.FileIOAlternateStreamRetry
                ftRequest.OpenRetriesAttempted += 1
                If ftRequest.OpenRetryDelay = 30 Then
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Forcing 8 minute delay for retry. ", True, True)
                    ftRequest.OpenRetryDelay = 60 * 8
                End If
                RetryTime = Date.UtcNow.AddSeconds(ftRequest.OpenRetryDelay)
            End If
            ' The alternate stream flag is cleared whether or not the request was requeued for it,
            ' so the next run does not requeue it for the same reason.
            ftRequest.Flags = ftRequest.Flags And (Not RequestFlags.AlternateDataStream)
            'Don't requeue if canceling the node
            If Not RetryTime = cDateNull AndAlso
                (ftRequest.Flags And RequestFlags.IsOrphanedRecord) = 0 Then
                ' Orphaned records are never requeued. A downgraded copy is restored to CopyFile
                ' here, so the retry performs a full copy.
                If CopyPendingRetry Then 'This path could not be opened, change the request to full copy
                    ftRequest.FileAction = ActionRequests.CopyFile
                End If

                ' The name-not-allowed case queues a Clone(True) at once. Its source path has
                ' snapshot reuse and delta mode cleared, and OpenRetryDelay is 3. The clone shares
                ' FileActionsRow and each FileHistoryRow with the original. Exit Sub skips the
                ' DB-queue steps, but Finally still runs.
                If bRetryTimeSetting Then
                    Dim CopyRetryRequest As FileTaskRequest = ftRequest.Clone(True)
                    'Don't requeue it twice
                    CopyRetryRequest.FileActionsRow = ftRequest.FileActionsRow
                    With CopyRetryRequest
                        .WhenToProcess = DateTime.UtcNow
                        .ActionPaths(.SourcePathIdx).OpenFlags = .ActionPaths(.SourcePathIdx).OpenFlags And Not (MELRADEX_File_Request_Flags.UseExistingSnapshot Or MELRADEX_File_Request_Flags.DeltaModeOn)
                        .OpenRetryDelay = 3 'Force new source file open and new backup using snap clones
                        .ParentRequestId = Guid.Empty
                        For idx As Integer = 0 To UBound(.ActionPaths)
                            'Don't requeue it twice
                            .ActionPaths(idx).FileHistoryRow = ftRequest.ActionPaths(idx).FileHistoryRow
                        Next
                    End With
                    QueueFileTaskRequest(CopyRetryRequest, True)
                    Exit Sub
                Else
                    ' Otherwise the request goes to the DB queue at RetryTime under RetryEventCat,
                    ' and the queue table is written. If a journal record cannot be requeued in
                    ' the queue manager, RetryJournalLockRequest is raised. The request is then
                    ' checkpointed.
                    cSyncWatch.QueueRequestToDBQueue(ftRequest, RetryEventCat, True, RetryTime)
                    cSyncWatch.WriteQueueTableItems()
                    If (ftRequest.Flags And RequestFlags.IsJournalRecord) <> 0 AndAlso
                        Not Globals.cQueueMgr.ReQueueCompeletedJrnl(ftRequest.QID, RetryTime) Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Requesting RetryJournalLockRequest", True, True)
                        cSyncWatch.RetryJournalLockRequest = True
                    End If
                    cSyncWatch.CheckpointRequest(ftRequest)
                    If (ftRequest.Flags And RequestFlags.IsOrphanedRecord) = 0 Then
                        'Note: if CurNodeItemId.Length then they do not like the substring compare
                        If Not CurJobNodeItem Is Nothing Then
                            ' The node is disposed, if not in use, unless the caller's current
                            ' node id starts with this node's id. An empty CurNodeItemId always
                            ' leads to the dispose attempt.
                            If Len(CurNodeItemId) = 0 OrElse Not CurNodeItemId.StartsWith(CurJobNodeItem.NodeItemId) Then
                                CurJobNodeItem.DisposeIfNotInUse()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception is reported and cancels the whole job with SyncErrSevereFailure, and
            ' no retry is queued for this request.
            AssertDebugNotify(ex)
            Globals.cSyncWatch.CancelJob(SyncCommonLib.SyncCommon.SyncStsTypes.SyncErrSevereFailure)
        Finally
            ' Finally runs on every exit, including both Exit Sub paths. It checks for a completed
            ' scan, saves the history tables and pops the trace step pushed at entry.
            NodeItem.CheckForCompletedScan(ftRequest)
            SaveHistoryTables()
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(intStep)
        End Try
    End Sub 'Procedure ProcessCompletedFileTask
#End Region '"Move/Unmove"


End Module 'Module SyncFiles
