' Carries out two steps for the current job's active rule. One walks the rule's destination roots.
' For each valid root it migrates the source share when the rule asks for it and adjusts the
' destination's encryption attribute. It deletes the source share only when every destination
' reported success. The other splits a multi-destination copy request into cloned requests, first
' by FTP involvement and then by destination type, and queues each clone before what is left of
' the original. Both read shared job state (CurJobItem, ActnRuleNum, iSrc, Hist) and pair a
' routine push with a pop in Finally.
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.WinAPIs
Imports MELRADEXEnumLib.MFTEnums
Imports ZendaTec
Imports ZendaTec.SyncIOShared
Imports ZendaTec.FileTaskRequest

Partial Module SyncFiles
    ''' <summary>
    ''' Migrate the needed shares from the source to the destination. Delete the source, if needed.
    ''' </summary>
    Friend Sub MigrateNeededShares()
        ' Handed to the pop in Finally, so the routine-tracking stack stays balanced even when an
        ' exception escapes.
        Dim pushCode As Integer
        ' Counts only destinations where MigrateShare returned True; it stays 0 when the migrate
        ' flag is off, which later blocks source deletion.
        Dim sharesMigrated As Integer
        Try
            pushCode = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.MigrateNeededShares", -2)
            ' k is 1-based and runs to NumDestRoots; the rule's default indexer maps each k to a
            ' root index x used for both Roots and Hist.
            For k As Integer = 1 To CurJobItem.Rules(ActnRuleNum).NumDestRoots
                'Migrate shares
                Dim x As Integer = CurJobItem.Rules(ActnRuleNum)(k)
                ' Invalid roots are skipped entirely, so they neither migrate nor count, and any
                ' invalid destination prevents source share deletion below.
                If CurJobItem.Roots.Item(x).IsValid Then
                    If (CurJobItem.Rules(ActnRuleNum).Flags2 And DefinedRuleFlags2.MigrateSharesRuleFlag) <> 0 Then
                        ' Both paths come from PathFromRoot(, True), and the whole rule is passed
                        ' so MigrateShare can read its own options.
                        If MigratePro.MigrateShare(CurJobItem.Roots.Item(iSrc).Server, CurJobItem.Roots.Item(iSrc).ComService, CurJobItem.Roots.Item(x).Server, CurJobItem.Roots.Item(x).ComService, CurJobItem.Roots.Item(iSrc).PathFromRoot(, True), CurJobItem.Roots.Item(x).PathFromRoot(, True), CurJobItem.Rules(ActnRuleNum)) Then sharesMigrated += 1
                    End If

                    Dim newAttr As FileAttributes = 0
                    Dim setAttr As Boolean = False
                    ' Encryption state is read from the history entries in Hist, not from the
                    ' destination itself.
                    Dim srcEncrypted As Boolean = (Hist(iSrc).Attr And FileAttributes.FILE_ATTRIBUTE_ENCRYPTED) <> 0
                    Dim destEncrypted As Boolean = (Hist(x).Attr And FileAttributes.FILE_ATTRIBUTE_ENCRYPTED) <> 0

                    'Get encrypted setting for the destination
                    If (CurJobItem.Rules(ActnRuleNum).Flags2 And DefinedRuleFlags2.EncryptDestFlag) <> 0 Then
                        ' Encrypts only when the source is not already encrypted; an encrypted
                        ' source leaves setAttr False, so nothing is written.
                        If Not srcEncrypted Then
                            newAttr = FileAttributes.FILE_ATTRIBUTE_ENCRYPTED
                            setAttr = True
                        End If
                    ElseIf (CurJobItem.Rules(ActnRuleNum).Flags2 And DefinedRuleFlags2.DecryptDestFlag) <> 0 Then
                        ' Decrypt copies the source's whole attribute set onto the destination,
                        ' which still includes the encrypted bit when the source has it.
                        newAttr = Hist(iSrc).Attr
                        setAttr = True
                    ElseIf (CurJobItem.Rules(ActnRuleNum).Flags2 And DefinedRuleFlags2.EncryptDestFlagUseVolSetting) <> 0 Then
                        'This is the default for every other conditional sync so no action should be taken here
                        setAttr = False
                    Else
                        'This is also the default for every other conditional sync so no action should be taken here
                        setAttr = False
                    End If

                    If setAttr Then
                        ' A failed attribute write is logged as a handled error (message 4506)
                        ' with the destination path and service name, and the loop moves on to the
                        ' next root.
                        If Not CurJobItem.Roots.Item(x).SetFileAttributes(CurJobItem.Roots.Item(x).PathFromRoot(, True), newAttr, Nothing) Then
                            cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Service, MELRADEX_Msg(4506), , CurJobItem.Roots.Item(x).PathFromRoot(, True), , CurJobItem.Roots.Item(x).ComService.DisplayName, , , , CurJobItem.Id, , True, , CurJobItem.Roots.Item(x).PathNum, CurJobItem.CurrentNodeItem(True), "[" & CurJobItem.Roots.Item(x).ComService.DisplayName & "]" & CurJobItem.Roots.Item(x).PathFromRoot(, True), AlertFilter_FilterTypes.HandledExceptions)
                        End If
                    End If
                End If
            Next
            'Delete the source share
            If (CurJobItem.Rules(ActnRuleNum).Flags2 And DefinedRuleFlags2.MigrateSharesDeleteRuleFlag) <> 0 Then
                ' Every destination must have migrated. With 3 destination roots and 2 successes,
                ' 2 <> 3, so the bypass message is logged instead. The <> 0 test blocks deletion
                ' when there are no destination roots.
                If sharesMigrated <> 0 AndAlso sharesMigrated = CurJobItem.Rules(ActnRuleNum).NumDestRoots Then
                    MigratePro.DeleteShares(CurJobItem.Roots.Item(iSrc).Server, CurJobItem.Roots.Item(iSrc).ComService, CurJobItem.Roots.Item(iSrc).PathFromRoot(, True))
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source share deletion bypassed. Shares migrated:{0}/Destinations:{1}", sharesMigrated, NumDestinations), True)
                End If
            End If
        Catch ex As Exception
            ' Exceptions are reported here, not rethrown, so the caller continues.
            MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(pushCode)
        End Try
    End Sub
    ''' <summary>
    ''' Splits the request if Agent Encryption/Archive/Compression are enabled.
    ''' </summary>
    ''' <returns>True if request is successfully split (and the original request was queued), False otherwise.</returns>
    Friend Function SplitAndQueueRequest(ByVal ftRequest As FileTaskRequest) As Boolean
        Dim pushCode As Integer
        Dim ftThisRequest As FileTaskRequest
        Dim ftTransferRequest As FileTaskRequest
        Dim destTypeFlags As String
        Try
            pushCode = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.SplitAndQueueRequest", -2)
            ' Non-copy requests and requests with at most two action paths are queued unchanged,
            ' with no split.
            If Not ftRequest.IsCopyAction OrElse (ftRequest.ActionPaths.Count <= 2) Then
                QueueFileTaskRequest(ftRequest, False)
                Return True
            End If
            Dim arDestTypeFlag As New List(Of String)
            ' Builds each copy destination's type from its open flags (bits 128 and 256 give
            ' Encrypted and Decrypted), the request's compress level and the path's archive
            ' setting. Each distinct combination is stored once, as an integer string, in
            ' first-seen order. The flag is cleared on every path first. The list is built once
            ' and is not refreshed as destinations are peeled off below.
            For Each ap As ActionPath In ftRequest.ActionPaths
                ap.DestinationTypeFlag = Nothing
                If ap.IsSourcePath OrElse ap.ActionResult <> ActionPath.ActionResults.Copy Then Continue For
                If (ap.OpenFlags And 128) <> 0 Then ap.DestinationTypeFlag = ap.DestinationTypeFlag Or ActionPath.DestinationTypeFlags.Encrypted
                If (ap.OpenFlags And 256) <> 0 Then ap.DestinationTypeFlag = ap.DestinationTypeFlag Or ActionPath.DestinationTypeFlags.Decrypted
                If ftRequest.AgentCompressLevel Then ap.DestinationTypeFlag = ap.DestinationTypeFlag Or ActionPath.DestinationTypeFlags.Compressed
                If ap.ArchiveVersion Then ap.DestinationTypeFlag = ap.DestinationTypeFlag Or ActionPath.DestinationTypeFlags.Archive
                destTypeFlags = CInt(ap.DestinationTypeFlag).ToString()
                If Not arDestTypeFlag.Contains(destTypeFlags) Then arDestTypeFlag.Add(destTypeFlags)
            Next
            ' Each pass either exits or queues one clone carrying some remaining copy
            ' destinations, which are then marked NotSet in the original, so the original shrinks
            ' pass by pass.
            Do
                Dim destCount As Integer = 0
                Dim ftpRevSyncDest As Boolean = False
                For Each ap As ActionPath In ftRequest.ActionPaths
                    If ap.IsSourcePath OrElse ap.ActionResult <> ActionPath.ActionResults.Copy Then Continue For
                    destCount += 1
                    If ap.IsFTP Then ftpRevSyncDest = True
                Next
                ' With one copy destination left, the original already holds it alone and is
                ' queued after the loop.
                If destCount = 1 Then Exit Do
                ' With an FTP source, each pass moves exactly the first remaining copy destination
                ' into its own request. Example: copies at paths 1, 2 and 3 yield clones for 1 and
                ' 2; then destCount is 1 and the original goes out with 3.
                If ftRequest.SourcePathIdx >= 0 AndAlso ftRequest.ActionPaths(ftRequest.SourcePathIdx).IsFTP Then
                    ftRequest.Flags = ftRequest.Flags Or RequestFlags.QueuedItemIsFTP
                    ' The clone shares the original's FileActionsRow and gets an empty
                    ' ParentRequestId, so it is queued as its own request.
                    ftThisRequest = ftRequest.Clone(False, True, False)
                    ftThisRequest.FileActionsRow = ftRequest.FileActionsRow
                    ftThisRequest.ParentRequestId = Guid.Empty
                    For Each ap As ActionPath In ftThisRequest.ActionPaths
                        If Not ap.IsSourcePath AndAlso ap.ActionResult = ActionPath.ActionResults.Copy Then
                            For k As Integer = 0 To ftThisRequest.ActionPaths.Count - 1
                                If k = ftRequest.SourcePathIdx Then Continue For
                                ' Matching assumes IdxPath equals the path's position in
                                ' ActionPaths; every other non-source path in the clone is
                                ' switched off.
                                If ap.IdxPath <> k Then
                                    ftThisRequest.ActionPaths(k).ActionResult = ActionPath.ActionResults.NotSet
                                Else
                                    ' The history row is handed over, not shared: the clone takes
                                    ' it, and the original loses both the row and the copy action
                                    ' for that path.
                                    ap.FileHistoryRow = ftRequest.ActionPaths(k).FileHistoryRow
                                    ftRequest.ActionPaths(k).FileHistoryRow = Nothing
                                    ftRequest.ActionPaths(k).ActionResult = ActionPath.ActionResults.NotSet
                                End If
                            Next
                            Exit For
                        End If
                    Next
                    QueueFileTaskRequest(ftThisRequest, False)
                ElseIf ftpRevSyncDest Then
                    ftRequest.Flags = ftRequest.Flags Or RequestFlags.QueuedItemIsFTP
                    ftTransferRequest = ftRequest.Clone(False, True, False)
                    ftTransferRequest.FileActionsRow = ftRequest.FileActionsRow
                    ftTransferRequest.ParentRequestId = Guid.Empty
                    For Each ap As ActionPath In ftTransferRequest.ActionPaths
                        If Not ap.IsSourcePath AndAlso ap.IsFTP AndAlso ap.ActionResult = ActionPath.ActionResults.Copy Then
                            For k As Integer = 0 To ftTransferRequest.ActionPaths.Count - 1
                                If k = ftRequest.SourcePathIdx Then Continue For
                                If ap.IdxPath <> k Then
                                    ftTransferRequest.ActionPaths(k).ActionResult = ActionPath.ActionResults.NotSet
                                Else
                                    ap.FileHistoryRow = ftRequest.ActionPaths(k).FileHistoryRow
                                    ftRequest.ActionPaths(k).FileHistoryRow = Nothing
                                    ftRequest.ActionPaths(k).ActionResult = ActionPath.ActionResults.NotSet
                                End If
                            Next
                            Exit For
                        End If
                    Next
                    QueueFileTaskRequest(ftTransferRequest, False)
                Else
                    ' All remaining destinations share one type, so they stay together in the
                    ' original.
                    If arDestTypeFlag.Count = 1 Then Exit Do
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Splitting request. DestTypeCounts={0:n0}", arDestTypeFlag.Count), True, True)
                    ' Taking and removing the first type means each type is split off at most
                    ' once.
                    destTypeFlags = arDestTypeFlag(0)
                    arDestTypeFlag.RemoveAt(0)
                    ftRequest.Flags = ftRequest.Flags Or RequestFlags.QueuedItemIsFTP
                    ftThisRequest = ftRequest.Clone(False, True, False)
                    ftThisRequest.FileActionsRow = ftRequest.FileActionsRow
                    ftThisRequest.ParentRequestId = Guid.Empty
                    ' The clone keeps copy destinations whose type string matches and takes their
                    ' history rows; non-copy and non-matching paths become NotSet in it. Example:
                    ' with 1 and 3 Encrypted and 2 plain, the clone carries 1 and 3, the original
                    ' keeps 2, and the next pass exits with destCount 1.
                    For k As Integer = 0 To ftThisRequest.ActionPaths.Count - 1
                        Dim ap As ActionPath = ftThisRequest.ActionPaths(k)
                        Dim ddFlag As String = CInt(ap.DestinationTypeFlag).ToString()
                        If Not ap.IsSourcePath Then
                            If ap.ActionResult <> ActionPath.ActionResults.Copy Then
                                ap.ActionResult = ActionPath.ActionResults.NotSet
                            ElseIf ddFlag = destTypeFlags Then
                                ap.FileHistoryRow = ftRequest.ActionPaths(k).FileHistoryRow
                                ftRequest.ActionPaths(k).FileHistoryRow = Nothing
                                ftRequest.ActionPaths(k).ActionResult = ActionPath.ActionResults.NotSet
                            Else
                                ap.ActionResult = ActionPath.ActionResults.NotSet
                            End If
                        End If
                    Next
                    QueueFileTaskRequest(ftThisRequest, False)
                End If
            Loop
            ' Whatever remains of the original is queued last, after all clones.
            QueueFileTaskRequest(ftRequest, False)
            Return True
        Catch ex As Exception
            ' Error context is attached and the exception rethrown, so every path that finishes
            ' returns True, and failures reach the caller as exceptions.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(pushCode)
        End Try
    End Function


End Module
