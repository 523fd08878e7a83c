' Bookkeeping for processed sync requests: it caches the volume count and removable-drive presence
' across the server set, advances licence usage counters and saves them in batches, brings the
' FileActions and FileHistory rows of a finished request in line with its action paths' final
' times and attributes, deletes that history when every root reports the file gone, and checks
' whether a split item is still queued. WriteCompletedHistory holds the shared LockTables mutex
' for its whole run. It may hand off to DeleteCompletedDBHistory, which then runs inside that
' lock. Both paths end with SaveHistoryTables. CompareFT compares file times with a tolerance
' chosen by file-system type, and Win32-style structures for message peeking close the module.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports MELRADEXEnums = MELRADEXEnumLib.MELRADEXEnums
Imports SyncCommon = SyncCommonLib.SyncCommon
Imports ActionPath = ZendaTec.ActionPath
Imports WinAPIs = MELRADEXEnumLib.WinAPIs
Imports MELRADEXLicense = MELRADEXLicenseLib4.MELRADEXLicense
Imports MELRADEXServerItem = QuaroTo.MELRADEXServerItem
Imports FileTaskRequest = ZendaTec.FileTaskRequest
Partial Module SyncFiles
#Region "Quarter Options"
    ''' <summary>
    ''' m_VolumeCountValid, m_VolumeCountRelId and m_VolumeCount cache the result of
    ''' TotalNumberOfVolumes. m_RemovableDriveValid, m_RemovableDriveRelId and m_HasRemovableDrive
    ''' cache the result of HasRemovableDrive. dz and ea hold the licence counters as they were at
    ''' the last save.
    ''' </summary>
    Dim m_VolumeCountValid As Boolean
    Dim m_VolumeCountRelId, m_VolumeCount As Integer
    Dim m_RemovableDriveValid As Boolean
    Dim m_RemovableDriveRelId As Integer
    Dim m_HasRemovableDrive As Boolean
    Dim dz As Double
    Dim ea As Double

    ''' <summary>
    ''' Sums the volume counts of every server in Globals.ServerSet and caches the total, so later
    ''' calls return the cached value while it stays valid. For non-job sync objects a change of
    ''' RelId invalidates it: calls with RelId 4 then 7 both recount, and a second call with 7 does
    ''' not. For job objects RelId is not checked at all.
    ''' </summary>
    Friend Function TotalNumberOfVolumes(RelId As Integer) As Integer

        If Globals.SyncObjType <> MELRADEXEnums.SyncObjectTypes.SyncTypeJob Then
            If RelId <> m_VolumeCountRelId Then
                m_VolumeCountRelId = RelId
                m_VolumeCountValid = False
            End If
        End If
        ' The flag is set before counting. Servers whose Volumes is Nothing add nothing, so an
        ' empty server set caches and returns 0.
        If m_VolumeCountValid = False Then
            m_VolumeCountValid = True
            m_VolumeCount = 0

            For Each ServItem As MELRADEXServerItem In Globals.ServerSet.Servers
                If ServItem.Volumes IsNot Nothing Then
                    m_VolumeCount += CInt(DirectCast(ServItem.Volumes, VolumeSet).Count())
                End If
            Next
        End If
        Return m_VolumeCount
    End Function

    ''' <summary>
    ''' Uses the same caching pattern as TotalNumberOfVolumes but with its own RelId and validity
    ''' fields, so the two caches are invalidated independently.
    ''' </summary>
    Friend Function HasRemovableDrive(RelId As Integer) As Boolean

        If SyncObjType <> MELRADEXEnums.SyncObjectTypes.SyncTypeJob Then
            If RelId <> m_RemovableDriveRelId Then
                m_RemovableDriveRelId = RelId
                m_RemovableDriveValid = False
            End If
        End If
        ' m_HasRemovableDrive ends True if any server's volume set reports a removable drive.
        If m_RemovableDriveValid = False Then
            m_RemovableDriveValid = True
            m_HasRemovableDrive = False

            For Each ServItem As MELRADEXServerItem In Globals.ServerSet.Servers
                If ServItem.Volumes IsNot Nothing Then
                    If DirectCast(ServItem.Volumes, VolumeSet).HasRemovableDrive Then
                        m_HasRemovableDrive = True
                    End If
                End If
            Next
        End If
        Return m_HasRemovableDrive
    End Function

    ''' <summary>
    ''' Advances the licence usage counters for one copied path. It acts only for the Sync product
    ''' category and only when at least one of the six Each/Total limits is positive. Only the two
    ''' Total counters are ever advanced here, and ftRequest is not read.
    ''' </summary>
    Private Sub ProcessCompletedFileCopy(ByVal ftRequest As FileTaskRequest, ByVal ActionPath As ActionPath)

        If cMELRADEX.ProductCategory <> DorleTra.MELRADEXCommon.ProductCategories.Sync Then Exit Sub

        Dim cMELRADEXLicense As MELRADEXLicense.MELRADEX_LicenseSummary = _
            cSyncLicense.cMELRADEXLicense.LicenseSummary(cMELRADEX.MELRADEX_ProductId)

        If CDec(0) < cMELRADEXLicense.Limit1Each OrElse
            CDec(0) < cMELRADEXLicense.Limit1Total OrElse
                CDec(0) < cMELRADEXLicense.Limit2Each OrElse
                    CDec(0) < cMELRADEXLicense.Limit2Total OrElse
                        CDec(0) < cMELRADEXLicense.Limit3Each OrElse
                            CDec(0) < cMELRADEXLicense.Limit3Total Then

            Dim SaveNow As Boolean
            Dim Idx1 As Integer
            Dim Idx2 As Integer

            ' A pending update means the counters changed since the last save, so the existing
            ' baseline in dz and ea is kept. Otherwise the baseline is re-taken from the current
            ' totals before incrementing.
            If cMELRADEXLicense.UpdatePending = False Then
                dz = Convert.ToDouble(cMELRADEXLicense.Limit1TotalCurrent)
                ea = Convert.ToDouble(cMELRADEXLicense.Limit2TotalCurrent)
            End If

            ' If the 1-total set for max amount of file data
            ' copied then increment by number of bytes of a file if
            ' any bytes copied
            If CDec(0) < cMELRADEXLicense.Limit1Total Then
                ' With no copy statistics no bytes are added, yet UpdatePending is still set
                ' below.
                If Nothing IsNot ActionPath.CopyStats Then

                    cMELRADEXLicense.Limit1TotalCurrent += ActionPath.CopyStats.BytesCopied

                End If

                cMELRADEXLicense.UpdatePending = True

                ' After 10meg of file data save all updated license counts
                '
                If (Convert.ToDouble(cMELRADEXLicense.Limit1TotalCurrent) - dz) > _
                    10000000 Then SaveNow = True
            End If

            ' If total number of files copied is being limited then update
            ' count here
            If CDec(0) < cMELRADEXLicense.Limit2Total Then

                cMELRADEXLicense.Limit2TotalCurrent += 1

                cMELRADEXLicense.UpdatePending = True

                ' After 100 files copied update license counts in database
                If (Convert.ToDouble(cMELRADEXLicense.Limit2TotalCurrent) - ea) > _
                    100 Then SaveNow = True
            End If

            ' Save updated license counts in log and database
            If SaveNow Then
                cSyncLicense.SaveLicenseChanges(Idx1, Idx2, False, True)
                ' After saving, both baselines move up to the saved totals, so the next batch is
                ' measured from here.
                dz = Convert.ToDouble(cMELRADEXLicense.Limit1TotalCurrent)
                ea = Convert.ToDouble(cMELRADEXLicense.Limit2TotalCurrent)
            End If
        End If

        cMELRADEXLicense = Nothing

    End Sub

    ''' <summary>
    ''' Brings the database rows of a processed request in line with each action path's final state.
    ''' A first pass settles each path's current values and detects differences. The FileActions row
    ''' is then rewritten if needed, and every FileHistory row if any differed. When all roots
    ''' report the file gone, deletion is handed to DeleteCompletedDBHistory instead.
    ''' </summary>
    Private Sub WriteCompletedHistory(ByVal ftRequest As FileTaskRequest, _
        ByVal AllDestPathsCompleted As Boolean)

        Dim RtnIndex As Integer
        Dim CurRelation As JobItem = JobSet(ftRequest.IdxRel, False)

        Try

            RtnIndex = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.WriteCompletedHistory", -2)

            ' The mutex is released in Finally. Each early Exit Sub below therefore still saves
            ' the history tables, pops the routine entry and releases the lock.
            cSyncCommon.LockTables.WaitOne()

            Dim RenameToUpdDBOnly As Boolean
            ' For renames, AddHistForRenamedFile also sets RenameToUpdDBOnly, which changes how
            ' file names and New* values are treated in both loops below.
            If ftRequest.FileAction = FileTaskRequest.ActionRequests.Rename Then
                AddHistForRenamedFile(ftRequest, AllDestPathsCompleted, RenameToUpdDBOnly)
            End If

            ' Did caller of AddNewHistory already determine that the file is not
            ' to be history updated
            If ftRequest.FileActionsRow Is Nothing Then Exit Sub

            Dim FARow As SyncDBLib.DBTables.FileActionsRow = Nothing
            Dim FHRow As SyncDBLib.DBTables.FileHistoryRow
            FARow = DirectCast(ftRequest.FileActionsRow, SyncDBLib.DBTables.FileActionsRow)

            ' A FileActions row that is already deleted or detached cannot be updated, so the
            ' request's reference is dropped and nothing is written.
            If FARow.RowState = DataRowState.Deleted OrElse
                    FARow.RowState = DataRowState.Detached Then
                ftRequest.FileActionsRow = Nothing
                Exit Sub
            End If

            Dim RootIndex As Integer
            If ftRequest.SourcePathIdx >= 0 Then
                RootIndex = ftRequest.ActionPaths(ftRequest.SourcePathIdx).RootIndex
            End If
            Dim NumPathsDeleted As Integer
            Dim ResetFileActionsTable As Boolean = False
            Dim ResetFileHistoryTable As Boolean
            Dim FileActnFlags As FileTaskRequest.FileActionsFlags = ftRequest.FileActnFlags

            ' Parameters from the source SuperOpen params and all attributes of individual 
            ' ActionPaths will be used here to support the more intuitive processing below
            ' that is independent of the individual ftRequest values
            '

            For Each ActionPath As ActionPath In ftRequest.ActionPaths()

                ' The first pass settles each path's Cur* values, counts paths that no longer
                ' exist, and looks for any FileHistory row that differs from them.
                With ActionPath

                    ' If this is a completed rename that is not only a database
                    ' update then clear the new values of the SPI super open params
                    If ftRequest.FileAction = FileTaskRequest.ActionRequests.Rename AndAlso
                        .ActionResult = ActionPath.ActionResults.Completed AndAlso
                            RenameToUpdDBOnly = False Then

                        ' A completed rename that changed files clears the New* values. Any other
                        ' completed path promotes New* to Cur*, so the comparisons below see
                        ' post-operation values.
                        .SuperOpenParams.NewAttributes = CType(0, WinAPIs.FileAttributes)
                        .SuperOpenParams.NewLastWriteTime = 0
                        .SuperOpenParams.NewFileSize = 0

                    ElseIf .ActionResult = ActionPath.ActionResults.Completed Then
                        .SuperOpenParams.CurAttributes = .SuperOpenParams.NewAttributes
                        .SuperOpenParams.CurLastWriteTime = .SuperOpenParams.NewLastWriteTime
                        .SuperOpenParams.CurFileSize = .SuperOpenParams.NewFileSize
                    End If

                    ' Use count of deleted root paths in place of looping through
                    ' and check rootinfo again
                    '
                    If .SuperOpenParams.CurLastWriteTime = 0 AndAlso
                        .ArchiveVersion = 0 Then NumPathsDeleted += 1

                    ' Incomplete paths are skipped, except the source path once every destination
                    ' has completed. The count above treats a path as deleted when it has no
                    ' current write time and no archive version, and it is compared with the
                    ' relation's root count after the loop.
                    If .ActionResult <> ActionPath.ActionResults.Incomplete OrElse
                        (AllDestPathsCompleted AndAlso .IsSourcePath) Then

                        If .IsSourcePath Then

                            If AllDestPathsCompleted Then
                                ' Once all destinations are done, the source history row's
                                ' original date and attributes are set to its current ones.
                                FHRow = DirectCast(.FileHistoryRow, SyncDBLib.DBTables.FileHistoryRow)
                                If FHRow IsNot Nothing Then
                                    If FHRow.RowState = DataRowState.Deleted OrElse
                                            FHRow.RowState = DataRowState.Detached Then
                                        .FileHistoryRow = Nothing
                                    Else
                                        FHRow.OrigDate = FHRow.AlterDate
                                        FHRow.OrigAttr = FHRow.Attributes
                                    End If
                                End If
                            End If

                        End If

                        ' If updating history will remain then set the flag
                        ' even if FileActions row GUID does not map
                        ' to file history 
                        If ResetFileHistoryTable = False Then
                            ' Checks stop after the first difference, because a single mismatch
                            ' already makes the second pass rewrite every history row.
                            FHRow = DirectCast(.FileHistoryRow, SyncDBLib.DBTables.FileHistoryRow)
                            If FHRow IsNot Nothing Then
                                If FHRow.RowState = DataRowState.Deleted OrElse
                                        FHRow.RowState = DataRowState.Detached Then
                                    .FileHistoryRow = Nothing
                                    ' Continue For also skips the comparisons for this path,
                                    ' leaving ResetFileHistoryTable unchanged.
                                    Continue For
                                End If

                                Dim FileName As String = .FileName
                                If Not ActionPath.ActionResult <> ActionPath.ActionResults.Completed Then
                                    ' Now restore this current dst path filename to the destination file name 
                                    ' not the temp or new filename or else the following compares will not match

                                    If RenameToUpdDBOnly Then
                                        ' For a database-only rename, the name to compare is taken
                                        ' from the new path's file name.
                                        FileName = cMELRADEX.MELRADEX_GetFileFromPath(.NewFileName)
                                    End If
                                End If

                                ' History rows store an empty name when a path's name equals the
                                ' primary name, so the comparison uses that same form.
                                If FileName = ftRequest.PrimaryFileName Then
                                    FileName = ""
                                End If

                                If ftRequest.IsFolder Then

                                    ' Folders are compared without size. Their write and original
                                    ' dates are only checked as zero against non-zero, while
                                    ' creation time must be within 10000 units. Attribute changes
                                    ' in the archive bit alone are ignored, except against
                                    ' OrigAttr.
                                    If (FHRow.Attributes And Not WinAPIs.FileAttributes.Archive) <> _
                                                (CInt(.SuperOpenParams.CurAttributes) And Not WinAPIs.FileAttributes.Archive) OrElse
                                            FHRow.FileName <> FileName OrElse _
                                            FHRow.Flags <> CInt(.FileHistFlags) OrElse
                                            FHRow.OrigAttr <> CInt(.SuperOpenParams.CurAttributes) OrElse
                                            ((FHRow.AlterDate <> 0) <> (.SuperOpenParams.CurLastWriteTime <> 0)) OrElse
                                            ((FHRow.OrigDate <> 0) <> (.SuperOpenParams.CurLastWriteTime <> 0)) OrElse
                                            Math.Abs(FHRow.CreateDate - CLng(.SuperOpenParams.NewCreationTime / 1000)) _
                                                > CDec(10000) Then _
                                        ResetFileHistoryTable = True

                                    Continue For
                                End If

                                ' Stored dates are FILETIME values divided by 1000, as the
                                ' Date.FromFileTime calls below show, so 10000 units is one
                                ' second. Example: AlterDate 133,000,000,000 against
                                ' CurLastWriteTime 133,000,015,000,000, which is 133,000,015,000
                                ' after division, differ by 15,000, so the history is reset.
                                If Math.Abs(FHRow.AlterDate - CLng(.SuperOpenParams.CurLastWriteTime / 1000)) > _
                                        CDec(10000) OrElse
                                        (FHRow.Attributes And Not WinAPIs.FileAttributes.Archive) <> _
                                            (CInt(.SuperOpenParams.CurAttributes) And Not WinAPIs.FileAttributes.Archive) OrElse
                                        FHRow.FileName <> FileName OrElse
                                        FHRow.FileSize <> .SuperOpenParams.CurFileSize OrElse
                                        FHRow.OrigAttr <> CInt(.SuperOpenParams.CurAttributes) OrElse
                                        Math.Abs(FHRow.CreateDate - CLng(.SuperOpenParams.NewCreationTime / 1000)) > _
                                                CDec(10000) OrElse
                                        Math.Abs(FHRow.OrigDate - CLng(.SuperOpenParams.CurLastWriteTime / 1000)) > _
                                                CDec(10000) Then
                                    ResetFileHistoryTable = True
                                End If
                            End If

                        End If

                    End If

                End With

            Next

            ' When every root reports the file gone, the history is deleted instead of updated,
            ' unless bit &H4000 of the request flags is set.
            If NumPathsDeleted = CurRelation.Roots.Count AndAlso
                (CInt(ftRequest.Flags) And &H4000) = 0 Then

                DeleteCompletedDBHistory(ftRequest)

                Exit Sub
            End If

            Dim CurRow As SyncDBLib.DBTables.FileActionsRow = FARow

            Dim FilteredFlags As Integer

            ' For folders every flag bit except bit 0 is compared. For files the mask is 0, so
            ' flags never force a reset. Example: folder row flags 3 and request flags 2 both mask
            ' to 2 with -2, so they match.
            If ftRequest.IsFolder Then
                FilteredFlags = -1
                FilteredFlags = FilteredFlags And Not 1
            Else
                FilteredFlags = 0
            End If

            Dim ArchiveVersion As Integer

            If ftRequest.SourcePathIdx >= 0 Then
                ArchiveVersion = ftRequest.ActionPaths(ftRequest.SourcePathIdx).ArchiveVersion
            End If

            ' A differing name, masked flags, rule number or source archive version means the
            ' FileActions row must be rewritten.
            If CurRow.FileName <> ftRequest.PrimaryFileName OrElse
                    (CurRow.Flags And FilteredFlags) <> (CInt(ftRequest.FileActnFlags) And FilteredFlags) OrElse
                    CurRow.RuleNumber <> ftRequest.RuleNum OrElse
                    CurRow.ArchiveVersion <> ArchiveVersion Then
                ResetFileActionsTable = True
            End If

            CurRow = Nothing

            ' When nothing differs, only the Finally work runs.
            If ResetFileActionsTable = False AndAlso
                    ResetFileHistoryTable = False Then Exit Sub

            If ResetFileActionsTable Then

                Dim UpdFARow As SyncDBLib.DBTables.FileActionsRow = FARow

                Dim Method As Byte
                Dim SaveHistory As Boolean
                Dim ArchiveVersion2 As Integer

                If ftRequest.RuleNum > 0 Then

                    ' A rule number of 0 or less leaves Method at 0 and SaveHistory False.
                    ' Otherwise the rule supplies the method, and history is saved only for a
                    ' multi-way rule in a relation that saves history.
                    Method = CByte(CurRelation.Rules(ftRequest.RuleNum).Method)
                    SaveHistory = CurRelation.SavesHistory AndAlso
                        CurRelation.Rules(ftRequest.RuleNum).MultiWayRule

                End If

                If ftRequest.SourcePathIdx >= 0 Then
                    ArchiveVersion2 = ftRequest.ActionPaths(ftRequest.SourcePathIdx).ArchiveVersion
                End If

                UpdFARow.ArchiveVersion = ArchiveVersion2
                UpdFARow.FileName = ftRequest.PrimaryFileName
                UpdFARow.Flags = CInt(ftRequest.FileActnFlags)
                UpdFARow.Method = Method
                UpdFARow.RuleNumber = CShort(ftRequest.RuleNum)
                UpdFARow.SaveHistory = SaveHistory

                ' VerifyFileActionsRowChanged runs before RowState is read, so the log and the
                ' pending-update count below depend on the state it leaves.
                VerifyFileActionsRowChanged(FARow)

                If UpdFARow.RowState <> DataRowState.Unchanged Then

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then

                        cMELRADEX.cMELRADEXLog.InsertMsg("FileActions record updated for " & UpdFARow.FileName & ", FileId=" & _
                                      UpdFARow.FileId & ", NodeId=" & UpdFARow.NodeId, True, True)

                    End If

                    g_NumPendingUpdates += 1

                End If

                UpdFARow = Nothing

            End If

            ' A change to the FileActions row alone ends here. Otherwise every path's history row
            ' is overwritten in the second pass, including those that matched.
            If ResetFileHistoryTable = False Then Exit Sub

            For Each ActionPath As ActionPath In ftRequest.ActionPaths()

                FHRow = DirectCast(ActionPath.FileHistoryRow, SyncDBLib.DBTables.FileHistoryRow)

                If FHRow IsNot Nothing Then
                    If FHRow.RowState = DataRowState.Deleted OrElse
                            FHRow.RowState = DataRowState.Detached Then
                        ActionPath.FileHistoryRow = Nothing
                        Continue For
                    End If

                    Dim UpdFHRow As SyncDBLib.DBTables.FileHistoryRow = FHRow
                    Dim FileName As String = ActionPath.FileName

                    If ActionPath.ActionResult = ActionPath.ActionResults.Completed Then
                        ' Now restore this current dst path filename to the destination file name 
                        ' not the temp or new filename or else the following compares will not match

                        If RenameToUpdDBOnly Then

                            FileName = cMELRADEX.MELRADEX_GetFileFromPath(ActionPath.NewFileName)

                        End If
                    End If

                    If FileName = ftRequest.PrimaryFileName Then
                        FileName = ""
                    End If

                    ' Dates are stored divided by 1000, and CLng rounds to the nearest even value.
                    ' So 1,500 becomes 2, and 2,500 also becomes 2.
                    UpdFHRow.AlterDate = CLng(ActionPath.SuperOpenParams.CurLastWriteTime / 1000)
                    UpdFHRow.Attributes = CInt(ActionPath.SuperOpenParams.CurAttributes)
                    UpdFHRow.CreateDate = CLng(ActionPath.SuperOpenParams.NewCreationTime / 1000)
                    ' A missing creation time falls back to the write time, so a non-zero
                    ' AlterDate is never left with a zero CreateDate.
                    If UpdFHRow.CreateDate = 0 AndAlso
                                UpdFHRow.AlterDate <> 0 Then UpdFHRow.CreateDate = UpdFHRow.AlterDate
                    UpdFHRow.DirAction = CByte(SyncCommon.SyncActions.UpdateDates)
                    UpdFHRow.FileAction = CByte(SyncCommon.SyncActions.UpdateDates)
                    UpdFHRow.FileName = FileName
                    UpdFHRow.FileSize = ActionPath.SuperOpenParams.CurFileSize
                    UpdFHRow.Flags = CInt(ActionPath.FileHistFlags)
                    ' Original values are reset to current ones for completed destinations, and
                    ' for a completed source only once all destinations are done. Otherwise
                    ' OrigDate keeps its earlier value.
                    If ActionPath.ActionResult = ActionPath.ActionResults.Completed AndAlso
                        (AllDestPathsCompleted OrElse _
                            ActionPath.IsSourcePath = False) Then

                        UpdFHRow.OrigDate = UpdFHRow.AlterDate
                        UpdFHRow.OrigAttr = UpdFHRow.Attributes
                    End If

                    ' With no original date the original attributes are cleared too, except that
                    ' folders keep the Directory attribute.
                    If UpdFHRow.OrigDate = 0 Then
                        UpdFHRow.OrigAttr = 0
                        If ftRequest.IsFolder Then UpdFHRow.OrigAttr = WinAPIs.FileAttributes.Directory
                    End If

                    UpdFHRow.OrigDirAction = CByte(SyncCommon.SyncActions.eNone)
                    UpdFHRow.OrigFileAction = CByte(SyncCommon.SyncActions.eNone)

                    VerifyFileHistoryRowChanged(FHRow)

                    If UpdFHRow.RowState <> DataRowState.Unchanged Then
                        g_NumPendingUpdates += 1

                        If cMELRADEX.cMELRADEXLog.LogIsActive Then

                            Dim AlterDate As Date
                            Dim OrigDate As Date

                            ' A zero date is logged as a fixed placeholder instead of being passed
                            ' through FromFileTime.
                            If UpdFHRow.AlterDate = 0 Then
                                AlterDate = #1/1/1900#
                            Else
                                AlterDate = Date.FromFileTime(CLng(UpdFHRow.AlterDate * 1000))
                            End If

                            If UpdFHRow.OrigDate = 0 Then
                                OrigDate = #1/1/1900#
                            Else
                                OrigDate = Date.FromFileTime(CLng(UpdFHRow.OrigDate * 1000))
                            End If

                            cMELRADEX.cMELRADEXLog.InsertMsg( _
                                String.Format("FileHistory record updated for '{0}', FileId={1}, RootNumber={2}, AlterDate={3}, OrigDate={4}, Match={5}", _
                                    ftRequest.PrimaryFileName, UpdFHRow.FileId, UpdFHRow.RootNumber, _
                                    AlterDate, OrigDate, UpdFHRow.AlterDate = UpdFHRow.OrigDate), True, True)

                        End If

                    End If

                    UpdFHRow = Nothing
                End If

            Next

        Catch ex As Exception

            ' Failures are reported and the whole job is cancelled as failed. The Finally block
            ' still saves whatever was changed.
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)

            cSyncWatch.CancelJob(SyncCommon.SyncStsTypes.JobFailed)

        Finally

            ' This runs on every exit, including the early ones and after
            ' DeleteCompletedDBHistory, which has already saved.
            SaveHistoryTables(False, False, 0)

            cMELRADEX.MELRADEX_RoutinePop(RtnIndex)

            cSyncCommon.LockTables.ReleaseMutex()

        End Try

    End Sub

    ''' <summary>
    ''' Reports whether a queue entry still refers to the request's file. It checks, in order, the
    ''' queue manager's in-use test, the in-memory Queue table, and a count query against the
    ''' database under LockTables. Errors are attached and rethrown.
    ''' </summary>
    Private Function SplitItemStillQueued(ByVal ftRequest As FileTaskRequest) As Boolean

        Dim RtnIndex As Integer

        SplitItemStillQueued = False

        Try

            RtnIndex = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.SplitItemStillQueued", -2)

            ' These early exits happen before the mutex is taken; the outer Finally only pops the
            ' routine entry.
            If cQueueMgr.FileInUse(ftRequest.NodeItemId, ftRequest.PrimaryFileName) Then
                SplitItemStillQueued = True
                Exit Function
            End If

            Dim FileSubPath As String = ftRequest.Subfolder & ftRequest.PrimaryFileName

            For Each QiRow As SyncDBLib.DBTables.QueueRow In cSyncDBAccess.Tables.Queue.Rows

                ' The subpath is split over four columns, so the parts are joined before a
                ' case-insensitive compare. For example, parts "A\", "b.txt", "" and "" match
                ' "a\B.TXT".
                If QiRow.RelationId = JobSet(ftRequest.IdxRel, False).Id AndAlso
                        (QiRow.QItemSubPath & QiRow.QItemSubPath2 & QiRow.QItemSubPath3 & QiRow.QItemSubPath4).Equals(FileSubPath, StringComparison.InvariantCultureIgnoreCase) Then

                    SplitItemStillQueued = True
                    Exit Function

                End If

            Next

            Try

                cSyncCommon.LockTables.WaitOne()

                Dim SqlSelect As String

                ' A subpath that fits within the first column's maximum length is matched on that
                ' column alone; longer ones are compared with the concatenation of all four
                ' columns. SQL Server gets named parameters and other providers get positional
                ' markers, and both are fed the relation id and then the subpath.
                If Len(FileSubPath) <= cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength Then
                    If cAdoNet.IsSqlServer Then
                        SqlSelect = _
                        "Select count(*) FROM Queue WHERE RelationId=@RelationId AND " & _
                            "QItemSubPath = @SubPath "
                    Else
                        SqlSelect = _
                        "Select count(*) FROM Queue WHERE RelationId=? AND " & _
                            "QItemSubPath = ? "
                    End If
                Else
                    If cAdoNet.IsSqlServer Then
                        SqlSelect = _
                        "Select count(*) FROM Queue WHERE RelationId=@RelationId AND " & _
                            "(QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) = @SubPath "
                    Else
                        SqlSelect = _
                        "Select count(*) FROM Queue WHERE RelationId=? AND " & _
                            "(QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) = ? "
                    End If
                End If

                Dim Result As Object = Nothing

                cAdoNet.ExecuteCmd(SqlSelect, CommandType.Text, 600, _
                                    New Object() {JobSet(ftRequest.IdxRel, False).Id, FileSubPath}, _
                                    New String() {"@RelationId", "@SubPath"}, _
                                    Result, True)

                ' A Nothing result or a count of 0 leaves the function False.
                If Result IsNot Nothing AndAlso CInt(Result) > 0 Then SplitItemStillQueued = True

            Catch ex As Exception
                ' The inner handler only rethrows, so its Finally releases the mutex before the
                ' outer handler attaches the error.
                Throw

            Finally
                cSyncCommon.LockTables.ReleaseMutex()

            End Try

            Exit Function

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnIndex)

        End Try

    End Function

    ''' <summary>
    ''' Removes the FileHistory row of each action path and the request's FileActions row, then
    ''' saves the tables. It refuses when any of the relation's root paths is not valid. For folders
    ''' it may also queue the folder's node for later deletion. Errors are reported and not
    ''' rethrown, so the caller carries on.
    ''' </summary>
    Private Sub DeleteCompletedDBHistory(ByVal ftRequest As FileTaskRequest)

        Dim RtnIndex As Integer

        Try

            Dim FHRow As SyncDBLib.DBTables.FileHistoryRow
            RtnIndex = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.DeleteCompletedDBHistory", -2)

            If ftRequest.FileActionsRow Is Nothing Then Exit Sub

            Dim CurRelation As JobItem = JobSet(ftRequest.IdxRel, False)

            If CurRelation.Roots.NumValidPaths <> CurRelation.Roots.Count Then

                cMELRADEX.cMELRADEXLog.InsertMsg("Cannot delete history for file because not all root paths are active. ", True, True)

                Exit Sub

            End If

            ' This is set before any row is deleted, so it stays set even if a later step throws.
            g_NeedHistoryVerify = True

            For Each ActionPath As ActionPath In ftRequest.ActionPaths

                FHRow = DirectCast(ActionPath.FileHistoryRow, SyncDBLib.DBTables.FileHistoryRow)

                If FHRow IsNot Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then

                        cMELRADEX.cMELRADEXLog.InsertMsg("Deleting FileHistory for RelationId=" & _
                                               JobSet(ftRequest.IdxRel, False).Id & _
                                                   ", FileId=" & FHRow.FileId & _
                                                    ", Path=" & _
                                                        ftRequest.Subfolder & ftRequest.PrimaryFileName & _
                                                            ", RootNumber=" & CInt(FHRow.RootNumber), True, True)

                    End If

                    ' DataRow.Delete marks the row for removal when the table is saved; a row that
                    ' was only added is removed at once.
                    FHRow.Delete()

                End If

            Next

            Dim FARow As SyncDBLib.DBTables.FileActionsRow = _
                    DirectCast(ftRequest.FileActionsRow, SyncDBLib.DBTables.FileActionsRow)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then

                cMELRADEX.cMELRADEXLog.InsertMsg("Deleting FileActions for RelationId=" & _
                                       JobSet(ftRequest.IdxRel, False).Id & _
                                           ", FileId=" & FARow.FileId & _
                                            ", Path=" & _
                                               ftRequest.Subfolder & ftRequest.PrimaryFileName, True, True)
            End If

            FARow.Delete()

            SaveHistoryTables(False, True, 0)

            ' If all the deleted file/folder names are folders were deleted then 
            ' delete all history for this folder including NodeIdList and if
            ' since only deleted sub-folders remain also delete node item info
            ' Add these folder names to the list of deleted names to check later
            ' to see if the folder can be deleted
            ' 
            If ftRequest.IsFolder Then

                ' The node is looked up by the folder's full node path with a trailing backslash.
                Dim cMELRADEXNodeItem As NodeItem = _
                    NodeItem.FindNodeByNodeItemId(ftRequest.NodeItemId & ftRequest.PrimaryFileName & "\")
                If cMELRADEXNodeItem IsNot Nothing AndAlso
                        cMELRADEXNodeItem(False, False) <> 0 AndAlso
                            cMELRADEXNodeItem.NextBackupThin = #12/31/2099# Then

                    ' Packs the relation id into the upper 32 bits and the node id into the lower
                    ' ones. For example, relation 3 and node 5 give 3 × 4,294,967,296 + 5 =
                    ' 12,884,901,893.
                    Dim UInt64Arg As Long = CLng(CurRelation.Id) << 32 Or _
                        cMELRADEXNodeItem(False, True)

                    g_NodeIdsToDelete.Enqueue(UInt64Arg)

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RelationId={0}, NodeId={1} queued for delete for folder={2}.", _
                                               CurRelation.Id, cMELRADEXNodeItem(False, True), _
                                               ftRequest.NodeItemId & ftRequest.PrimaryFileName), True, True)
                    End If
                End If
            End If

        Catch ex As Exception

            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnIndex)

        End Try

    End Sub

