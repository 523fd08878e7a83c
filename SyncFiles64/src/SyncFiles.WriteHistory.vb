' Stores per-file synchronization history in the FileActions and FileHistory data tables held by
' cSyncDBAccess. WriteFileHistory reads module-level state: the Actn* values, the 1-based Hist
' array with one entry per root of CurJobItem, DirFound, ProcessDirsOnly and SyncRunMode. From
' these it creates any missing rows and decides whether the history should be deleted; if it is
' kept, changed values are copied into the rows. After editing a row it calls
' VerifyFileActionsRowChanged or VerifyFileHistoryRowChanged, which set the row back to Unchanged
' when every column equals its original version, so g_NumPendingUpdates only grows for real edits.
' SyncCloseJob saves the history tables and the watch queue at the end of a job, and
' AttrWithoutCopying applies a rule's forced attribute bits.
Imports MELRADEXComServiceSetLib.MELRADEXComServiceSet
Imports MELRADEXMsgManager4
Imports MELRADEXDBLib4.MELRADEXDBTransLib.MELRADEXDBTrans4
Imports SyncDBLib.DBSyncDBAccess
Imports SyncDBLib.DBTables
Imports SyncObjSecurityLib.SyncObjSecurity4
Imports SyncQMgrLib.SyncQMgr
Imports System.Runtime.InteropServices
Imports ZendaTec
Imports ZendaTec.FileTaskRequest
Imports MELRADEXEnumLib.WinAPIs
Imports DorleTra.MELRADEXCommonTools
Imports SyncCommonLib.SyncCommon

