' Reads the saved Preview rows for the current schedule and relation in event order and turns each
' row into a queued file task. For each row it resets the per-root Hist entries and refills them
' from the source and destination columns. It then picks a directory action from the requested
' file action, attaches any saved file history, builds a FileTaskRequest through
' CreateFileTaskRequest and hands it to SplitAndQueueRequest. Class-level state (Hist, iSrc,
' ActnRuleNum, ActnFlags, ActnFileName, ActnFileActionsRow, DirFound, CurJobItem.CurrentNodeItem)
' is set for each row before those helpers run, so the order of steps inside the loop matters.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Threading

Imports SyncFiles64.SyncFiles
Imports SyncFiles64.Globals
Imports SyncDBLib.DBTables
Imports SyncCommonLib.SyncCommon
Imports ZendaTec.NtfsApi
Imports MELRADEXEnumLib.WinAPIs
Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra.APIMisc
Imports ZendaTec

Imports MELRADEXDBLib4.MELRADEXAdoNet
Imports DorleTra.Format_Lib
Imports DorleTra.cMELRADEXFile
Imports MELRADEXWPFLib.frmModal
Imports ZendaTec.FileTaskRequest
Imports SyncFiles64.cSyncJobWait

Partial Friend Class SyncWatch
  Implements IDisposable

  ''' <summary>
  ''' Any exception is attached with MELRADEX_AssertErrAttach and rethrown. The private database
  ''' object is disposed in Finally whatever the outcome, and the routine pushed on entry is popped
  ''' there.
  ''' </summary>
  Private Sub QueueWorkFromPreview()
    Dim iRtn As Integer
    Dim cDB As MELRADEXDBLib4.MELRADEXAdoNet = Nothing
    Dim sSql As String
    Dim dr As Data.Common.DbDataReader
    Dim rsPreview As Data.Common.DbDataReader
    Dim IdxSrcRootIdx, IdxDstRootIdx, IdxNodeId, IdxFileName As Integer
    Dim IdxFileAction, IdxSrcModDate, IdxSrcAttr, IdxSrcFileSize As Integer
    Dim IdxDestModDate, IdxDestCreateDate, IdxDestAttr, IdxDestFileSize As Integer
    Dim IdxFlags, IdxRuleNum, IdxArchiveFileVerNum, IdxUSN As Integer
    Dim IdxQID, IdxFileId As Integer
    Dim IdxNewFileName, IdxNewNodeId, IdxTriggerRootIdx, IdxArchiveVerPrior As Integer
    Dim IdxFileHistoryFlags, IdxArchiveType, IdxNumVersions, IdxArchiveSelVerNum As Integer
    Dim IdxSourceCreateDate As Integer
    Try
      ' The returned iRtn is kept so the matching MELRADEX_RoutinePop in Finally pops this exact
      ' entry.
      iRtn = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.QueueWorkFromPreview", MsgReporting.Assert)
      cProgress.ClearRelationStatistics()

      ' Opens its own database object from the shared connection string rather than reusing
      ' cAdoNet, and disposes it in Finally.
      cDB = New MELRADEXDBLib4.MELRADEXAdoNet(cMELRADEX)
      cDB.DBConnString = cAdoNet.DBConnString
      cDB.OpenDatabase("", False, True)
      ' Only rows with a nonzero FileAction for this schedule and relation are read, and ordering
      ' by EventId replays them in the order the events were recorded.
      sSql = String.Format("SELECT * from Preview Where ScheduleId={0} and RelationId={1} and FileAction <> 0 Order by EventId", cSyncCommon.ScheduleId, CurJobItem.Id)
      dr = Nothing
      ' The SQL Server and OLE DB readers are both consumed through the common DbDataReader type,
      ' so the loop below does not depend on the provider.
      If cDB.IsSqlServer Then
        Dim cmd = New SqlCommand(sSql, cDB.SQLDBConnection)
        dr = cmd.ExecuteReader
      Else
        Dim cmd = New OleDbCommand(sSql, cDB.OLEDBConnection)
        dr = cmd.ExecuteReader
      End If
      cProgress.ConnectToSchedulerServers(False)
      rsPreview = dr
      ' Ordinals are resolved once so each row is read by index; a missing column fails here,
      ' before any row is queued.
      IdxSrcRootIdx = rsPreview.GetOrdinal("SourceRootIdx")
      IdxDstRootIdx = rsPreview.GetOrdinal("DestRootIdx")
      IdxNodeId = rsPreview.GetOrdinal("NodeId")
      IdxFileName = rsPreview.GetOrdinal("FileName")
      IdxFileAction = rsPreview.GetOrdinal("FileAction")
      IdxSrcModDate = rsPreview.GetOrdinal("SourceModDate")
      IdxSrcAttr = rsPreview.GetOrdinal("SourceAttr")
      IdxSrcFileSize = rsPreview.GetOrdinal("SourceFileSize")
      IdxDestModDate = rsPreview.GetOrdinal("DestModDate")
      IdxDestCreateDate = rsPreview.GetOrdinal("DestCreateDate")
      IdxDestAttr = rsPreview.GetOrdinal("DestAttr")
      IdxDestFileSize = rsPreview.GetOrdinal("DestFileSize")
      IdxFlags = rsPreview.GetOrdinal("Flags")
      IdxRuleNum = rsPreview.GetOrdinal("RuleNum")
      IdxArchiveFileVerNum = rsPreview.GetOrdinal("ArchiveFileVerNum")
      IdxUSN = rsPreview.GetOrdinal("USN")
      IdxQID = rsPreview.GetOrdinal("QID")
      IdxFileId = rsPreview.GetOrdinal("FileId")
      IdxNewFileName = rsPreview.GetOrdinal("NewFileName")

      IdxNewNodeId = rsPreview.GetOrdinal("NewNodeId")
      IdxTriggerRootIdx = rsPreview.GetOrdinal("TriggerRootIdx")
      IdxArchiveVerPrior = rsPreview.GetOrdinal("ArchiveVerPrior")
      IdxFileHistoryFlags = rsPreview.GetOrdinal("FileHistoryFlags")
      IdxArchiveType = rsPreview.GetOrdinal("ArchiveType")
      IdxNumVersions = rsPreview.GetOrdinal("NumVersions")
      IdxArchiveSelVerNum = rsPreview.GetOrdinal("ArchiveSelVerNum")
      IdxSourceCreateDate = rsPreview.GetOrdinal("SourceCreateDate")

      Do While dr.Read
        ' The typed getters require the exact stored types (Int16 root indexes, Decimal sizes,
        ' string USN and QID), and a DBNull in any of these columns throws rather than converting.
        Dim iSrcRootIdx As Short = rsPreview.GetInt16(IdxSrcRootIdx)
        Dim iDstRootIdx As Integer = rsPreview.GetInt16(IdxDstRootIdx)
        Dim iNodeId As Integer = rsPreview.GetInt32(IdxNodeId)
        Dim sFileName As String = rsPreview.GetString(IdxFileName)
        Dim eReqs As FileTaskRequest.ActionRequests = rsPreview.GetByte(IdxFileAction)
        Dim dSrcModTime As Date = rsPreview.GetDateTime(IdxSrcModDate)
        Dim eSrcAttr As MELRADEXEnumLib.WinAPIs.FileAttributes = rsPreview.GetInt32(IdxSrcAttr)
        Dim iSrcSize As Long = Convert.ToInt64(rsPreview.GetDecimal(IdxSrcFileSize))
        Dim dDestModTime As Date = rsPreview.GetDateTime(IdxDestModDate)
        Dim dDestCreateTime As Date = rsPreview.GetDateTime(IdxDestCreateDate)
        Dim iDestAttr As MELRADEXEnumLib.WinAPIs.FileAttributes = rsPreview.GetInt32(IdxDestAttr)
        Dim iDestSize As Long = Convert.ToInt64(rsPreview.GetDecimal(IdxDestFileSize))
        Dim VerNum As Integer = rsPreview.GetInt32(IdxArchiveFileVerNum)
        ' The USN is stored as text, and an empty string leaves it 0; for example "12345" becomes
        ' 12345.
        Dim sDetectUSN As String = rsPreview.GetString(IdxUSN)
        Dim iDetectUSN As Long = 0
        If Len(sDetectUSN) > 0 Then
          iDetectUSN = CLng(sDetectUSN)
        End If
        ' An empty QID stays Guid.Empty, which later means a new Guid is generated and the request
        ' is marked as not yet in the queue table.
        Dim sQID As String = rsPreview.GetString(IdxQID)
        Dim QID As Guid = Guid.Empty
        If Len(sQID) > 0 Then QID = New Guid(sQID)

        Dim sNewFileName As String = rsPreview.GetString(IdxNewFileName)
        Dim iDstNodeId As Integer = rsPreview.GetInt32(IdxNewNodeId)
        Dim iDstTriggerRootIdx As Integer = rsPreview.GetInt16(IdxTriggerRootIdx)
        Dim iDstArchHistVerNum As Integer = rsPreview.GetInt32(IdxArchiveVerPrior)
        Dim FileHistoryFlags As ActionPath.FileHistoryFlags = rsPreview.GetInt32(IdxFileHistoryFlags)
        Dim ArchiveType As MELRADEXEnumLib.MELRADEXEnums.ArchInternalTypes = rsPreview.GetByte(IdxArchiveType)
        Dim NumVersions As Integer = rsPreview.GetInt16(IdxNumVersions)
        Dim ArchVerSel As Integer = rsPreview.GetInt32(IdxArchiveSelVerNum)
        Dim SourceCreateDate As Date = rsPreview.GetDateTime(IdxSourceCreateDate)

        ' Cancellation is checked after the row is read but before anything is queued, so the
        ' current row is dropped and ProcessRelationComplete runs before the loop ends.
        If IsJobCanceling(SyncStsTypes.Watch) Then
          ProcessRelationComplete()
          Exit Do
        End If

        If eReqs = 0 Then
          Continue Do
        End If

        ' Every root's Hist entry is reset to the HistX template so values from the previous row
        ' cannot leak into roots this row does not touch.
        For i = 1 To CurJobItem.Roots.Count
          Hist(i) = HistX
        Next

        ' The row's node becomes the current node, which ReadFileHistory and the folder-create
        ' wait below rely on.
        CurJobItem.CurrentNodeItem = NodeItem.LoadNodeFromNodeId(CurJobItem.Id, iNodeId, Nothing)
        iSrc = iSrcRootIdx
        ActnRuleNum = rsPreview.GetInt16(IdxRuleNum)
        Dim iSrcFileId As Integer = rsPreview.GetInt32(IdxFileId)
        ActnFlags = rsPreview.GetInt32(IdxFlags)
        ActnFileSizeFiltered = False
        ActnFileName = sFileName
        ' A source index of 0 means the row has no source root, so DirFound is taken from the
        ' destination attributes instead.
        If iSrcRootIdx > 0 Then
          ' A root flagged for invalidation is invalidated and the row skipped; a root that is
          ' already invalid also skips the row.
          If CurJobItem.Roots(iSrcRootIdx).InvalidateRequested Then
            CurJobItem.InvalidatePath(iSrcRootIdx, True)
            Continue Do
          End If
          If Not CurJobItem.Roots(iSrcRootIdx).IsValid Then
            Continue Do
          End If
          DirFound = CBool(eSrcAttr And MELRADEXEnumLib.WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY)
          With Hist(iSrc)
            ' 1/1/1900 is the "no date" marker and is stored as 0 instead of a FILETIME; AlterDate
            ' copies AccessDate, so both come from the modification time.
            If dSrcModTime = #1/1/1900# Then
              .AccessDate = 0
            Else
              .AccessDate = dSrcModTime.ToFileTime
            End If
            .AlterDate = .AccessDate
            .ArchiveSelVer = 0
            .ArchiveType = MELRADEXEnumLib.MELRADEXEnums.ArchInternalTypes.NotArchived
            .Attr = eSrcAttr
            If SourceCreateDate = #1/1/1900# Then
              .CreateDate = 0
            Else
              .CreateDate = SourceCreateDate.ToFileTime
            End If
            ' The source side only distinguishes Move; any other request copies, or creates an
            ' archive folder when the source root is an archive root.
            Select Case eReqs
              Case ActionRequests.Move
                .DirAction = SyncActions.DirMove
              Case Else
                .DirAction = SyncActions.DirCopy
                If CurJobItem.Roots(iSrc).IsArchiveRoot Then
                  .DirAction = SyncActions.ArchDirCreate
                End If
            End Select

            .FileAction = .DirAction
            .FileName = sFileName
            .FileSize = iSrcSize
            .Flags = 0
            ' Archive version fields are filled only for archive roots; other roots keep the 0 and
            ' NotArchived values set just above.
            If CurJobItem.Roots(iSrc).IsArchiveRoot Then
              .ArchiveSelVer = ArchVerSel
              .ArchiveFileVer = VerNum
              .ArchiveType = ArchiveType
            End If
          End With
        Else
          DirFound = CBool(iDestAttr And MELRADEXEnumLib.WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY)
        End If
        If iDstRootIdx > 0 Then
          If CurJobItem.Roots(iDstRootIdx).InvalidateRequested Then
            CurJobItem.InvalidatePath(iDstRootIdx, True)
            Continue Do
          Else
            If Not CurJobItem.Roots(iDstRootIdx).IsValid Then
              Continue Do
            End If
          End If
          ' The destination side maps every request kind, and an unknown kind throws, which the
          ' Catch rethrows, ending the whole pass.
          With Hist(iDstRootIdx)
            If dDestModTime = #1/1/1900# Then
              .AccessDate = 0
            Else
              .AccessDate = dDestModTime.ToFileTime
            End If
            .AlterDate = .AccessDate
            .ArchiveSelVer = 0
            .ArchiveType = MELRADEXEnumLib.MELRADEXEnums.ArchInternalTypes.NotArchived
            .Attr = iDestAttr
            If dDestCreateTime = #1/1/1900# Then
              .CreateDate = 0
            Else
              .CreateDate = dDestCreateTime.ToFileTime
            End If
            Select Case eReqs
              Case ActionRequests.Delete
                .DirAction = SyncActions.DirDelete
              Case ActionRequests.Truncate
                .DirAction = SyncActions.DirTruncate
              Case ActionRequests.SetAttributes
                .DirAction = SyncActions.DirSetAttributes
              Case ActionRequests.SetTimes
                .DirAction = SyncActions.DirSetTime
              ' Create with a real destination modification date becomes DirTimeChg, and with the
              ' 1/1/1900 marker it becomes DirMatch.
              Case ActionRequests.Create
                If dDestModTime > #1/1/1900# Then
                  .DirAction = SyncActions.DirTimeChg
                Else
                  .DirAction = SyncActions.DirMatch
                End If
              Case ActionRequests.Copy
                .DirAction = SyncActions.DirCopyTo
              Case ActionRequests.Move
                .DirAction = SyncActions.DirMove
              ' Recycle is a delete at this level; the recycle target is set later through the
              ' action path's NewFileName.
              Case ActionRequests.Recycle
                .DirAction = SyncActions.DirDelete
              Case Else
                Throw New ApplicationException("Unknown FileAction=" & CInt(eReqs))
            End Select
            .FileAction = .DirAction
            .FileName = sFileName
            .FileSize = iDestSize
            ' The destination keeps the stored file history flags, while the source entry's Flags
            ' were cleared to 0.
            .Flags = FileHistoryFlags

            If CurJobItem.Roots(iDstRootIdx).IsArchiveRoot Then
              .ArchiveSelVer = ArchVerSel
              .ArchiveFileVer = VerNum
              .ArchiveType = ArchiveType
            End If
          End With
          ' iSrc is used as a Boolean, so security copying is checked only when the row has a
          ' source root.
          If iSrc Then
            CanCopySecurity(iSrc, iDstRootIdx, False, False)
          End If
        End If
        'Now create new type FileTaskRequest     and queue up
        Dim TskReq As New FileTaskRequest(CurJobItem.Roots.Count)
        With TskReq
          .EventTime = Date.UtcNow
          ' A row without a QID gets a fresh Guid and InQueueTable False; a row with one reuses it
          ' and is marked as already in the queue table.
          If QID = Guid.Empty Then
            .InQueueTable = False
            .QID = System.Guid.NewGuid
          Else
            .InQueueTable = True
            .QID = QID
          End If
          .TriggerPathIdx = iDstTriggerRootIdx
          ' TriggerPathIdx indexes ActionPaths directly, and a negative value records no USN.
          If .TriggerPathIdx >= 0 Then
            .ActionPaths(.TriggerPathIdx).USN = iDetectUSN
          End If
          If eReqs = ActionRequests.Recycle Then
            ' The recycle name is the new node's subfolder followed by the new file name, set on
            ' the destination path at iDstRootIdx - 1 because ActionPaths is zero-based.
            Dim nItem As NodeItem = NodeItem.LoadNodeFromNodeId(CurJobItem.Id, iDstNodeId, Nothing)
            .ActionPaths(iDstRootIdx - 1).NewFileName = nItem.FullSubFolder & sNewFileName
          End If

          ' ActionPaths are zero-based and roots one-based; with two roots, paths 0 and 1 map to
          ' roots 1 and 2, and each path inherits its root's change-journal setting.
          For di = 0 To .ActionPaths.Count - 1 : Dim a = .ActionPaths(di)
            a.IdxPath = di
            a.RootIndex = di + 1
            If CurJobItem.Roots(a.RootIndex).UseChangeJournal Then
              a.Flags = a.Flags Or ActionPath.ActionPathFlags.UseChangeJournal
            End If
          Next
        End With

        ' When the relation saves history, a row stored without a FileId is matched to FileActions
        ' by node and file name to recover one.
        If CurJobItem.SavesHistory Then
          CurJobItem.CurrentNodeItem.ReadFileHistory(sFileName, TskReq)
          If iSrcFileId = 0 Then
            ActnFileActionsRow = (From a In cSyncDBAccess.Tables.FileActions Where a.NodeId = iNodeId And a.FileName = sFileName Select a).FirstOrDefault
            If ActnFileActionsRow IsNot Nothing Then
              iSrcFileId = ActnFileActionsRow.FileId
            End If
          End If
        End If
        ' The action row and every Hist history link are cleared so that only the FileId lookup
        ' below can set them.
        ActnFileActionsRow = Nothing
        For i = 1 To UBound(Hist)
          Hist(i).FileHistoryRow = Nothing
        Next

        ' If the FileId is no longer in FileActions it is reset to 0. Otherwise each matching
        ' FileHistory row is linked to the Hist entry of its root, found from RootNumber. OrigDate
        ' is scaled by 1000, so a stored 5 becomes 5000.
        If iSrcFileId Then
          ActnFileActionsRow = cSyncDBAccess.Tables.FileActions.FindByRelationIdFileId(CurJobItem.Id, iSrcFileId)
          If ActnFileActionsRow Is Nothing Then
            iSrcFileId = 0
          Else
            iSrcFileId = ActnFileActionsRow.FileId
            For Each hr In DirectCast(cSyncDBAccess.Tables.FileHistory.Select(String.Format("RelationId={0} and NodeId={1} and FileId={2}", ActnFileActionsRow.RelationId, ActnFileActionsRow.NodeId, ActnFileActionsRow.FileId)), FileHistoryRow())
              With hr
                Dim i = CurJobItem.Roots.RootIndexFromRootNumber(.RootNumber)
                Hist(i).FileHistoryRow = hr
                Hist(i).OrigDate = Convert.ToInt64(.OrigDate) * 1000
                Hist(i).OrigAttr = .OrigAttr
              End With
            Next
          End If
        End If

        ' The scan counter is incremented as a folder or a file according to DirFound.
        cProgress.IncrementScanned(DirFound)
        ' Source folders under a shadow-copy rule call MigrateNeededShares before the request is
        ' built.
        If DirFound AndAlso iSrc AndAlso ActnRuleNum > 0 Then
          With CurJobItem.Rules(ActnRuleNum)
            If .Method = RuleMethods.ShadowCopyDiff OrElse .Method = RuleMethods.ShadowCopyChange Then
              MigrateNeededShares()
            End If
          End With
        End If
        ' Req is handed to CreateFileTaskRequest for the source root and then for the destination
        ' root; the code below reads the resulting Req.
        Dim Req As FileTaskRequest = Nothing
        If iSrc Then
          CreateFileTaskRequest(Req, TskReq, eReqs, iSrcRootIdx, sFileName, ActnFlags, sNewFileName)
        End If
        If iDstRootIdx Then
          CreateFileTaskRequest(Req, TskReq, eReqs, iDstRootIdx, sFileName, ActnFlags, sNewFileName)
        End If

        Select Case eReqs
          ' A folder copy gets the TruncateSource flag on its destination path only when all of
          ' these hold: it falls under the only rule in the set, that rule is Truncate and allows
          ' truncate-delete, the job does not delete from source, and the destination is not an
          ' archive root.
          Case ActionRequests.Copy
            If DirFound AndAlso ActnRuleNum > 0 Then
              If cRuleSet(ActnRuleNum).Method = RuleMethods.Truncate Then
                If cRuleSet.Count = 1 Then
                  If (CurJobItem.Flags And JobFlags.DelFromSource) = 0 Then
                    If Not CurJobItem.Roots(iDstRootIdx).IsArchiveRoot Then
                      If cRuleSet(ActnRuleNum).AllowTruncateDelete Then
                        Req.ActionPaths(iDstRootIdx - 1).Flags = Req.ActionPaths(iDstRootIdx - 1).Flags Or ActionPath.ActionPathFlags.TruncateSource
                      End If
                    End If
                  End If
                End If
              End If
            End If
          ' For these actions the destination path gets copy flags, and every archive-root path
          ' takes the selected version, the prior version and CopyAyncVersions.
          Case ActionRequests.Create, ActionRequests.Move, ActionRequests.Delete, ActionRequests.Truncate, ActionRequests.SetAttributes
            SetCopyRequestFlags(Req, Req.ActionPaths(iDstRootIdx - 1), iDstRootIdx)
            For Each ap In Req.ActionPaths
              If CurJobItem.Roots(ap.RootIndex).IsArchiveRoot Then
                ap.ArchiveVersion = Hist(ap.RootIndex).ArchiveSelVer
                ap.ArchiveVersionPrior = iDstArchHistVerNum
                ap.Flags = ap.Flags Or ActionPath.ActionPathFlags.CopyAyncVersions
              End If
            Next

        End Select

        Dim NodeItemIdToWaitFor As String = ""
        Dim FileToWaitForCreateFinish As String = ""
        ' For a folder Create, an active path whose last write time is still 0 marks the node and
        ' file to wait on once the request is queued.
        If Req.IsFolder AndAlso Req.FileAction = ActionRequests.Create Then
          For Each MyAP In Req.ActionPaths
            If MyAP.ActionResult = ActionPath.ActionResults.ApActive Then
              If MyAP.SuperOpenParams.CurLastWriteTime = 0 Then
                NodeItemIdToWaitFor = Req.NodeItemId
                FileToWaitForCreateFinish = Req.PrimaryFileName
                Exit For
              End If
            End If
          Next
        End If

        SplitAndQueueRequest(Req)

        ' The wait happens only when the job has archive roots. Every 200 ms it processes
        ' completed tasks and saves history. It stops when the file is no longer in use, after 30
        ' seconds (about 150 polls), or once any root stops being valid.
        If Len(NodeItemIdToWaitFor) > 0 AndAlso CurJobItem.HasArchiveRoots Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Waiting for folder create to finish. ", True, True)
          Dim Timeout As DateTime = Date.UtcNow.AddSeconds(30)
          Do While cQueueMgr.FileInUse(NodeItemIdToWaitFor, FileToWaitForCreateFinish)
            ProcessCompletedFileTasks(CurJobItem.CurrentNodeItem.NodeItemId)
            SaveHistoryTables(False, True, 0)
            If Date.UtcNow > Timeout OrElse CurJobItem.Roots.NumValidPaths <> CurJobItem.Roots.Count Then Exit Do
            cMELRADEX.MELRADEX_Sleep(200, False)
          Loop
        End If

      Loop
      rsPreview = Nothing
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ' The database object is disposed even when a row throws, and the variable is cleared so it
      ' cannot be disposed twice.
      If cDB IsNot Nothing Then cDB.Dispose() : cDB = Nothing
      cMELRADEX.MELRADEX_RoutinePop(iRtn)
    End Try
  End Sub

End Class