#End Region

#Region "SyncFiles.vb - Compare File Times"

    ''' <summary>
    ''' Returns 0 when two times count as equal, otherwise the sign from CompareTo. Example: a
    ''' difference of 15,000,000 is unequal when all volumes are NTFS, where the limit is below
    ''' 10,000,000, but equal otherwise, where the limit is 20,000,000 inclusive.
    ''' </summary>
    Private Function CompareFT(ByVal Date1 As Long, ByVal Date2 As Long) As Integer

        Dim UsecsDiff As Long = Math.Abs(Date1 - Date2)

        If CurJobItem.AllNTFSVolumes Then

            If UsecsDiff < 10 * 1000 * 1000 Then
                Return 0
            End If

            ' With OneHourIsEqual, a difference of about 3600 × 10,000,000 also counts as equal.
            ' Here it must lie strictly between 3599 and 3601 of those units; the other branch
            ' accepts 3598 to 3602 inclusive.
            If CurJobItem.OneHourIsEqual AndAlso
                    (UsecsDiff > 3599L * 10 * 1000 * 1000 AndAlso
                        UsecsDiff < 3601L * 10 * 1000 * 1000) Then
                Return 0
            End If

        Else    ' Using a FAT file system which has a 2 second
            ' time resolution
            '
            If UsecsDiff <= 2 * 10 * 1000 * 1000 Then
                Return 0
            End If

            If CurJobItem.OneHourIsEqual AndAlso
                    (UsecsDiff >= 3598L * 10 * 1000 * 1000 AndAlso
                        UsecsDiff <= 3602L * 10 * 1000 * 1000) Then
                Return 0
            End If

        End If

        ' Outside every tolerance window, the earlier time sorts first: Date1 less than Date2
        ' gives -1.
        Return Date1.CompareTo(Date2)

    End Function

#End Region

    ''' <summary>
    ''' Field order follows the Win32 MSG structure: window handle, message, wParam, lParam, time
    ''' and cursor point.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Private Structure MSG
        Public HWnd As IntPtr
        Public Msg As Integer
        Public WParam As IntPtr
        Public LParam As IntPtr
        Public Time As Integer
        Public Point As PointXY
    End Structure

    ''' <summary>
    ''' Values match the Win32 PeekMessage flags and can be combined; for example, PM_REMOVE Or
    ''' PM_NOYIELD gives 3.
    ''' </summary>
    Private Enum PM_TYPES As Short
        PM_NOREMOVE = 0
        PM_REMOVE = 1
        PM_NOYIELD = 2
    End Enum

    ''' <summary>
    ''' Mirrors the Win32 POINT structure as two 32-bit coordinates.
    ''' </summary>
    Private Structure PointXY
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' A header of four 32-bit fields in declaration order: a stream type, a data length, flags and
    ''' a name length.
    ''' </summary>
    Private Structure MELRADEX_SimStream
        Public [Type] As MELRADEX_SimStreamTypes
        Public DataLength As Integer
        Public Flags As Integer
        Public NameLength As Integer
    End Structure

    Private Enum MELRADEX_SimStreamTypes As Integer
        MELRADEX_SimStream_Security = 1
        MELRADEX_SimStream_NWSecur = 2
        MELRADEX_SimStream_NWExtAttr = 3
    End Enum

End Module