Partial Module SyncFiles
    ''' <summary>   Write history. </summary>

    Private Function WriteFileHistory(ByVal TriggerRequest As FileTaskRequest) As Boolean
        ' Returns True unless an exception is caught. Every exit path still runs the Finally
        ' block, so SaveHistoryTables(False, False, 0) is called and the routine stack entry
        ' pushed below is popped. This includes the test-mode return, both delete-and-exit
        ' branches and the early return when a root has an Add action.
        Const cRoutine As String = "SyncFiles.WriteFileHistory"
        ' LastHist is the 1-based root index used by every loop. DeletedPaths counts roots that no
        ' longer need history. OrigHist becomes True once any stored FileHistory row differs from
        ' Hist, and UpdHist once the FileActions row differs from the Actn* values.
        Dim LastHist As Integer, ThisRtn As Integer, DeletedPaths As Integer
        ' AsscHistExists records that this call added a row, so the deletion branch saves those
        ' rows before deleting the history.
        Dim UpdHist As Boolean, FileListChanged As Boolean, AsscHistExists As Boolean
        Dim OrigHist As Boolean
        Dim ActionsFlags As Integer
        Dim HistPath As String
        Dim ErrMsg As String = ""

        ' Default result; only the Catch block changes it to False.
        WriteFileHistory = True
        Try 'Catch
            ThisRtn = cMELRADEX.MELRADEX_RoutinePush(cRoutine, -2) 'Entering routine. Push onto stack.
            ' Test mode writes nothing in this routine, although the Finally block still saves the
            ' tables.
            If SyncRunMode = SyncRunModes.TestMode Then Return True

            'If the root folder was found then add the existing archives folder to the node (folder) list.
            If DirFound AndAlso SyncRunMode = SyncRunModes.SyncMode Then
                ' Only in sync mode with the folder found is the current file name added as a
                ' subfolder of the current node.
                Dim NewNodeId = CurJobItem.CurrentNodeItem.AddSubfolder(ActnFileName, Nothing)(True, False)
            End If

            'If NOT saving history then delete it.
            If Not ActnSaveHistory OrElse ActnRuleNum = 0 Then
                ' A rule number of 0 is treated the same as history being switched off.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg($"SyncRunMode={SyncRunMode.ToString}, " &
                                           $"ActnSaveHistory={ActnSaveHistory}, ActnRuleNum={ActnRuleNum}, DirFound={DirFound}", True, True)
                ' Existing history for the file is deleted and the routine leaves; the table save
                ' happens in the Finally block.
                DeleteDBHistory(False)
                Exit Function
            End If

            'When we get to this point we know that we want to save history.
            'If necessary check and remove duplicate history data from the arrays.
            VerifyHistory()

            'If this file does not have a FileActionsRow then add it.
            If ActnFileActionsRow Is Nothing Then
                ' The current node is flagged as possibly holding history before its new
                ' FileActions row is built.
                CurJobItem.CurrentNodeItem.MayHaveHistory = True
                'This is the first call for a new file, so treat it as an add.
                ActnFileActionsRow = cSyncDBAccess.Tables.FileActions.NewFileActionsRow
                ' The row takes its identity from the job (RelationId), a newly allocated FileId
                ' and the current node, and its other columns from the Actn* module values.
                With ActnFileActionsRow
                    .RelationId = CurJobItem.Id
                    .FileId = CurJobItem.GetNewFileId()
                    .NodeId = CurJobItem.CurrentNodeItem(True, True)
                    .ArchiveVersion = ActnArchiveVersion
                    .FileName = ActnFileName
                    .Flags = CInt(ActnFlags)
                    .Method = CByte(ActnMethod)
                    .RuleNumber = ActnRuleNum
                    .SaveHistory = ActnSaveHistory
                End With
                cSyncDBAccess.Tables.FileActions.AddFileActionsRow(ActnFileActionsRow)
                ' The counter is raised once for each row added or left changed by this routine.
                g_NumPendingUpdates += 1
                AsscHistExists = True

                cMELRADEX.cMELRADEXLog.InsertMsg("FileActions record added for " & ActnFileName &
                                       ", FileId=" & ActnFileActionsRow.FileId &
                                       ", NodeId=" & ActnFileActionsRow.NodeId, True, True)
            End If

            ' First pass over the roots. Del and 0 are both folded into Undefined, so a root whose
            ' copy was deleted looks like a root with no pending action. FileListChanged becomes
            ' True when any root still has a file action other than LinkCopy, Mov or Undefined.
            For LastHist = 1 To CurJobItem.Roots.Count
                With Hist(LastHist)
                    If .FileAction = SyncActions.Del OrElse .FileAction = 0 Then
                        .FileAction = SyncActions.Undefined
                    End If
                    If .DirAction = SyncActions.Del OrElse .DirAction = 0 Then
                        .DirAction = SyncActions.Undefined
                    End If
                    If .FileAction <> SyncActions.LinkCopy AndAlso .FileAction <> SyncActions.Mov AndAlso
                       .FileAction <> SyncActions.Undefined Then FileListChanged = True
                End With
                ' Roots without a FileHistory row get one now. It is keyed by the job, by the node
                ' and file ids of the FileActions row, and by the root's PathNum.
                If Hist(LastHist).FileHistoryRow Is Nothing Then
                    Hist(LastHist).FileHistoryRow = cSyncDBAccess.Tables.FileHistory.NewFileHistoryRow()
                    With Hist(LastHist).FileHistoryRow
                        .RelationId = CurJobItem.Id
                        .NodeId = ActnFileActionsRow.NodeId
                        .FileId = ActnFileActionsRow.FileId
                        .RootNumber = CShort(CurJobItem.Roots(LastHist).PathNum)
                        ' FileName is stored empty when it equals the FileActions file name. The
                        ' comparison below applies the same rule, so an empty stored name still
                        ' matches.
                        HistPath = If(Hist(LastHist).FileName, "")
                        If HistPath = ActnFileName Then HistPath = "" 'Saves space in FileHistory Table.
                        ' Hist dates are divided by 1000 and rounded to whole values for storage;
                        ' for example, 1234567 becomes 1235. The same scaling is used in every
                        ' later comparison and update.
                        .AlterDate = CLng(Hist(LastHist).AlterDate / 1000)
                        .Attributes = CInt(Hist(LastHist).Attr)
                        .CreateDate = CLng(Hist(LastHist).CreateDate / 1000)
                        .DirAction = CByte(Hist(LastHist).DirAction)
                        .FileAction = CByte(Hist(LastHist).FileAction)
                        .FileName = HistPath
                        .FileSize = Hist(LastHist).FileSize
                        .Flags = CInt(Hist(LastHist).Flags)
                        ' The original attributes and date are recorded only for a valid root with
                        ' no pending file or directory action; otherwise both are stored as 0.
                        If Hist(LastHist).FileAction = SyncActions.Undefined AndAlso
                           Hist(LastHist).DirAction = SyncActions.Undefined AndAlso
                           CurJobItem.Roots(LastHist).IsValid Then
                            .OrigAttr = CInt(Hist(LastHist).OrigAttr)
                            .OrigDate = CLng(Hist(LastHist).OrigDate / 1000)
                        Else
                            .OrigAttr = 0
                            .OrigDate = 0
                        End If
                        .OrigDirAction = 0
                        .OrigFileAction = 0
                    End With
                    cSyncDBAccess.Tables.FileHistory.AddFileHistoryRow(Hist(LastHist).FileHistoryRow)
                    g_NumPendingUpdates += 1
                    AsscHistExists = True

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        With Hist(LastHist).FileHistoryRow
                            cMELRADEX.cMELRADEXLog.InsertMsg("FileHistory record added for " & ActnFileName &
                                               ", FileId=" & .FileId & ", RootNumber=" & .RootNumber &
                                               ", FileAction=" & CType(.FileAction, SyncActions).ToString &
                                               ", DirAction=" & CType(.DirAction, SyncActions).ToString &
                                               ", (AlterDate=OrigDate)=" & (.AlterDate = .OrigDate), True, True)
                        End With
                    End If

                End If
            Next LastHist

            ' If any root is being added, the routine returns here and skips the deletion test and
            ' the update comparison. Rows created above are still saved by the Finally block.
            For LastHist = 1 To CurJobItem.Roots.Count
                With Hist(LastHist)
                    If .FileAction = SyncActions.Add OrElse .DirAction = SyncActions.Add Then
                        Return True
                    End If
                End With
            Next LastHist

            'Initialize for the update loop.
            UpdHist = False
            ' Clears only the StaleHist bit of ActnFlags, leaving the other bits as they are,
            ' before the FileActions comparison below.
            ActnFlags = CType(CInt(ActnFlags) And Not CInt(FileActionsFlags.StaleHist), FileActionsFlags)
            For LastHist = 1 To CurJobItem.Roots.Count
                ' Second pass. A root counts as deleted when its AlterDate and ArchiveSelVer are
                ' both 0, neither action is Mov and its folder is valid. If every root counts, the
                ' history is dropped further down.
                With Hist(LastHist)
                    'Determine if all AlterDates are marked invalid, changed or same as original.
                    If .AlterDate = 0 AndAlso
                       .ArchiveSelVer = 0 AndAlso
                       .FileAction <> SyncActions.Mov AndAlso
                       .DirAction <> SyncActions.Mov AndAlso
                       CurJobItem.Roots(LastHist).IsFolderValid Then
                        DeletedPaths += 1
                    End If
                    'Determine if history should be deleted because OrigDate has changed.
                    'OrigDate is the last history, not the last operation.
                    If Not FileListChanged AndAlso .FileAction = SyncActions.Mov OrElse
                       .FileAction = SyncActions.Undefined AndAlso .DirAction = SyncActions.Undefined Then
                        ' The enclosing test groups as (Not FileListChanged AndAlso FileAction =
                        ' Mov) OrElse (both actions Undefined), because AndAlso binds tighter than
                        ' OrElse.
                        Dim NewComServiceName As String = CurJobItem.Roots(LastHist).ComServiceName
                        ' For a root whose folder is not valid, the current date and attributes
                        ' are put back to the originals. For a valid folder the originals are
                        ' instead moved forward to the current values, except for a Mov when the
                        ' file list did not change.
                        If Not CurJobItem.Roots(LastHist).IsFolderValid Then
                            If .OrigAttr <> .Attr OrElse .OrigDate <> .AlterDate Then
                                .AlterDate = .OrigDate
                                .Attr = .OrigAttr
                            End If
                        End If
                        If FileListChanged OrElse .FileAction <> SyncActions.Mov Then
                            If CurJobItem.Roots(LastHist).IsFolderValid Then
                                .OrigDate = .AlterDate
                                .OrigAttr = .Attr
                            End If
                        End If
                        ' The search stops at the first root that differs: once OrigHist is True,
                        ' the remaining roots skip the comparison, because the update below
                        ' rewrites every root anyway.
                        If Not OrigHist Then
                            HistPath = If(Hist(LastHist).FileName, "")
                            If HistPath = ActnFileName Then HistPath = "" 'Saves space in FileHistory Table.
                            With Hist(LastHist).FileHistoryRow
                                ' When the directory was found, AlterDate and FileSize themselves
                                ' are not compared, only whether AlterDate and OrigDate are zero
                                ' on both sides. The Archive bit is masked out in both branches.
                                ' Dates differ only by more than 10000 stored units, so a row
                                ' OrigDate of 5000 against a Hist OrigDate of 14999000 (14999
                                ' scaled) still counts as equal. Values adjusted earlier in this
                                ' iteration are the ones compared.
                                If DirFound Then
                                    If (.Attributes And Not CInt(FileAttributes.Archive)) <> (CInt(Hist(LastHist).Attr) And Not CInt(FileAttributes.Archive)) OrElse
                                       .DirAction <> CByte(Hist(LastHist).DirAction) OrElse
                                       .FileAction <> CByte(Hist(LastHist).FileAction) OrElse
                                       .FileName <> HistPath OrElse
                                       .Flags <> CInt(Hist(LastHist).Flags) OrElse
                                       .OrigAttr <> CInt(Hist(LastHist).OrigAttr) OrElse
                                       Math.Abs(.OrigDate - CLng(Hist(LastHist).OrigDate / 1000)) > 10000 OrElse
                                       .OrigDirAction <> CByte(Hist(LastHist).OrigDirAction) OrElse
                                       .OrigFileAction <> CByte(Hist(LastHist).OrigFileAction) OrElse
                                       (.AlterDate <> 0 <> (Hist(LastHist).AlterDate <> 0)) OrElse
                                       (.OrigDate <> 0 <> (Hist(LastHist).OrigDate <> 0)) OrElse
                                       Math.Abs(.CreateDate - CLng(Hist(LastHist).CreateDate / 1000)) > 10000 Then
                                        OrigHist = True
                                    End If
                                ElseIf Math.Abs(.AlterDate - CLng(Hist(LastHist).AlterDate / 1000)) > 10000 OrElse
                                   (.Attributes And Not CInt(FileAttributes.Archive)) <> (CInt(Hist(LastHist).Attr) And Not CInt(FileAttributes.Archive)) OrElse
                                   .DirAction <> CByte(Hist(LastHist).DirAction) OrElse
                                   .FileAction <> CByte(Hist(LastHist).FileAction) OrElse
                                   .FileName <> HistPath OrElse
                                   .FileSize <> Hist(LastHist).FileSize OrElse
                                   .Flags <> CInt(Hist(LastHist).Flags) OrElse
                                   .OrigAttr <> CInt(Hist(LastHist).OrigAttr) OrElse
                                   Math.Abs(.CreateDate - CLng(Hist(LastHist).CreateDate / 1000)) > 10000 OrElse
                                   Math.Abs(.OrigDate - CLng(Hist(LastHist).OrigDate / 1000)) > 10000 OrElse
                                   .OrigDirAction <> CByte(Hist(LastHist).OrigDirAction) OrElse
                                   .OrigFileAction <> CByte(Hist(LastHist).OrigFileAction) Then
                                    OrigHist = True
                                End If
                            End With
                        End If
                    End If
                End With
            Next LastHist

            'Determine if the FileActions row has changed.
            With ActnFileActionsRow
                ' ActionsFlags selects which Flags bits are compared. It is -1 (all bits) when the
                ' directory was found outside dirs-only processing, or in sync mode. Outside sync
                ' mode the ToBeDeleted bit is then dropped, and in every other case it is 0 (no
                ' bits). So outside sync mode, a stored row that differs only in ToBeDeleted does
                ' not set UpdHist.
                If ((DirFound AndAlso Not ProcessDirsOnly) OrElse SyncRunMode = SyncRunModes.SyncMode) Then
                    ActionsFlags = -1
                    If SyncRunMode <> SyncRunModes.SyncMode Then _
                            ActionsFlags = ActionsFlags And Not CInt(FileActionsFlags.ToBeDeleted)
                Else
                    ActionsFlags = 0
                End If
                If .FileName <> ActnFileName OrElse
                           ((.Flags And ActionsFlags) <> (CInt(ActnFlags) And ActionsFlags)) OrElse
                           .Method <> CByte(ActnMethod) OrElse .RuleNumber <> CShort(ActnRuleNum) OrElse
                           .ArchiveVersion <> ActnArchiveVersion OrElse
                           .SaveHistory <> ActnSaveHistory Then
                    UpdHist = True
                End If
            End With

            'Now Finally decide if we need to delete and if so do it.
            If DeletedPaths = CurJobItem.Roots.Count Then 'Don't need history.
                If (ProcessDirsOnly OrElse Not DirFound) Then 'Cant delete history unless we process the directory.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Deleting history. DeletedPaths={DeletedPaths}, Rel.Roots.Count={CurJobItem.Roots.Count}, ProcessDirsOnly={ProcessDirsOnly}, DirFound={DirFound}", True, True)
                    ' Rows added earlier in this call are saved first with
                    ' SaveHistoryTables(False, True, 0), then DeleteDBHistory runs.
                    If AsscHistExists Then SaveHistoryTables(False, True, 0) 'Save any history that we entered in this routine.
                    DeleteDBHistory(False)
                End If
                Exit Function
            End If

            If UpdHist Then
                With ActnFileActionsRow
                    '.RelationId Don't need to update.
                    '.NodeId is already set.
                    '.FileId is already set.
                    .ArchiveVersion = ActnArchiveVersion
                    .FileName = ActnFileName
                    .Flags = CInt(ActnFlags)
                    .Method = CByte(ActnMethod)
                    .RuleNumber = ActnRuleNum
                    .SaveHistory = ActnSaveHistory
                    ' VerifyFileActionsRowChanged resets the row to Unchanged when every value
                    ' equals its original, so the log entry and counter only follow a real change.
                    ' A row added in this call stays Added.
                    VerifyFileActionsRowChanged()
                    If .RowState <> DataRowState.Unchanged Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("FileActions record updated for " & ActnFileName &
                                               ", FileId=" & .FileId & ", NodeId=" & .NodeId, True, True)
                        g_NumPendingUpdates += 1
                    End If
                End With
            End If

            'Update the FileHistoryRow if any values have changed.
            If OrigHist Then
                ' When any root differed, every root's row is rewritten from Hist. Unlike row
                ' creation, OrigAttr and OrigDate are copied whatever the actions are, while
                ' OrigDirAction and OrigFileAction are stored as 0.
                For LastHist = 1 To CurJobItem.Roots.Count
                    Dim NewComServiceName As String = CurJobItem.Roots(LastHist).ComServiceName

                    With Hist(LastHist).FileHistoryRow
                        HistPath = If(Hist(LastHist).FileName, "")
                        If HistPath = ActnFileName Then HistPath = "" 'Saves space in FileHistory Table.
                        .AlterDate = CLng(Hist(LastHist).AlterDate / 1000)
                        .Attributes = CInt(Hist(LastHist).Attr)
                        .CreateDate = CLng(Hist(LastHist).CreateDate / 1000)
                        .DirAction = CByte(Hist(LastHist).DirAction)
                        .FileAction = CByte(Hist(LastHist).FileAction)
                        .FileName = HistPath
                        .FileSize = Hist(LastHist).FileSize
                        .Flags = CInt(Hist(LastHist).Flags)
                        .OrigAttr = CInt(Hist(LastHist).OrigAttr)
                        .OrigDate = CLng(Hist(LastHist).OrigDate / 1000)
                        .OrigDirAction = 0
                        .OrigFileAction = 0

                        ' Each row is checked on its own, so a root whose values did not change
                        ' returns to Unchanged and is neither counted nor logged.
                        VerifyFileHistoryRowChanged(Hist(LastHist).FileHistoryRow)
                        If .RowState <> DataRowState.Unchanged Then
                            g_NumPendingUpdates += 1
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg($"FileHistory record updated for '{ActnFileName}', " &
                                           $"FileId={.FileId}, RootNumber={.RootNumber}, " &
                                           $"FileAction={Hist(LastHist).FileAction.ToString}, DirAction={Hist(LastHist).DirAction.ToString}, " &
                                           $"AlterDate={.AlterDate}, OrigDate={.OrigDate}, Match={.AlterDate = .OrigDate}", True, True)
                        End If
                    End With
                Next LastHist
            End If
        Catch ex As Exception
            ' Errors are reported and turned into a False result rather than rethrown.
            AssertDebugNotify(ex, ErrMsg, "", "", True, MsgBoxStyle.OkOnly)
            WriteFileHistory = False
        Finally
            SaveHistoryTables(False, False, 0)
            ' Pops the stack entry pushed at the start, after the save above has run.
            cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        End Try
    End Function

    ''' <summary>
    ''' Resets a FileActions row to Unchanged when its current values equal its original values, so
    ''' assigning identical values is not treated as an edit. Without an argument it checks
    ''' ActnFileActionsRow. Errors are attached and rethrown for the caller's handler to report.
    ''' </summary>
    Public Sub VerifyFileActionsRowChanged(Optional FileActionsRow As FileActionsRow = Nothing)

        Try 'Catch

            If FileActionsRow Is Nothing Then FileActionsRow = ActnFileActionsRow

            With FileActionsRow
                ' The test groups as (neither Modified nor Detached) OrElse no Original version.
                ' Only a Modified or Detached row that has an Original version is examined; Added
                ' and Unchanged rows return at once.
                If .RowState <> DataRowState.Modified AndAlso
                   .RowState <> DataRowState.Detached OrElse
                   Not .HasVersion(DataRowVersion.Original) Then Return 'Not a change used to start an update.

                'This block checks each column to see if it changed
                'If any column is changed then leave the status alone.
                If .ArchiveVersion <> CType(.Item(cSyncDBAccess.Tables.FileActions.ArchiveVersionColumn,
                                            DataRowVersion.Original), Integer) Then Return
                If .FileName <> CType(.Item(cSyncDBAccess.Tables.FileActions.FileNameColumn,
                                           DataRowVersion.Original), String) Then Return
                If .Flags <> CType(.Item(cSyncDBAccess.Tables.FileActions.FlagsColumn,
                                       DataRowVersion.Original), Integer) Then Return
                If .Method <> CType(.Item(cSyncDBAccess.Tables.FileActions.MethodColumn,
                                        DataRowVersion.Original), Byte) Then Return
                If .RuleNumber <> CType(.Item(cSyncDBAccess.Tables.FileActions.RuleNumberColumn,
                                            DataRowVersion.Original), Short) Then Return
                If .SaveHistory <> CType(.Item(cSyncDBAccess.Tables.FileActions.SaveHistoryColumn,
                                           DataRowVersion.Original), Boolean) Then Return

                'Current and Original versions have same values for all columns.
                .AcceptChanges()
            End With
            ' This log entry is reached only after a reset, because every column mismatch returns
            ' earlier.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("VerifyFileActionsRowChanged: Row state reset to Unchanged for Table=FileActions", True, True)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Applies the same check as VerifyFileActionsRowChanged to a FileHistory row, comparing all
    ''' twelve stored columns against their original versions. Unlike that routine, it does not fall
    ''' back to a default when no row is given; a missing row is raised as an error.
    ''' </summary>
    Public Sub VerifyFileHistoryRowChanged(ByVal HistRow As FileHistoryRow)

        Try 'Catch

            If HistRow Is Nothing Then Throw New InvalidOperationException("VerifyFileHistoryRowChanged: HistRow is Nothing")
            With HistRow
                If .RowState <> DataRowState.Modified AndAlso
                   .RowState <> DataRowState.Detached OrElse
                   Not .HasVersion(DataRowVersion.Original) Then Exit Sub 'Not a change used to start an update.

                'This block checks each column to see if it changed
                'If any column is changed then leave the status alone.
                If .AlterDate <> CType(.Item(cSyncDBAccess.Tables.FileHistory.AlterDateColumn,
                                        DataRowVersion.Original), Decimal) Then Exit Sub
                If .Attributes <> CType(.Item(cSyncDBAccess.Tables.FileHistory.AttributesColumn,
                                            DataRowVersion.Original), Integer) Then Exit Sub
                If .CreateDate <> CType(.Item(cSyncDBAccess.Tables.FileHistory.CreateDateColumn,
                                            DataRowVersion.Original), Decimal) Then Exit Sub
                If .DirAction <> CType(.Item(cSyncDBAccess.Tables.FileHistory.DirActionColumn,
                                            DataRowVersion.Original), Byte) Then Exit Sub
                If .FileAction <> CType(.Item(cSyncDBAccess.Tables.FileHistory.FileActionColumn,
                                            DataRowVersion.Original), Byte) Then Exit Sub
                If .FileName <> CType(.Item(cSyncDBAccess.Tables.FileHistory.FileNameColumn,
                                           DataRowVersion.Original), String) Then Exit Sub
                If .FileSize <> CType(.Item(cSyncDBAccess.Tables.FileHistory.FileSizeColumn,
                                           DataRowVersion.Original), Decimal) Then Exit Sub
                If .Flags <> CType(.Item(cSyncDBAccess.Tables.FileHistory.FlagsColumn,
                                        DataRowVersion.Original), Integer) Then Exit Sub
                If .OrigAttr <> CType(.Item(cSyncDBAccess.Tables.FileHistory.OrigAttrColumn,
                                           DataRowVersion.Original), Integer) Then Exit Sub
                If .OrigDate <> CType(.Item(cSyncDBAccess.Tables.FileHistory.OrigDateColumn,
                                           DataRowVersion.Original), Decimal) Then Exit Sub
                If .OrigDirAction <> CType(.Item(cSyncDBAccess.Tables.FileHistory.OrigDirActionColumn,
                                             DataRowVersion.Original), Byte) Then Exit Sub
                If .OrigFileAction <> CType(.Item(cSyncDBAccess.Tables.FileHistory.OrigFileActionColumn,
                                             DataRowVersion.Original), Byte) Then Exit Sub
                'Current and Original versions have same values for all columns.
                .AcceptChanges()
            End With
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("VerifyFileHistoryRowChanged: Row state reset to Unchanged for Table=FileHistory", True, True)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        End Try

    End Sub

    ''' <summary>   Gets Attr without copying attributes if selected. </summary>

    Private Function AttrWithoutCopying(ByRef Attr As FileAttributes) As FileAttributes
        ' Returns Attr with the rule's forced bits applied, and Attr itself is only read.
        ' ForceAttrOff is applied after ForceAttrOn, so a bit in both ends up cleared: with Attr
        ' 0011, ForceAttrOn 0100 and ForceAttrOff 0001, the result is 0110.
        If (CurJobItem.Rules(ActnRuleNum).Flags And CopyRuleFlags.CopyNTFSEncryption) <> 0 Then Return Attr
        ' Folders get the folder masks only when the rule's IncludeAttr has the Directory bit;
        ' otherwise the final Return passes their attributes through as given.
        If (Attr And FileAttributes.Directory) <> 0 Then
            If (CurJobItem.Rules(ActnRuleNum).IncludeAttr And FileAttributes.Directory) <> 0 Then
                Return CType((Attr Or CurJobItem.Rules(ActnRuleNum).FolderForceAttrOn) And
               Not CurJobItem.Rules(ActnRuleNum).FolderForceAttrOff, FileAttributes)
            End If
        Else
            Return CType((Attr Or CurJobItem.Rules(ActnRuleNum).ForceAttrOn) And
               Not CurJobItem.Rules(ActnRuleNum).ForceAttrOff, FileAttributes)
        End If
        Return Attr
    End Function

    ''' <summary>   Syncs file close job. </summary>
    Friend Sub SyncCloseJob()
        ' Ends a job's file pass in a fixed order. It shows a progress task, writes the watch
        ' queue items, saves the history tables with SaveHistoryTables(True, True, 0), then sends
        ' the progress status. Errors are reported and not rethrown.
        Const cRoutine As String = "SyncFiles.SyncCloseJob"
        Dim ThisRtn As Integer
        Try 'Catch
            ThisRtn = cMELRADEX.MELRADEX_RoutinePush(cRoutine, -2) 'Entering routine. Push onto stack.

            cProgress.StartInitTask(MELRADEX_Msg(6707), False, True)
            cSyncWatch.WriteQueueTableItems()
            SaveHistoryTables(True, True, 0)
            cProgress.SendStatus()

            ' The sync program is terminated outside sync mode, or when the job is cancelling; a
            ' running sync job otherwise keeps going after the save.
            If SyncRunMode <> SyncRunModes.SyncMode OrElse IsJobCanceling(SyncStsTypes.Cancel) Then
                TerminateSyncProg()
            End If
        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        End Try
    End Sub

End Module
