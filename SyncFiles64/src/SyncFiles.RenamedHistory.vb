' Records the outcome of a rename across all sync roots. AddHistForRenamedFile first drops stale
' table rows and fills in missing timestamps per path. It then stops for a rename that only
' changes letter case. When any path failed or some roots are invalid, it queues delayed follow-up
' requests. For multi-way rules it also writes FileActions and FileHistory rows for the new name
' while holding the shared table mutex. Two small helpers decrement a caller's path count and list
' root names.
Imports ZendaTec
Imports ZendaTec.FileTaskRequest
Imports ZendaTec.MELRADEXFileRequest2
Imports ZendaTec.FRN
Imports ZendaTec.ActionPath
Imports MELRADEXEnumLib.WinAPIs
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXDBLib4.MELRADEXAdoNet
Imports MELRADEXEnumLib.MELRADEXENums
Imports QuaroTo4.MELRADEXServerSet4
Imports MELRADEXMsgManager4
Imports MELRADEXMsgManager4.cMELRADEX

Imports System.Data.SqlClient
Imports SyncCommonLib
Imports SyncCommonLib.SyncCommon
Imports SyncDBLib.DBTables
Imports SyncQMgrLib.QueueMgr

Partial Module SyncFiles

   ''' <summary>
   ''' IsCaseChangeOnly is an output only; it is set False on entry and True just before the
   ''' case-only early exit. AllDestPathsCompleted decides whether a renamed folder's node is moved
   ''' and whether the source history row keeps its OrigDate.
   ''' </summary>
   Private Sub AddHistForRenamedFile(ByVal ftRequest As ZendaTec.FileTaskRequest, ByVal AllDestPathsCompleted As Boolean, ByRef IsCaseChangeOnly As Boolean)
      Dim RoutineLabel As Integer

      Try
         ' Paired with MELRADEX_RoutinePop in the outer Finally, so the label is popped on every
         ' exit, including the early Exit Sub paths.
         RoutineLabel = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.AddHistForRenamedFile", -2)
         Dim FileId As Integer
         Dim idxPath As Integer
         Dim HasPathErrors As Boolean
         Dim NewName As String
         Dim ToDir As String
         Dim ToFile As String

         IsCaseChangeOnly = False
         ' Set on every call, including calls that exit early with nothing written.
         g_NeedHistoryVerify = True

         ' A row that was deleted or detached from its table cannot be used, so the reference is
         ' cleared and later steps treat the request as having no FileActions row.
         If Not ftRequest.FileActionsRow Is Nothing Then
            Dim FileActionsRow As FileActionsRow = Nothing
            FileActionsRow = DirectCast(ftRequest.FileActionsRow, FileActionsRow)
            If FileActionsRow.RowState = DataRowState.Deleted OrElse FileActionsRow.RowState = DataRowState.Detached Then ftRequest.FileActionsRow = Nothing
         End If

         idxPath = -1
         For Each ap As ActionPath In ftRequest.ActionPaths
            With ap
               ' idxPath ends as the IdxPath of the last non-source path, whatever its
               ' ActionResult. If there is no such path, the method exits
               ' below without queuing tasks or writing history.
               If Not .IsSourcePath Then idxPath = .IdxPath
               ' Without a FileActions row, no per-path history row is kept either. A history row
               ' that is kept still has to be attached to its table.
               If ftRequest.FileActionsRow Is Nothing Then
                  .FileHistoryRow = Nothing
               Else
                  Dim FileHistoryRow As FileHistoryRow = DirectCast(.FileHistoryRow, FileHistoryRow)
                  If Not FileHistoryRow Is Nothing Then
                     If FileHistoryRow.RowState = DataRowState.Deleted OrElse FileHistoryRow.RowState = DataRowState.Detached Then .FileHistoryRow = Nothing
                  End If
               End If
               ' Source paths and destinations that reported an existing file both go through the
               ' time-stamp fix-up. Every other non-zero result counts as a path error.
               If .ActionResult = ActionPath.ActionResults.DestFileExists OrElse .IsSourcePath Then
                  '--- Need to make sure the next file / directory perform record time stamps are correct.
                  '--- In this case, the rename returned the file exists error (if not source).
                  With .SuperOpenParams
                     ' Only a destination that reported DestFileExists with no new write time
                     ' takes its current values. For example, CurLastWriteTime 500 and
                     ' NewLastWriteTime 0 give NewLastWriteTime 500, and creation and access times
                     ' become the current UTC time as a FILETIME.
                     If .NewLastWriteTime = 0L AndAlso Not ap.IsSourcePath Then
                        .NewLastWriteTime = .CurLastWriteTime
                        .NewAttributes = .CurAttributes
                        .NewFileSize = .CurFileSize
                        .NewCreationTime = DateTime.UtcNow.ToFileTime
                        .NewLastAccessTime = .NewCreationTime
                     End If
                     ' Current values are cleared for these paths after any copy above, so only
                     ' the New* fields carry their state into the history rows written later.
                     .CurAttributes = 0
                     .CurLastWriteTime = 0L
                     .CurFileSize = 0L
                  End With
               ' The DestFileExists test here is already excluded by the first branch, so any
               ' non-zero result sets the flag. The flag decides below between queuing follow-up
               ' requests and moving the node directly.
               ElseIf .ActionResult <> ActionPath.ActionResults.DestFileExists AndAlso .ActionResult <> 0 Then
                  HasPathErrors = True
               End If
            End With
         Next
         ' Reached with -1 when there is no destination path, so nothing further is recorded.
         If idxPath < 0 Then Exit Sub

         ' The job's current node is saved here because InitSubfolder changes it. It is put back
         ' after each navigation so the caller sees the node it started with.
         Dim CurJob = JobSet(ftRequest.IdxRel, False)
         Dim CurNode As NodeItem = CurJob.CurrentNodeItem
         ' The new name is taken from the last destination path only. Other destinations are
         ' assumed to share it.
         NewName = ftRequest.ActionPaths(idxPath).NewFileName
         ToDir = cMELRADEX.MELRADEX_GetDirFromPath(NewName, True)
         ToFile = cMELRADEX.MELRADEX_GetFileFromPath(NewName)

         ' Example: Subfolder "Docs\" plus PrimaryFileName "report.txt" against NewName
         ' "Docs\Report.txt" matches ignoring case. That is treated as a case-only rename, and the
         ' request takes the new spelling "Report.txt".
         If NewName.Equals(ftRequest.Subfolder & ftRequest.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase) Then
            IsCaseChangeOnly = True
            ftRequest.PrimaryFileName = ToFile
            If ftRequest.IsFolder AndAlso Not ftRequest.FileActionsRow Is Nothing Then
               CurJob.InitSubfolder(ftRequest.Subfolder)
               ' The folder's node under its parent is renamed to the new casing. The current node
               ' is then restored because InitSubfolder moved it.
               CurJob.CurrentNodeItem.AddSubfolder(ToFile, Nothing).RenameNode(ToFile & "\", CurJob.CurrentNodeItem)
               CurJob.CurrentNodeItem = CurNode
            End If
            ' A case-only rename queues nothing, does not call WriteQueueTableItems and writes no
            ' history.
            Exit Sub
         ElseIf HasPathErrors OrElse CurJobItem.Roots.Count <> CurJobItem.Roots.NumValidPaths Then
            If ftRequest.IsFolder Then
               ' Four clones are queued for a folder. The new folder's contents and its entry in
               ' the new parent go at +5 s. The old folder's contents and the old entry go at +6
               ' s, so the new-name tasks fall due first.
               Dim UpdRequest As ZendaTec.FileTaskRequest = ftRequest.Clone(False, False, False)
               With UpdRequest
                  '--- This task will change the subfolder name for the rename.
                  .WhenToProcess = Date.UtcNow.AddSeconds(5)
                  .FileAction = FileTaskRequest.ActionRequests.FakeSubfolderRename
                  .ChangeEvent = MonitorChangeEvents.FileNameChanged
                  .Subfolder = NewName & "\"
                  .PrimaryFileName = "*"
                  ' The node key is the relation index, a bar and the upper-cased subfolder, so
                  ' requests for the same folder get the same key in any letter case.
                  .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                  ' The post-process bits are cleared and the DB and job-manager flags set only on
                  ' the "*" contents requests. The entry requests keep the original flags.
                  .Flags = (UpdRequest.Flags And Not RequestFlags.PostProcessMask) Or RequestFlags.AlsoAddToDB Or RequestFlags.JobMgrProcess
                  .IsFolder = False
                  .ParentRequestId = Guid.Empty
                  For Each ap1 As ActionPath In .ActionPaths
                     ' The file reference and USN are cleared on every clone, and ParentRequestId
                     ' is cleared too. This means the queued task is not tied to the file-system
                     ' identity or parent request of the original.
                     ap1.FRN = New FRN With {.FRN1 = 0L, .FRN2 = 0L}
                     ap1.USN = 0
                  Next
               End With
               cSyncWatch.QueueRequestToDBQueue(UpdRequest, MELRADEXCommon.EventCategory.QueueMgr_SubfolderInvalid, True, #1/1/1900#, True)
               UpdRequest = ftRequest.Clone(False, False, False)
               With UpdRequest
                  '--- This task will add an entry for the folder to the destination
                  '--- parent, so it shows up as a file until the parent finishes.
                  .WhenToProcess = Date.UtcNow.AddSeconds(5)
                  .FileAction = FileTaskRequest.ActionRequests.FakeSubfolderRename
                  .ChangeEvent = MonitorChangeEvents.FileNameChanged
                  .Subfolder = ToDir
                  .PrimaryFileName = ToFile
                  .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                  .IsFolder = True
                  .ParentRequestId = Guid.Empty
                  For Each ap1 As ActionPath In .ActionPaths
                     ap1.FRN = New FRN With {.FRN1 = 0L, .FRN2 = 0L}
                     ap1.USN = 0
                  Next
               End With
               cSyncWatch.QueueRequestToDBQueue(UpdRequest, MELRADEXCommon.EventCategory.QueueMgr_SubfolderInvalid, True, #1/1/1900#, True)
               UpdRequest = ftRequest.Clone(False, False, False)
               With UpdRequest
                  '--- This task will change the new folder's subfolder name for the rename.
                  .WhenToProcess = Date.UtcNow.AddSeconds(6)
                  .FileAction = FileTaskRequest.ActionRequests.FakeSubfolderRename
                  .ChangeEvent = MonitorChangeEvents.FileNameChanged
                  ' The old location is rebuilt from the request's original Subfolder and
                  ' PrimaryFileName, which the case-only branch did not reach to change.
                  .Subfolder = ftRequest.Subfolder & ftRequest.PrimaryFileName & "\"
                  .PrimaryFileName = "*"
                  .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                  .Flags = (UpdRequest.Flags And Not RequestFlags.PostProcessMask) Or RequestFlags.AlsoAddToDB Or RequestFlags.JobMgrProcess
                  .IsFolder = False
                  .ParentRequestId = Guid.Empty
                  For Each ap1 As ActionPath In .ActionPaths
                     ap1.FRN = New FRN With {.FRN1 = 0L, .FRN2 = 0L}
                     ap1.USN = 0
                  Next
               End With
               cSyncWatch.QueueRequestToDBQueue(UpdRequest, MELRADEXCommon.EventCategory.QueueMgr_SubfolderInvalid, True, #1/1/1900#, True)
               UpdRequest = ftRequest.Clone(False, False, False)
               With UpdRequest
                  .WhenToProcess = Date.UtcNow.AddSeconds(6)
                  .FileAction = FileTaskRequest.ActionRequests.FakeSubfolderRename
                  .ChangeEvent = MonitorChangeEvents.FileNameChanged
                  ' This last clone keeps the original IsFolder and Flags and points at the old
                  ' name in the old parent.
                  .Subfolder = ftRequest.Subfolder
                  .PrimaryFileName = ftRequest.PrimaryFileName
                  .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                  .ParentRequestId = Guid.Empty
                  For Each ap1 As ActionPath In .ActionPaths
                     ap1.FRN = New FRN With {.FRN1 = 0L, .FRN2 = 0L}
                     ap1.USN = 0
                  Next
               End With
               cSyncWatch.QueueRequestToDBQueue(UpdRequest, MELRADEXCommon.EventCategory.QueueMgr_SubfolderInvalid, True, #1/1/1900#, True)
            Else
               ' A file gets only two requests, both at +2 s: one for the new name in ToDir and
               ' one for the old name in the original subfolder.
               Dim UpdRequest As ZendaTec.FileTaskRequest = ftRequest.Clone(False, False, False)
               With UpdRequest
                  .WhenToProcess = Date.UtcNow.AddSeconds(2)
                  .FileAction = FileTaskRequest.ActionRequests.FakeSubfolderRename
                  .ChangeEvent = MonitorChangeEvents.FileNameChanged
                  .Subfolder = ToDir
                  .PrimaryFileName = ToFile
                  .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                  .ParentRequestId = Guid.Empty
                  For Each ap1 As ActionPath In .ActionPaths
                     ap1.FRN = New FRN With {.FRN1 = 0L, .FRN2 = 0L}
                     ap1.USN = 0
                  Next
               End With
               cSyncWatch.QueueRequestToDBQueue(UpdRequest, MELRADEXCommon.EventCategory.QueueMgr_SubfolderInvalid, True, #1/1/1900#, True)
               UpdRequest = ftRequest.Clone(False, False, False)
               With UpdRequest
                  .WhenToProcess = Date.UtcNow.AddSeconds(2)
                  .FileAction = FileTaskRequest.ActionRequests.FakeSubfolderRename
                  .ChangeEvent = MonitorChangeEvents.FileNameChanged
                  .Subfolder = ftRequest.Subfolder
                  .PrimaryFileName = ftRequest.PrimaryFileName
                  .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                  .ParentRequestId = Guid.Empty
                  For Each ap1 As ActionPath In .ActionPaths
                     ap1.FRN = New FRN With {.FRN1 = 0L, .FRN2 = 0L}
                     ap1.USN = 0
                  Next
               End With
               cSyncWatch.QueueRequestToDBQueue(UpdRequest, MELRADEXCommon.EventCategory.QueueMgr_SubfolderInvalid, True, #1/1/1900#, True)
            End If
         End If

         ' Called whether or not requests were queued above.
         cSyncWatch.WriteQueueTableItems()

         ' History is written only for multi-way rules. Rule number 0 exits before the rule table
         ' is indexed.
         If ftRequest.RuleNum = 0 OrElse Not CurJob.Rules(ftRequest.RuleNum).MultiWayRule Then Exit Sub

         Dim SaveFileId As Integer
         ' SaveFileId stays 0 when the request has no FileActions row.
         If Not ftRequest.FileActionsRow Is Nothing Then SaveFileId = DirectCast(ftRequest.FileActionsRow, FileActionsRow).FileId
         SaveHistoryTables(False, True, SaveFileId)
         ' Navigation starts at the old parent folder so its path can be compared with the
         ' destination directory.
         CurJob.InitSubfolder(ftRequest.Subfolder)
         Dim ToNode As NodeItem
         If CurJob.SubDir.Equals(ToDir, StringComparison.InvariantCultureIgnoreCase) Then
            cMELRADEX.cMELRADEXLog.InsertMsg("Rename is within the same folder.", True, True)
            ToNode = CurJob.CurrentNodeItem
            ' Despite its name, FileId holds the destination node's id here. It is used as NodeId
            ' in the queries and new rows below, while the record's own FileId comes from
            ' GetNewFileId.
            FileId = CurJob.CurrentNodeItem(False, True)
         Else
            cMELRADEX.cMELRADEXLog.InsertMsg("Renamed into a new folder.", True, True)
            CurJob.InitSubfolder(ToDir)
            ToNode = CurJob.CurrentNodeItem
            FileId = ToNode(True, True)
         End If
         ' The saved node is restored after either navigation, before ToNode is used.
         CurJob.CurrentNodeItem = CurNode
         ToNode.MayHaveHistory = True
         ' A folder's node is moved under the destination parent only when all destination paths
         ' completed.
         If ftRequest.IsFolder AndAlso AllDestPathsCompleted Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Renaming a folder. " & vbCrLf &
                        "OldName={0}" & vbCrLf &
                        "NewName={1}" & vbCrLf &
                        "NewParentNode={2}, ParentNodeId={3}", ftRequest.Subfolder & ftRequest.PrimaryFileName, NewName, ToNode.NodeItemId, FileId), True, True)
            With ToNode
               ' A node is created only if the new name is not already a child. The error and root
               ' checks repeat the test that queued follow-up requests, so both actions never
               ' happen for the same rename.
               If .FindSubNode(ToFile & "\") Is Nothing AndAlso
                  Not HasPathErrors AndAlso CurJobItem.Roots.Count = CurJobItem.Roots.NumValidPaths Then
                  .AddSubfolder(ftRequest.PrimaryFileName, Nothing).RenameNode(ToFile & "\", ToNode)
               End If
            End With
         End If

         '--- Add / update the FileActions and FileHistory record(s) for the to file.
         Dim ExpectedRecsUpdated As Integer
         Try
            ' Taken inside the Try so that the Finally below always releases it, even when a query
            ' or row update throws.
            cSyncCommon.LockTables.WaitOne()
            Dim FileActionsRecord As FileActionsRow
            Dim FileActionsRows() As FileActionsRow
            ' Jet takes positional "?" placeholders, while other providers take named parameters.
            ' The values and names passed are the same in both forms.
            If cAdoNet.IsJet Then
               cAdoNet.FillDataTable("Select * from FileActions Where RelationId=? And NodeId=? and FileName=?", Nothing, 1, 600,
                  New Object() {CurJob.Id, FileId, ToFile}, New String() {"@RelationId", "@NodeId", "@FileName"}, True,
                  cSyncDBAccess.Tables.FileActions, ExpectedRecsUpdated, Nothing, Nothing, False)
            Else
               cAdoNet.FillDataTable("Select * from FileActions Where RelationId=@RelationId And NodeId=@NodeId and FileName=@FileName", Nothing, 1, 600,
                  New Object() {CurJob.Id, FileId, ToFile}, New String() {"@RelationId", "@NodeId", "@FileName"}, True,
                  cSyncDBAccess.Tables.FileActions, ExpectedRecsUpdated, Nothing, Nothing, False)
            End If
            ' The filled table is then filtered in memory, so rows already loaded that match the
            ' key are found too. Only the first match is used.
            FileActionsRows = (From fa In cSyncDBAccess.Tables.FileActions Where fa.RelationId = CurJob.Id AndAlso fa.NodeId = FileId AndAlso fa.FileName = ToFile Select fa).ToArray
            If FileActionsRows.Length > 0 Then
               FileActionsRecord = FileActionsRows(0)
            Else
               ' A new row gets a newly issued FileId from the job and the destination node id. It
               ' stays detached until the RowState check below.
               FileActionsRecord = cSyncDBAccess.Tables.FileActions.NewFileActionsRow
               FileActionsRecord.RelationId = CurJob.Id
               FileActionsRecord.FileId = CurJob.GetNewFileId()
               FileActionsRecord.NodeId = FileId
            End If
            With FileActionsRecord
               '--- This record is for the to file.
               .ArchiveVersion = 0
               .FileName = ToFile
               .Flags = CInt(ftRequest.FileActnFlags)
               .Method = CurJob.Rules(ftRequest.RuleNum).Method
               .RuleNumber = ftRequest.RuleNum
               ' SaveHistory depends on the job setting, because the multi-way test is already
               ' guaranteed by the earlier exit.
               .SaveHistory = CurJob.SavesHistory AndAlso CurJob.Rules(ftRequest.RuleNum).MultiWayRule
               ' A detached row is new and is always counted as a pending update. An existing row
               ' is counted only if it still differs after VerifyFileActionsRowChanged.
               If .RowState = DataRowState.Detached Then
                  cSyncDBAccess.Tables.FileActions.AddFileActionsRow(FileActionsRecord)
                  g_NumPendingUpdates += 1
                  If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("FileActions record added from rename for " & NewName & ", FileId=" & .FileId & ", NodeId=" & .NodeId, True, True)
               Else
                  VerifyFileActionsRowChanged(FileActionsRecord)
                  If Not .RowState = DataRowState.Unchanged Then
                     g_NumPendingUpdates += 1
                     If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("FileActions record updated from rename for " & NewName & ", FileId=" & .FileId & ", NodeId=" & .NodeId, True, True)
                  End If
               End If
            End With

            '--- History record(s) corresponding to the FileActions record(s).
            If FileActionsRows.Length > 0 Then
               ' History rows are loaded only for an existing FileActions row, because a new row
               ' has a fresh FileId with no history yet.
               If cAdoNet.IsJet Then
                  cAdoNet.FillDataTable("Select * from FileHistory Where RelationId=? And NodeId=? and FileId=?", Nothing, 1, 600,
                     New Object() {CurJob.Id, FileId, FileActionsRecord.FileId}, New String() {"@RelationId", "@NodeId", "@FileId"},
                     True, cSyncDBAccess.Tables.FileHistory, ExpectedRecsUpdated, Nothing, Nothing, False)
               Else
                  cAdoNet.FillDataTable("Select * from FileHistory Where RelationId=@RelationId And NodeId=@NodeId and FileId=@FileId", Nothing, 1, 600,
                     New Object() {CurJob.Id, FileId, FileActionsRecord.FileId}, New String() {"@RelationId", "@NodeId", "@FileId"},
                     True, cSyncDBAccess.Tables.FileHistory, ExpectedRecsUpdated, Nothing, Nothing, False)
               End If
            End If
            '--- Do the copies for all the roots.
            For Each ap As ActionPath In ftRequest.ActionPaths
               Dim FileHistoryRecord As FileHistoryRow = Nothing
               ' Rows are keyed by relation, FileId and the root's PathNum, not by RootIndex. Each
               ' action path, the source included, gets one row.
               If FileActionsRows.Length > 0 Then FileHistoryRecord = cSyncDBAccess.Tables.FileHistory.FindByRelationIdFileIdRootNumber(CurJob.Id, FileActionsRecord.FileId, CShort(CurJob.Roots.Item(ap.RootIndex).PathNum))
               If FileHistoryRecord Is Nothing Then
                  FileHistoryRecord = cSyncDBAccess.Tables.FileHistory.NewFileHistoryRow
                  With FileHistoryRecord
                     .RelationId = CurJob.Id
                     .NodeId = FileActionsRecord.NodeId
                     .FileId = FileActionsRecord.FileId
                     .RootNumber = CShort(CurJob.Roots.Item(ap.RootIndex).PathNum)
                     .OrigAttr = 0
                     .OrigDate = 0
                  End With
               End If
               With FileHistoryRecord
                  ' The FILETIME is divided by 1000 as a Double and CLng rounds half to even. So
                  ' 2,500 gives 2, 3,500 gives 4 and 12,345,678 gives 12,346.
                  .AlterDate = CLng(ap.SuperOpenParams.NewLastWriteTime / 1000)
                  .Attributes = ap.SuperOpenParams.NewAttributes
                  .CreateDate = .AlterDate
                  .DirAction = SyncCommon.SyncActions.FileCopy
                  .FileAction = SyncCommon.SyncActions.FileCopy
                  .FileName = ""
                  .FileSize = ap.SuperOpenParams.NewFileSize
                  .Flags = ap.FileHistFlags
                  .OrigDirAction = 0
                  .OrigFileAction = 0
                  ' By default OrigDate equals AlterDate and OrigAttr equals Attributes. The
                  ' branches below break that equality for an incomplete source path and for
                  ' failed or new successful destinations.
                  .OrigDate = .AlterDate
                  .OrigAttr = .Attributes

                  '--- Do the updates accordingly.
                  If ap.IsSourcePath Then
                     ' While some destinations are still pending, the source's OrigDate is cleared
                     ' so it no longer equals AlterDate.
                     If Not AllDestPathsCompleted Then .OrigDate = 0
                  ElseIf ap.ActionResult <> ActionPath.ActionResults.DestFileExists Then
                     ' A successful new destination row takes the current write time and
                     ' attributes, which the first loop did not clear for these paths. An existing
                     ' row keeps the values set from New* above.
                     If ap.ActionResult = 0 Then
                        If .RowState = DataRowState.Detached Then
                           .AlterDate = CLng(ap.SuperOpenParams.CurLastWriteTime / 1000)
                           .Attributes = ap.SuperOpenParams.CurAttributes
                           .CreateDate = CLng(ap.SuperOpenParams.CurLastWriteTime / 1000)
                           .OrigDate = 0
                           .OrigAttr = 0
                        End If
                     Else
                        ' A failed destination has its dates and originals zeroed whether the row
                        ' is new or existing. A DestFileExists destination skips both branches.
                        .AlterDate = 0
                        .CreateDate = 0
                        .OrigDate = 0
                        .OrigAttr = 0
                     End If
                     If ap.ActionResult <> 0 Then cMELRADEX.cMELRADEXLog.InsertMsg("File rename failed on root = " & ap.RootIndex, True, True)
                  End If
                  ' New rows are added and also pushed into ToNode's cache for that root. Updated
                  ' rows count as pending only if VerifyFileHistoryRowChanged leaves them
                  ' modified.
                  If .RowState = DataRowState.Detached Then
                     cSyncDBAccess.Tables.FileHistory.AddFileHistoryRow(FileHistoryRecord)
                     g_NumPendingUpdates += 1
                     If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("FileHistory record added for " & ToFile & ", FileId=" & .FileId & ", RootNumber=" & .RootNumber & ", FileAction=" & CType(.FileAction, SyncCommon.SyncActions).ToString & ", DirAction=" & CType(.DirAction, SyncCommon.SyncActions).ToString & ", " & "(AlterDate=OrigDate)=" & (.AlterDate = .OrigDate), True, True)
                     ToNode.UpdateCacheForFile(ap.RootIndex, FileActionsRecord, FileHistoryRecord)
                  Else
                     VerifyFileHistoryRowChanged(FileHistoryRecord)
                     If Not .RowState = DataRowState.Unchanged Then
                        g_NumPendingUpdates += 1
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("FileHistory record updated for " & ToFile & ", FileId=" & .FileId & ", RootNumber=" & .RootNumber & ", FileAction=" & Hist(ap.RootIndex).FileAction.ToString & ", DirAction=" & Hist(ap.RootIndex).DirAction.ToString & ", " & "(AlterDate=OrigDate)=" & (.AlterDate = .OrigDate), True, True)
                     End If
                  End If
               End With
            Next
            ' This save comes after all roots are processed and passes 0 as the FileId. The
            ' earlier save passed the request's FileActions FileId.
            SaveHistoryTables(False, True, 0)
         Catch ex As Exception
            ' Rethrown so the mutex is released in the Finally. The outer handler then reports the
            ' error instead of passing it to the caller.
            Throw
         Finally
            cSyncCommon.LockTables.ReleaseMutex()
         End Try

      Catch ex As Exception
         ' Any failure in the method ends here, so callers never see an exception from this
         ' routine.
         AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
      Finally
         cMELRADEX.MELRADEX_RoutinePop(RoutineLabel)
      End Try
   End Sub

   ''' <summary>
   ''' Only lowers the caller's count of expected destination paths by one, with no lower bound.
   ''' </summary>
   Private Sub DisableFilePath(ByRef ExpectedDestPaths As Integer)
      ExpectedDestPaths -= 1
   End Sub

   Private Function GetRootNames() As String()
      ' The array is zero-based with one entry per root. With no roots the bound is -1, giving an
      ' empty array and no loop passes.
      Dim RootNames(CurJobItem.Roots.Count - 1) As String
      For RootIndex As Integer = 0 To CurJobItem.Roots.Count - 1
         ' Roots.Item is indexed from 1, so array slot 0 holds root 1.
         RootNames(RootIndex) = CurJobItem.Roots.Item(RootIndex + 1)(True)
      Next
      Return RootNames
   End Function

End Module
