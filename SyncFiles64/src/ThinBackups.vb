' Deletes backup copies older than each backup root's retention period for one relation, and
' removes backup folders left empty, on a long-running worker task. ComputeNextBackupThinDate
' reads the Nodes table to fill an ordered queue of node rows that are due, and to set the next
' wake time. The worker loop sleeps until that time, or until WakeBackupThread signals it, and
' then calls PerformThinning. PerformThinning checks or recreates each backup root folder and
' enumerates each due node's backup subfolder through StartFolderEnumeration and
' GetNextFolderEntry. It sends delete requests through the root's communication service and stores
' each node's next thin date. Dispose ends the worker by setting the stop flag and signalling the
' shared wait event.
Imports System.Threading
Imports SyncDBLib
Imports SyncDBLib.DBTables
Imports MELRADEXDBLib4
Imports ZendaTec
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MFTEnums
Imports MELRADEXEnumLib.WinAPIs
Imports SyncCommonLib

Friend Class ThinBackups
    Implements IDisposable
    ''' <summary>
    ''' Suffixed with the relation id in the constructor, so routine-trace names such as
    ''' "ThinBackups[7].PerformThinning" tell relations apart.
    ''' </summary>
    Private ModuleName As String = "ThinBackups"
    Private m_RootPathSet As RootPathSet
    Private m_BackupRoots As List(Of RootPathItem)
    ''' <summary>
    ''' Set only by Dispose; the worker loop and PerformThinning check it between steps and return
    ''' once it is set.
    ''' </summary>
    Private m_StopWorker As Boolean
    Private m_WorkerTask As Task
    ''' <summary>
    ''' Created signalled, so the worker's first WaitOne returns at once; WakeBackupThread and
    ''' Dispose Set it to cut a wait short, and the worker Resets it when it starts a pass.
    ''' </summary>
    Private m_WorkerWait As New ManualResetEvent(True)
    ''' <summary>
    ''' Holds the UTC time the worker should next thin. This constant serves throughout as the
    ''' nothing-scheduled value: while the field is not below it, the worker waits a full day unless
    ''' woken.
    ''' </summary>
    Private m_NextThinRootTime As DateTime = New DateTime(662379552000000000L)
    ''' <summary>
    ''' Forces ComputeNextBackupThinDate on the next pass even when rows are still queued; set by
    ''' WakeBackupThread, cleared by ComputeNextBackupThinDate.
    ''' </summary>
    Private m_NeedNewBackupQuery As Boolean
    ''' <summary>
    ''' Node rows due for thinning, in ascending NextBackupThin order as loaded; PerformThinning
    ''' inserts newly found subfolder rows at the front so they are handled next.
    ''' </summary>
    Private m_NodeRowsNeedingThinning As New LinkedList(Of NodesRow)

    Public Property NodeIdsProcessed As New List(Of Integer)

    Private m_RelationId As Integer
    ''' <summary>
    ''' Find state of the current enumeration, replaced by each FindDataRequest reply; a non-empty
    ''' FileIOGuid marks an open remote find handle that CloseFindHandle must close.
    ''' </summary>
    Private m_MELRADEXFindData As MELRADEXFindData
    ''' <summary>
    ''' Current batch of entries from the last find reply, drained one at a time by
    ''' GetNextFolderEntry.
    ''' </summary>
    Private m_FindDataMembers As Queue(Of MELRADEXFindDataMember)

    ''' <summary>
    ''' Keeps only roots with a backup path and a positive retention. When none qualify it returns
    ''' before starting a worker, so m_WorkerTask stays Nothing and Dispose skips the wait. Errors
    ''' are attached and rethrown, so a failed constructor yields no object.
    ''' </summary>
    Public Sub New(RootPathSet As RootPathSet, RelationId As Integer)
        m_RootPathSet = RootPathSet
        m_RelationId = RelationId
        ModuleName &= String.Format("[{0}]", m_RelationId)
        Dim ModuleIndex As Integer
        Try
            ModuleIndex = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", -2)
            m_BackupRoots =
       (From r In m_RootPathSet.RootArray
        Where r IsNot Nothing AndAlso Len(r.BackupRootPath) > 0 AndAlso r.BackupRetention > 0
        Select r).ToList
            If m_BackupRoots.Count = 0 Then Exit Sub
            Dim Relation = m_BackupRoots(0).RelItem.RootNode
            ' LongRunning gives the loop its own thread, since it blocks on the wait handle for up
            ' to a day at a time.
            m_WorkerTask = Task.Factory.StartNew(Sub()
                                                     ThinBackupsWorker()
                                                 End Sub, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ModuleIndex)
        End Try
    End Sub
    ''' <summary>
    ''' Makes the worker run a full pass now: the wake time moves to the present, a fresh database
    ''' query is requested and the wait handle is signalled.
    ''' </summary>
    Public Sub WakeBackupThread()
        m_NextThinRootTime = Date.UtcNow
        m_NeedNewBackupQuery = True
        m_WorkerWait.Set()
    End Sub
    ''' <summary>
    ''' Main loop of the worker task. Each pass waits, skips while JobSet is not initialized,
    ''' rechecks root validity, refreshes the queue when needed and thins once the wake time has
    ''' passed. An exception ends the loop after logging, so thinning stops for this relation for
    ''' the life of this instance.
    ''' </summary>
    Private Sub ThinBackupsWorker()
        Dim ModuleIndex As Integer
        Try
            ModuleIndex = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ThinBackupsWorker", -2)

            While Not m_StopWorker AndAlso Not cMELRADEX.MELRADEX_TerminateProgram
                ' Wait length is a day when nothing is scheduled, otherwise the time left until
                ' m_NextThinRootTime, clamped between one second and one day. E.g. due in 3 hours
                ' waits 3 hours, due in 5 days waits 1 day, already overdue waits 1 second.
                Dim WaitTime = TimeSpan.FromDays(1)
                If m_NextThinRootTime < New DateTime(662379552000000000L) Then
                    WaitTime = m_NextThinRootTime - Date.UtcNow
                    If WaitTime.TotalHours <= 0 Then
                        WaitTime = TimeSpan.FromSeconds(1)
                    ElseIf WaitTime.TotalDays > 1 Then
                        WaitTime = TimeSpan.FromDays(1)
                    End If
                End If

                m_WorkerWait.WaitOne(WaitTime)
                If m_StopWorker OrElse cMELRADEX.MELRADEX_TerminateProgram Then Exit Sub
                ' The event is still signalled here, so until JobSet is initialized the loop polls
                ' about once a second through this sleep.
                If Not JobSet.Initialized Then
                    cMELRADEX.MELRADEX_Sleep(1000, False)
                    Continue While
                End If
                ' Reset before the pass so the next WaitOne blocks unless WakeBackupThread or
                ' Dispose signals again.
                m_WorkerWait.Reset()


                ' If any root or its backup path is marked invalid, the queue is dropped and
                ' nothing is scheduled, so the worker idles a day per pass until woken.
                If (From r In m_BackupRoots Where Not r.IsValid OrElse Not r.BackupPathIsValid Select True).FirstOrDefault Then
                    m_NodeRowsNeedingThinning.Clear()
                    m_NextThinRootTime = New DateTime(662379552000000000L)
                    Continue While
                End If

                ' Requery when the queue is empty or a wake request asked for it; otherwise the
                ' rows left from the last query are kept.
                If m_NodeRowsNeedingThinning.Count = 0 OrElse m_NeedNewBackupQuery Then
                    ComputeNextBackupThinDate()
                End If
                If m_NextThinRootTime <= Date.UtcNow Then
                    ' g_BackupThinningActive brackets PerformThinning, marking in a global flag
                    ' that a thinning pass is running.
                    g_BackupThinningActive = True
                    PerformThinning()
                    g_BackupThinningActive = False
                End If
            End While
        Catch ex As Exception
            ' Logs once and leaves the loop; the task then completes, which lets Dispose's Wait
            ' return.
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.None, EventCategory.None, ex, "")
            cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Backups_BackupThinning, "Error while trying to thin files in the backup root folder. Backup thinning terminated. ", New Date(1900, 1, 1), "", False, "", False, 0L, 0.0, m_RelationId, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.Errors)
        Finally
            g_BackupThinningActive = False 'Reset in case terminating due to a major error condition.
            cMELRADEX.MELRADEX_RoutinePop(ModuleIndex)
        End Try
    End Sub
    ''' <summary>
    ''' Bit in a node row's Flags; when set, PerformThinning also walks that node's backup
    ''' subfolders and queues them for thinning.
    ''' </summary>
    Const ScanBackup = 4
    ''' <summary>
    ''' First every backup root is checked, and a missing backup root folder is recreated when its
    ''' volume is reachable. Then each due node's backup subfolder is enumerated under every root,
    ''' expired files are deleted, and the node's next thin date is stored. An invalid root, a stop
    ''' request or an exception ends the pass.
    ''' </summary>
    Private Sub PerformThinning()
        Dim ModuleIndex As Integer
        Dim BackupFileSemaphore As New Semaphore(16, 16)
        Try
            ModuleIndex = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PerformThinning", -2)
            For Each Root In m_BackupRoots
                If Not Root.IsValid Then
                    m_NodeRowsNeedingThinning.Clear()
                    m_NextThinRootTime = New DateTime(662379552000000000L)
                    Exit Sub
                End If
                ' A missing backup root marks the path invalid; only a completed CreateFolder
                ' request with no exception marks it valid again.
                If Not Root.DirExists(Root.BackupRootPath) Then
                    Root.BackupPathIsValid = False
                    If Root.DirExists(Root.Volume.DrivePath) Then 'Check if device is active. This will check connection state.
                        ' One-path request asking the root's communication service to create the
                        ' backup root folder with the backup path credentials; the reply replaces
                        ' ftrC and its first action path decides validity.
                        Dim ftrC = New FileTaskRequest(1)
                        ftrC.FileAction = FileTaskRequest.ActionRequests.CreateFolder
                        ftrC.ComServiceAccessName = Root.ComService.AccessName
                        ftrC.ComServerName = Root.ComService.ComServerName
                        ftrC.Subfolder = ""
                        ftrC.IsFolder = True
                        With ftrC.ActionPaths(0)
                            .ActionResult = ZendaTec.ActionPath.ActionResults.Pending
                            .ComServiceAccessName = Root.ComService.AccessName
                            .ComServerName = Root.ComService.ComServerName
                            .IsFTP = False
                            .FtpProperties = Nothing
                            .FileName = Root.BackupRootPath
                            .SuperOpenParams = Nothing
                            .RequiredPrivileges = Root.Server.PrivilegesNeeded
                            .ServerName = Root.Server.ServerName
                            .AgentReg1 = Root.AgentServer.AgentReg1S
                            .AgentReg2 = Root.AgentServer.AgentReg2S
                            .PathUserId = Root.BackupPathReg1
                            .PathPassword = Root.BackupPathReg2
                        End With
                        ftrC = Root.ComService.FileIOFileTaskRequest(ftrC, True, Integer.MaxValue)
                        If ftrC.ActionPaths(0).ActionResult = ActionPath.ActionResults.Completed AndAlso ftrC.ex Is Nothing Then Root.BackupPathIsValid = True
                    End If

                    ' Failing to recreate any one root stops all thinning for this pass: the queue
                    ' is cleared and nothing is scheduled, and the worker's validity check keeps
                    ' it idle while the flag stays false.
                    If Not Root.BackupPathIsValid Then
                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Backups_FolderCreateFailure, "Backup root folder was not found and could not be created. No backup copies can be thinned from any root path. ", New Date(1900, 1, 1), Root.BackupRootPath,
                                                          False, Root.ComServiceName, False, 0L, 0.0, m_RelationId, False, True, -1, Root.PathNum, 0, "", AlertFilter_FilterTypes.Errors)
                        m_NodeRowsNeedingThinning.Clear()
                        m_NextThinRootTime = New DateTime(662379552000000000L)
                        Exit Sub
                    End If

                End If
            Next
            ' Rows are consumed from the front. Because rows were loaded ordered by
            ' NextBackupThin, the first row not yet due ends the pass and its time becomes the
            ' next wake time.
            While m_NodeRowsNeedingThinning.Count > 0
                If m_StopWorker OrElse cMELRADEX.MELRADEX_TerminateProgram Then Exit Sub
                Dim NodeRowNode = m_NodeRowsNeedingThinning.First
                Dim NodeRow = NodeRowNode.Value
                If NodeRow.NextBackupThin > Date.UtcNow Then
                    m_NextThinRootTime = NodeRow.NextBackupThin
                    Exit While
                End If
                ' A row whose node cannot be loaded is logged and dropped; RemoveFirst fits here
                ' because nothing has been inserted ahead of it yet.
                Dim NodeItem As NodeItem = NodeItem.LoadNodeFromNodeId(m_RelationId, NodeRow.NodeId, Nothing)
                If NodeItem Is Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to find RelationId={0}, NodeId={1}", m_RelationId, NodeRow.NodeId), True, True)
                    End If
                    m_NodeRowsNeedingThinning.RemoveFirst()
                    Continue While
                End If
                cProgress.BackupRootScanMessage = "Thinning backup folder " & NodeItem.FullSubFolder
                ' Tracks the earliest expiry among kept files across all roots; it stays at the
                ' nothing-scheduled value when no file is kept.
                Dim NextBackupThin As DateTime = New DateTime(662379552000000000L)
                For Each Root In m_BackupRoots
                    If m_StopWorker OrElse cMELRADEX.MELRADEX_TerminateProgram OrElse Not Root.IsValid OrElse Not Root.BackupPathIsValid Then Exit Sub

                    ' Every entry the enumeration returns clears this flag, so the folder removal
                    ' below runs only when the enumeration returned no entries at all for this
                    ' root.
                    Dim AllFilesThinned = True
                    ' Roots with no copy of this subfolder are skipped and add nothing to
                    ' NextBackupThin.
                    If Not Root.DirExists(Root.BackupRootPath & NodeItem.FullSubFolder) Then Continue For
                    ' Files created before this cutoff are expired. E.g. with a 30-day retention,
                    ' a file created 40 days ago is deleted, while one created 10 days ago is kept
                    ' and yields a thin date 20 days from now.
                    Dim ThinDateGTE As DateTime = DateTime.UtcNow.AddDays(-Root.BackupRetention)
                    Dim BackupFoldersAndFilesFound As New List(Of MELRADEXFindDataMember)
                    ' Opens the find on this root's backup copy of the node's subfolder;
                    ' GetNextFolderEntry then returns entries one by one until it returns Nothing.
                    StartFolderEnumeration(Root.BackupRootPath & NodeItem.FullSubFolder, Root)
                    While True
                        Dim BackupFoldersOrFile = GetNextFolderEntry(Root.BackupRootPath & NodeItem.FullSubFolder, Root)
                        If BackupFoldersOrFile Is Nothing Then Exit While
                        If m_StopWorker OrElse cMELRADEX.MELRADEX_TerminateProgram OrElse Not Root.IsValid OrElse Not Root.BackupPathIsValid Then Exit Sub

                        AllFilesThinned = False
                        With BackupFoldersOrFile
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Processing: " & .ToString(), True, True)
                            End If
                            Dim attribs As FileAttributes = BackupFoldersOrFile.dwFileAttributes
                            ' Only files are collected for deletion; directory entries never enter
                            ' the list and are acted on only when the node carries the ScanBackup
                            ' bit.
                            If Not CBool(attribs And FileAttributes.Directory) Then
                                'It's a file
                                cProgress.IncrementScanned(False)
                                If .Created < ThinDateGTE Then 'It is to old to keep.
                                    BackupFoldersAndFilesFound.Add(BackupFoldersOrFile)
                                Else
                                    ' A kept file pulls the node's next thin date down to its own
                                    ' expiry, Created plus retention days, keeping the minimum
                                    ' across files and roots.
                                    Dim ThinDate As DateTime = .Created.AddDays(Root.BackupRetention)
                                    If ThinDate < NextBackupThin Then
                                        NextBackupThin = ThinDate
                                    End If
                                End If
                            ElseIf CBool(NodeRow.Flags And ScanBackup) Then
                                ' A subfolder found during a scan gets a node, a thin date of now,
                                ' and a row at the front of the queue; the current row is later
                                ' removed by its own list node, so these rows are handled next.
                                Dim SubfolderNode = NodeItem.AddSubfolder(BackupFoldersOrFile.FileName, Nothing)
                                Dim SubFolderNodeEntry = SubfolderNode.NodeId(True, True)
                                SubfolderNode.SetNextBackupThin(Date.UtcNow, False, True)
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Queuing thinning for NodeId={0}, NodeName={1}", SubfolderNode.NodeId(False, True), SubfolderNode.NodeName), True, True)
                                End If
                                m_NodeRowsNeedingThinning.AddFirst(SubfolderNode.NodesRow)
                            End If
                        End With
                    End While

                    ' Expired files are deleted one request at a time through a single reused
                    ' request; only the file name, attributes, size, last write time and a new
                    ' RequestId change per item.
                    If BackupFoldersAndFilesFound.Count > 0 Then
                        'Process any files or folders that need to be deleted.
                        Dim ftr As New FileTaskRequest(1)
                        With ftr
                            .AgentReg1 = Root.AgentServer.AgentReg1S
                            .AgentReg2 = Root.AgentServer.AgentReg2S
                            .ComServerName = Root.ComService.ComServerName
                            .ComServiceAccessName = Root.ComService.AccessName
                            .FileAction = FileTaskRequest.ActionRequests.DeleteFileOrFolder
                            .Flags = FileTaskRequest.RequestFlags.IsBackupFileAction
                            .IdxRel = Root.RelItem.RelIndex
                            .InQueueTable = False
                            .NodeItemId = ""
                            .PrimaryFileName = ""
                            .Subfolder = NodeItem.FullSubFolder
                            With .ActionPaths(0)
                                .ActionResult = ZendaTec.ActionPath.ActionResults.Pending
                                .AgentReg1 = Root.AgentServer.AgentReg1S
                                .AgentReg2 = Root.AgentServer.AgentReg2S
                                .ComServerName = Root.ComServiceName
                                .ComServiceAccessName = Root.ComService.AccessName
                                .FileName = ""
                                .IdxPath = 0
                                .PathPassword = Root.BackupPathReg2
                                .PathUserId = Root.BackupPathReg1
                                .RequiredPrivileges = Root.Volume.Server.PrivilegesNeeded
                                .RootIndex = Root.RootIndex
                                .RootPath = Root.BackupRootPath
                                .ServerName = Root.Server.ServerName
                                .SuperOpenParams = New MELRADEXFileRequest2
                            End With
                        End With
                        For Each Item As MELRADEXFindDataMember In BackupFoldersAndFilesFound
                            ftr.PrimaryFileName = Item.FileName
                            ftr.ActionPaths(0).FileName = Item.FileName
                            ftr.RequestId = Guid.NewGuid
                            With ftr.ActionPaths(0).SuperOpenParams
                                .CurAttributes = Item.dwFileAttributes
                                .CurFileSize = Item.FileSize
                                .CurLastWriteTime = Item.ftLastWriteTime
                            End With
                            ' The reply is merged with the sent request, including each non-null
                            ' action path, and keeps the sent OpenRetryDelay when its own is zero,
                            ' before its result is logged or handed to ProcessCompletedFileTask.
                            Dim ElapsedRequestWait = Root.ComService.FileIOFileTaskRequest(ftr, True, Integer.MaxValue)
                            ElapsedRequestWait.MergeUnSerializedMembers(ftr)
                            If ElapsedRequestWait.OpenRetryDelay = 0 Then ElapsedRequestWait.OpenRetryDelay = ftr.OpenRetryDelay
                            For ap = 0 To ftr.ActionPaths.Count - 1
                                If ftr.ActionPaths(ap) IsNot Nothing Then
                                    ElapsedRequestWait.ActionPaths(ap).MergeUnSerializedMembers(ftr.ActionPaths(ap))
                                End If
                            Next
                            ' A completed delete is logged as an informational event; any other
                            ' result keeps the folder and passes the reply to
                            ' ProcessCompletedFileTask.
                            If ElapsedRequestWait.ActionPaths(0).ActionResult = ActionPath.ActionResults.Completed Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Completed Request: " & ElapsedRequestWait.ToString(), True, True)
                                End If
                                cSyncCommon.LogEvent(EventSeverity.Informational, EventCategory.Backups_DeleteFileOrFolder, "Backup file deleted while thinning. ", New Date(1900, 1, 1), Root.BackupRootPath & NodeItem.FullSubFolder & Item.FileName,
                                    False, Root.ComService.ComServerName, False, 0L, 0.0, Root.RelItem.Id, False, True, 0, Root.PathNum, NodeItem.NodeId(False, True), "[" & Root.ComService.DisplayName(False) & "]" & NodeItem.FullSubFolder & Item.FileName, AlertFilter_FilterTypes.None)
                            Else
                                AllFilesThinned = False
                                ProcessCompletedFileTask(ElapsedRequestWait, "")
                            End If
                            ' Checked after each delete, so a stop request or a root turning
                            ' invalid ends the pass before the list is done, leaving the current
                            ' row queued.
                            If m_StopWorker OrElse cMELRADEX.MELRADEX_TerminateProgram OrElse Not Root.IsValid OrElse Not Root.BackupPathIsValid Then Exit Sub
                        Next
                    End If
                    cProgress.IncrementScanned(True)
                    ' The top-level subfolder "\" is never removed.
                    If AllFilesThinned AndAlso NodeItem.FullSubFolder <> "\" Then
                        ' The trailing backslash is trimmed before the path is split into
                        ' Subfolder and PrimaryFileName, e.g. "\A\B\" becomes "\A\B".
                        Dim RemovedBackupFolder = NodeItem.FullSubFolder.TrimEnd("\"c)
                        Dim ftr As New FileTaskRequest(1)
                        With ftr
                            .AgentReg1 = Root.AgentServer.AgentReg1S
                            .AgentReg2 = Root.AgentServer.AgentReg2S
                            .ComServerName = Root.ComService.ComServerName
                            .ComServiceAccessName = Root.ComService.AccessName
                            .FileAction = FileTaskRequest.ActionRequests.DeleteFileOrFolder
                            .Flags = FileTaskRequest.RequestFlags.IsBackupFileAction Or FileTaskRequest.RequestFlags.IsFolderAction
                            .IdxRel = Root.RelItem.RelIndex
                            .InQueueTable = False
                            .IsFolder = True
                            .NodeItemId = ""
                            .Subfolder = cMELRADEX.MELRADEX_GetDirFromPath(RemovedBackupFolder, True)
                            .PrimaryFileName = cMELRADEX.MELRADEX_GetFileFromPath(RemovedBackupFolder)
                            .RequestId = Guid.NewGuid
                            With .ActionPaths(0)
                                .ActionResult = ActionPath.ActionResults.Pending
                                .AgentReg1 = Root.AgentServer.AgentReg1S
                                .AgentReg2 = Root.AgentServer.AgentReg2S
                                .ComServerName = Root.ComServiceName
                                .ComServiceAccessName = Root.ComService.AccessName
                                .FileName = ftr.PrimaryFileName
                                .IdxPath = 0
                                .PathPassword = Root.BackupPathReg2
                                .PathUserId = Root.BackupPathReg1
                                .RequiredPrivileges = Root.Volume.Server.PrivilegesNeeded
                                .RootIndex = Root.RootIndex
                                .RootPath = Root.BackupRootPath
                                .ServerName = Root.Server.ServerName
                                .SuperOpenParams = New MELRADEXFileRequest2
                                .SuperOpenParams.CurAttributes = FileAttributes.Directory
                            End With
                        End With
                        ' Same merge as for file deletes; only a completed result is logged, and a
                        ' failed folder removal has no further effect.
                        Dim ElapsedRequestWait = Root.ComService.FileIOFileTaskRequest(ftr, True, Integer.MaxValue)
                        ElapsedRequestWait.MergeUnSerializedMembers(ftr)
                        If ElapsedRequestWait.OpenRetryDelay = 0 Then
                            ElapsedRequestWait.OpenRetryDelay = ftr.OpenRetryDelay
                        End If
                        For ap = 0 To ftr.ActionPaths.Count - 1
                            If ftr.ActionPaths(ap) IsNot Nothing Then
                                ElapsedRequestWait.ActionPaths(ap).MergeUnSerializedMembers(ftr.ActionPaths(ap))
                            End If
                        Next
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Completed Request: " & ElapsedRequestWait.ToString(), True, True)
                        End If
                        If ElapsedRequestWait.ActionPaths(0).ActionResult = ActionPath.ActionResults.Completed Then
                            cSyncCommon.LogEvent(EventSeverity.Informational, EventCategory.Backups_DeleteFileOrFolder,
                                                "Backup folder deleted while thinning. ", New Date(1900, 1, 1), Root.BackupRootPath & RemovedBackupFolder,
                                                    False, Root.ComService.ComServerName, False, 0L, 0.0, Root.RelItem.Id, False, True, 0, Root.PathNum, NodeItem.NodeId(False, True), "[" & Root.ComService.DisplayName(False) & "]" & RemovedBackupFolder, AlertFilter_FilterTypes.None)
                        End If
                    End If
                Next

                ' A stop request here leaves the row queued with its thin date unchanged.
                If m_StopWorker OrElse cMELRADEX.MELRADEX_TerminateProgram Then Exit Sub
                ' Stores the earliest kept-file expiry as this node's next thin date, then removes
                ' the row by its own list node, since subfolder rows may have been inserted ahead
                ' of it.
                NodeItem.SetNextBackupThin(NextBackupThin, True, False)
                m_NodeRowsNeedingThinning.Remove(NodeRowNode)
            End While
        Catch ex As Exception
            ' Any failure marks every root's backup path invalid, so later worker passes drop the
            ' queue while the flag stays false.
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.None, EventCategory.None, ex, "")
            cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Backups_BackupThinning, "Error while trying to thin files in the backup root folder. Backup thinning terminated. ", New Date(1900, 1, 1), "", False, "", False, 0L, 0.0, m_RelationId, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.Errors)
            For Each Root In m_BackupRoots
                Root.BackupPathIsValid = False
            Next
        Finally
            ' Clears the progress message on every exit path.
            cProgress.BackupRootScanMessage = ""
            cMELRADEX.MELRADEX_RoutinePop(ModuleIndex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the schedule from the database. The wake time becomes the smallest NextBackupThin
    ''' among this relation's nodes. If that is more than a day away the queue stays empty;
    ''' otherwise up to 1000 rows due within a day or carrying the ScanBackup bit are loaded in
    ''' NextBackupThin order. Errors mark every root invalid, as in PerformThinning.
    ''' </summary>
    Private Sub ComputeNextBackupThinDate()
        Dim ModuleIndex As Integer
        Try
            ModuleIndex = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ComputeNextBackupThinDate", -2)

            m_NextThinRootTime = New DateTime(662379552000000000L)
            m_NeedNewBackupQuery = False
            Dim oNextBackupTime As Object = Nothing
            cAdoNet.ExecuteCmd("select Min(NextBackupThin) from Nodes as n where n.RelationId=" & m_RelationId.ToString, CommandType.Text, 600, Nothing, Nothing, oNextBackupTime, True)
            ' With no scalar result the wake time stays at the nothing-scheduled value.
            If oNextBackupTime IsNot Nothing Then m_NextThinRootTime = CDate(oNextBackupTime)
            m_NodeRowsNeedingThinning.Clear()
            Dim TimeNow = Date.UtcNow
            ' Now plus one day is the horizon: e.g. a minimum thin date 30 hours away exits below
            ' with an empty queue, while one 20 hours away loads the rows.
            Dim MaxThinDate = TimeNow.AddDays(1)
            If m_NextThinRootTime > MaxThinDate Then Exit Sub 'No changes until tomorrow.

            Dim NodesDt As New NodesDataTable
            ' The Jet and non-Jet statements differ in parameter syntax and in how the ScanBackup
            ' bit is tested.
            If cAdoNet.IsJet Then
                cAdoNet.FillDataTable("Select top 1000 * From Nodes Where RelationId=? and (NextBackupThin < ? or Flags >= @ScanBackup) Order By NextBackupThin ", Nothing, CommandType.Text, 600, {m_RelationId, MaxThinDate, ScanBackup}, {"@RelationId", "@MaxThinDate"}, False, NodesDt, 0, Nothing, Nothing, False)
            Else
                cAdoNet.FillDataTable("Select top 1000 * From Nodes Where RelationId=@RelationId and (NextBackupThin < @MaxThinDate or (Flags & @ScanBackup) <> 0) Order By NextBackupThin ", Nothing, CommandType.Text, 600,
                                  {m_RelationId, MaxThinDate, ScanBackup}, {"@RelationId", "@MaxThinDate", "@ScanBackup"}, False, NodesDt, 0, Nothing, Nothing, False)
            End If
            For Each nr In NodesDt
                m_NodeRowsNeedingThinning.AddLast(nr)
            Next
        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.None, EventCategory.None, ex, "")
            cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Backups_BackupThinning, "Error while trying to thin files in the backup root folder. Backup thinning terminated. ", New Date(1900, 1, 1), "", False, "", False, 0L, 0.0, m_RelationId, False, True, -1, -1, 0, "", AlertFilter_FilterTypes.Errors)
            For Each Root In m_BackupRoots
                Root.BackupPathIsValid = False
            Next
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ModuleIndex)
        End Try
    End Sub
    ''' <summary>
    ''' Starts a fresh enumeration of Directory: the entry queue is emptied, any earlier find handle
    ''' is closed, and an INIT find request loads the first batch into m_FindDataMembers. On a
    ''' MELRADEXException m_MELRADEXFindData becomes Nothing, so GetNextFolderEntry reports no
    ''' entries.
    ''' </summary>
    Private Sub StartFolderEnumeration(Directory As String, Root As RootPathItem)
        Dim ModuleIndex As Integer
        Try
            ModuleIndex = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StartFolderEnumeration", -2)
            m_FindDataMembers = New Queue(Of MELRADEXFindDataMember)
            CloseFindHandle(Root)

            ' Up to three attempts: a nonzero ErrorCode from the listed set sleeps 3 seconds and
            ' retries, and any other code stops at once. Failures raise Retries to 1 and 2 with a
            ' sleep each; the third failure makes it 3, which exceeds 2 and ends the loop.
            Dim Retries As Integer = 0
            While True
                m_MELRADEXFindData = New MELRADEXFindData
                With m_MELRADEXFindData
                    .SearchPath = New MELRADEXPathInfo(cMELRADEX.MELRADEX_BackslashAtEnd(Directory, "\") & "*", False, False, 0, False, 0, "")
                    .RequestType = MELRADEXFindData.MELRADEXFindData_Requests.Request_INIT
                    .NetType = Root.Server.NetType
                    .SecurityToReturn = 0
                    .FilesToReturn = 70
                    .IsFTPPath = False
                    .Flags = MELRADEXFindData.MELRADEXFindData_Flags.Empty
                    ' UDF volumes and roots flagged BackupMFT add their own find flags to the
                    ' request.
                    .Flags = If(Root.Volume.FileSystemType = "UDF", .Flags Or MELRADEXFindData.MELRADEXFindData_Flags.UDF, .Flags)
                    .Flags = If((Root.Flags And RootPathFlags.BackupMFT) <> 0, .Flags Or MELRADEXFindData.MELRADEXFindData_Flags.Backup, .Flags)
                    .RequiredPrivileges = Root.Volume.Server.PrivilegesNeeded
                    .IsArchivePath = False
                    .ServerName = Root.Volume.Server.ServerName
                    .FtpProperties = Nothing
                    .PathUserName = Root.BackupPathReg1
                    .PathPassword = Root.BackupPathReg2
                End With
                Dim spiEx As MELRADEXException = Nothing
                m_MELRADEXFindData = Root.ComService.FindDataRequest(m_MELRADEXFindData, Root.AgentServer.AgentReg1S, Root.AgentServer.AgentReg2S, spiEx)
                ' An exception returned through spiEx is rethrown so the MELRADEXException handler
                ' below deals with it.
                If spiEx IsNot Nothing Then Throw spiEx
                If m_MELRADEXFindData.ErrorCode = 0 Then Exit While
                Retries += 1
                If Retries > 2 Then Exit While
                Select Case m_MELRADEXFindData.ErrorCode
                    Case 5, 12030, 15, 32, 51, 53, 54, 55, 59, 64, 67, 70, 71, 72, 240, 12003, 12012, 12017, 12111, 12031
                        cMELRADEX.MELRADEX_Sleep(3000, False)
                    Case Else
                        Exit While
                End Select
            End While
            ' A reply with no entries leaves the queue empty.
            If m_MELRADEXFindData.FindDataMembers IsNot Nothing AndAlso m_MELRADEXFindData.FindDataMembers.Length > 0 Then
                m_FindDataMembers = New Queue(Of MELRADEXFindDataMember)(m_MELRADEXFindData.FindDataMembers)
            End If
        Catch ex As MELRADEXException
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.None, EventCategory.None, ex, "")
            m_MELRADEXFindData = Nothing
            ' Error numbers 2, 18 and 3 are cleared and so not logged, and 21 goes to
            ' MELRADEX_ApiRaise with the directory. Any error number still nonzero afterwards is
            ' logged as an enumeration failure.
            Select Case -cMELRADEX.MELRADEXErr_Number
                Case 2, 18 'Path not found
                    cMELRADEX.MELRADEX_ErrClear()
                Case 3
                    cMELRADEX.MELRADEX_ErrClear()
                Case 21
                    cMELRADEX.MELRADEX_ApiRaise(21, ModuleName & ".FirstFile", MELRADEX_Msg(391, {Directory}), True)
            End Select
            If cMELRADEX.MELRADEXErr_Number <> 0 Then cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Backups_BackupThinning, "Unable to enumerate backup folder. ", New Date(1900, 1, 1), Directory,
              False, Root.ComServiceName, False, 0L, 0.0, m_RelationId, False, True, -1, Root.PathNum, 0, "[" & Root.ComService.DisplayName(False) & "]" & Directory, AlertFilter_FilterTypes.Errors)

        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.None, EventCategory.None, ex, "")
            cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Backups_BackupThinning, "Unable to enumerate backup folder. ", New Date(1900, 1, 1), Directory,
              False, Root.ComServiceName, False, 0L, 0.0, m_RelationId, False, True, -1, Root.PathNum, 0, "[" & Root.ComService.DisplayName(False) & "]" & Directory, AlertFilter_FilterTypes.Errors)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ModuleIndex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the next entry of the open enumeration, or Nothing at the end or on error. When the
    ''' local batch is drained and a find handle is open, a NEXT request fetches another batch.
    ''' StartFolderEnumeration must run first, since it creates m_FindDataMembers.
    ''' </summary>
    Private Function GetNextFolderEntry(Directory As String, Root As RootPathItem) As MELRADEXFindDataMember
        Dim Item As MELRADEXFindDataMember = Nothing
        Try
            If m_FindDataMembers.Count = 0 Then
                'Look for more data:
                If m_MELRADEXFindData Is Nothing OrElse m_MELRADEXFindData.FileIOGuid = Guid.Empty Then Exit Function 'Must be empty due to error condition.
                m_MELRADEXFindData.RequestType = MELRADEXFindData.MELRADEXFindData_Requests.Request_NEXT
                ' The drained batch is dropped from the find data before it is sent back for the
                ' next batch.
                m_MELRADEXFindData.FindDataMembers = Nothing
                Dim spiEx As MELRADEXException = Nothing
                m_MELRADEXFindData = Root.ComService.FindDataRequest(m_MELRADEXFindData, Root.AgentServer.AgentReg1S, Root.AgentServer.AgentReg2S, spiEx)
                If spiEx IsNot Nothing Then Throw spiEx
                ' An empty reply leaves the drained queue as is, so the caller gets Nothing and
                ' stops.
                If m_MELRADEXFindData.FindDataMembers IsNot Nothing AndAlso m_MELRADEXFindData.FindDataMembers.Length > 0 Then
                    m_FindDataMembers = New Queue(Of MELRADEXFindDataMember)(m_MELRADEXFindData.FindDataMembers)
                End If
            End If
            If m_FindDataMembers.Count > 0 Then
                Item = m_FindDataMembers.Dequeue()
            End If
        Catch ex As Exception
            ' Errors are logged and Nothing is returned, which ends the caller's enumeration loop
            ' for this root.
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.None, EventCategory.None, ex, "")
            cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Backups_BackupThinning, "Unable to enumerate backup folder. ", New Date(1900, 1, 1), Directory,
              False, Root.ComServiceName, False, 0L, 0.0, m_RelationId, False, True, -1, Root.PathNum, 0, "[" & Root.ComService.DisplayName(False) & "]" & Directory, AlertFilter_FilterTypes.Errors)
        End Try
        Return Item
    End Function

    ''' <summary>
    ''' Closes the remote find handle if one is open. Errors are swallowed, and m_MELRADEXFindData
    ''' is always cleared so a later GetNextFolderEntry cannot reuse the handle.
    ''' </summary>
    Private Sub CloseFindHandle(Root As RootPathItem)
        Dim ModuleIndex As Integer
        ' Nothing to close without find data or with an empty FileIOGuid.
        If m_MELRADEXFindData Is Nothing OrElse m_MELRADEXFindData.FileIOGuid = Guid.Empty Then Exit Sub
        Try
            ModuleIndex = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CloseFindHandle", -2)
            m_MELRADEXFindData.RequestType = MELRADEXFindData.MELRADEXFindData_Requests.Request_CLOSEHANDLE
            m_MELRADEXFindData.Flags = MELRADEXFindData.MELRADEXFindData_Flags.Empty
            m_MELRADEXFindData.FindDataMembers = Nothing
            Dim spiEx As MELRADEXException = Nothing
            m_MELRADEXFindData = Root.ComService.FindDataRequest(m_MELRADEXFindData, Root.AgentServer.AgentReg1S, Root.AgentServer.AgentReg2S, spiEx)
            If spiEx IsNot Nothing Then Throw spiEx
        Catch ex As Exception
            'Ignore all errors on this call.
        Finally
            m_MELRADEXFindData = Nothing
            cMELRADEX.MELRADEX_RoutinePop(ModuleIndex)
        End Try

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Stops the worker and releases its handles, once only. The stop flag is set and the event
    ''' signalled before the wait, so a worker blocked in WaitOne for up to a day returns at once.
    ''' The event is disposed only after the task has finished, so the worker never touches a
    ''' disposed handle.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim ModuleIndex As Integer
                Try
                    ModuleIndex = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose", -2)

                    m_StopWorker = True
                    m_WorkerWait.Set()
                    If m_WorkerTask IsNot Nothing Then
                        m_WorkerTask.Wait()
                        m_WorkerTask.Dispose()
                        m_WorkerTask = Nothing
                    End If
                    If m_WorkerWait IsNot Nothing Then
                        m_WorkerWait.Dispose()
                        m_WorkerWait = Nothing
                    End If
                Catch ex As Exception
                    MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(ModuleIndex)
                End Try
            End If
        End If
        ' Set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
