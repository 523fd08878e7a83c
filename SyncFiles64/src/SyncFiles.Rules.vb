' Decides, for one changed file or folder, what every root of the current job should do, based on
' the matched rule number (ActnRuleNum), its method (ActnMethod) and the RuleDefs entry for that
' method. All state is module-level: the per-root Hist array, the source root index iSrc,
' DifferMask, DirFound, and the Destinations list with its NumDestinations count, which is rebuilt
' on each call for later stages to read. The routine first settles the source root and handles
' cases that apply one action to all roots through SetFileActionAll. Otherwise it runs a
' per-destination loop of rule checks, size filtering and archive-root adjustments, then sets the
' source root's own action. The Finally block moves the actions into DirAction when the item is a
' folder.
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.FileIO4Enums
Imports ZendaTec
Imports ZendaTec.ZendaTecEnums
Imports MELRADEXEnumLib.WinAPIs
Imports MELRADEXEnumLib.WinAPIs.SERVICE_ACCESS
Imports MELRADEXEnumLib.WinAPIs.SC_MANAGER
Imports MELRADEXEnumLib.WinAPIs.SERVICE_STATE
Imports MELRADEXWPFLib.MELRADEXWPFEnums
Imports MELRADEXDBLib4.MELRADEXDB4
Imports MELRADEXDBLib4.MELRADEXDB4.DatabaseConnection
Imports MELRADEXDBLib4.MELRADEXDB4.DatabaseType
Imports MELRADEXLicenseLib4.MELRADEXLicense4
Imports ZendaTec.ZendaTec
Imports ZendaTec.MELRADEXFileClass.MELRADEXFileEnums
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXCommon.MELRADEXCmn4SharedFuncs
Imports DorleTra.MELRADEXCommon.MELRADEXCmn4Messages
Imports MELRADEXCmnShareData4.MELRADEXCmn4ShareData
Imports System.IO
Imports CompareFuncs = DorleTra.CompareFuncs
Imports SyncCommonLib.SyncCommon
Imports SyncCommonLib.SyncCommon.SyncCommon4
Imports SyncCommonLib.SyncCommon.SyncCommonConstants
Imports SyncQMgrLib.SyncQMgrVars
Imports SyncQMgrLib.SyncQMgrVars.SyncQMgrConstants
Imports SyncQMgrLib.SyncQMgrVars.SyncQMgrErrors

Partial Module SyncFiles

	''' <summary>
	''' NewFileName is ByRef, so the caller sees it cleared whenever a rename is not applied.
	''' TriggerRequest is only used for the folder-scan wildcard test and for the security
	''' comparison.
	''' </summary>
	Private Sub ProcessRule(ByRef NewFileName As String, ByVal TriggerRequest As FileTaskRequest)
		Dim NumContentDests As Integer
		Dim CurDestRootId As Integer
		Dim CurDestRoot As Integer
		Dim NewNameExists As Boolean
		Dim ActnRule As Integer

		Dim CopySrcToDest As Boolean
		Dim CopyDestToDest As Boolean
		Dim NewDate As DateTime
		Dim tDirSrc As Boolean
		Dim SrcFound As Boolean
		' Set when the rule's configured source root was unusable and a fallback scan chose
		' another root. At the end this makes every root resume with eNoRuleSource instead of
		' keeping the actions computed here.
		Dim FoundRenameSrcFormArchive As Boolean

		Try
			' These module-level results are reset first, so a call that exits early still leaves
			' an empty destination list and no size-filter mark.
			NumDestinations = 0
			ActnFileSizeFiltered = False
			' A mismatch sets bit &H40 in ActnFlags and marks every root unprocessed before any
			' rule is consulted.
			If (DifferMask And FileDifferences.eMismatch) Then
				ActnFlags = ActnFlags Or &H40
				SetFileActionAll(SyncActions.eUnprocessObjects, ActionPath.FileHistoryFlags.None, False)
				Exit Try
			End If

			'Pick the source root for multi-directional rules
			If ActnRuleNum <> 0 Then
				' Only multi-direction methods choose their source here. For other methods iSrc
				' stays as the caller set it, and a nonzero iSrc is never replaced.
				If RuleDefs(CShort(ActnMethod)).Direction = RuleDefinition.SyncDirections.eMulti Then
					If iSrc = 0 Then
						' UpdateFromSource always takes root 1 as its source.
						If (ActnMethod = RuleMethods.eUpdateFromSource) Then
							iSrc = 1
						Else
							iSrc = CurJobItem.Rules(ActnRuleNum).iSourceRoot
							' The rule's preferred source is dropped if either its root or its
							' folder is not valid.
							If (iSrc <> 0) AndAlso ((Not CurJobItem.Roots.Item(iSrc).IsValid) OrElse (Not CurJobItem.Roots.Item(iSrc).IsFolderValid)) Then iSrc = 0
							If (iSrc = 0) Then
								' The fallback scan only tests IsValid, not IsFolderValid, and
								' takes the first root that passes.
								For iSrc = 1 To CurJobItem.Roots.Count
									If (CurJobItem.Roots.Item(iSrc).IsValid) Then
										Exit For
									End If
								Next
								' When the loop ends without Exit For, the counter is Count + 1.
								' For example, with 3 roots and none valid it reaches 4 and is
								' reset to 0.
								If iSrc > CurJobItem.Roots.Count Then iSrc = 0
								FoundRenameSrcFormArchive = True
							End If
							' SrcFound is only assigned on this path, so the eSkipPriorityUp pass
							' near the end only runs for sources picked here.
							SrcFound = (iSrc <> 0)
							If Not SrcFound Then
								SetFileActionAll(SyncActions.eResume, ActionPath.FileHistoryFlags.eInvalidSrc, False)
								Exit Try
							End If
						End If
					End If
				End If
			End If


			'If the Folder is marked to Ignore Delete or Skip, then mark files as Skip
			If (CurJobItem.CurrentNodeItem.SkipProcessingFolder) Then
				' ActnMethod is overwritten as well as the actions, so code that runs after this
				' call sees the item as skipped by method.
				ActnMethod = RuleMethods.eSkip
				SetFileActionAll(SyncActions.eSkip, ActionPath.FileHistoryFlags.eSkipParentMethod, True)
				Exit Try
			End If

			'---------------------------------------------------------------------------
			'If there are no rule's associated with the change that have hit the Filter then
			'  mark the file to be ignored.
			'---------------------------------------------------------------------------
			If ActnRuleNum = 0 Then
				SetFileActionAll(SyncActions.eSkip, ActionPath.FileHistoryFlags.None, True)
				'Mark Items in this Folder to Be Deleted if the MarkDeletesToCleanArchive
				If (Not DirFound) OrElse (TriggerRequest.IsFolderScan AndAlso TriggerRequest.PrimaryFileName.EndsWith("*")) Then MarkDeletesToCleanArchive()
				Exit Try
			End If

			'--------------------------------------------------------------------------------
			'Don't Update Ignored Records unless the source is a current folder
			'---------------------------------------------------------------------------
			If (ActnMethod = RuleMethods.eUpdateFromSource) AndAlso DirFound Then
				SetFileActionAll(SyncActions.eSkip, ActionPath.FileHistoryFlags.None, True)
				Exit Try
			End If

			'------------------------------------------------------------------------------
			'Enforce Rules for Rule Set =  eSkip
			'---------------------------------------------------------------------------
			If ActnMethod = RuleMethods.eSkip Then
				SetFileActionAll(SyncActions.eSkip, ActionPath.FileHistoryFlags.eSkip, True)
				'Mark Items in this Folder to Be Deleted if the MarkDeletesToCleanArchive
				If (Not DirFound) OrElse (TriggerRequest.IsFolderScan AndAlso TriggerRequest.PrimaryFileName.EndsWith("*")) Then MarkDeletesToCleanArchive()
				Exit Try
			End If

			Dim SrcData As MELRADEXFindDataMember = Nothing
			'A new file name is only used when the source has no current file.
			If (iSrc = 0) OrElse (Hist(iSrc).AlterDate <> 0L) Then NewFileName = ""
			If Len(NewFileName) > 0 Then
				' The renamed object is looked up under the source root's path. If found, its
				' write time and attributes replace the source's original values in Hist.
				CurJobItem.Roots.Item(iSrc).GetFindData(CurJobItem.Roots.Item(iSrc).Path & NewFileName, SrcData, True, 0)				'Get the Source File Name
				If (SrcData Is Nothing) OrElse (String.IsNullOrEmpty(SrcData.FileName)) Then
					NewFileName = ""
				Else
					Hist(iSrc).OrigDate = SrcData.ftLastWriteTime
					Hist(iSrc).OrigAttr = SrcData.dwFileAttributes
				End If
			End If
			If Len(NewFileName) > 0 Then	 'New File Name
				'Validate latest name matches original name and is based on Rule
				Try
					' The new name is run through the rule set again. ProcessFile's ByRef outputs
					' reuse CopySrcToDest and ActnRule, but CopySrcToDest is reset for each root
					' in the loop, so its value here does not carry over. If the new name fails
					' the rule, or matches a rule other than ActnRuleNum, the rename is dropped.
					If Not cRuleSet.ProcessFile(SrcData, cMELRADEX.MELRADEX_GetFileFromPath(NewFileName).ToUpperInvariant,
												 CopySrcToDest, CopyDestToDest, ActnRule, 0, cMELRADEX.MELRADEX_GetDirFromPath(NewFileName, True),
												 NewDate, False) OrElse (ActnRule <> ActnRuleNum) Then
						'if so then suppress the rename.
						cMELRADEX.cMELRADEXLog.InsertMsg("Rename suppressed because new file name uses a different rule that the original file name. " &
												 "NewFilePath:=" & NewFileName, True, True)
						NewFileName = ""
					End If
				Catch ex As Exception
					' A failure during this check is logged against the source root and swallowed.
					' Processing continues as an ordinary change with no rename.
					MELRADEX_AssertErrAttach(ex, "", "")
					cSyncCommon.LogEvent(EventSeverity.eError, EventCategory.General,
							MELRADEX_Msg(3959) & MELRADEX_Msg(3960), #1/1/1900#,
							CurJobItem.SubDir & ActnFileName, False, CurJobItem.Roots.Item(iSrc).ComServiceName, True, 0L, 0.0, CurJobItem.Id,
							False, True, -1, CurJobItem.Roots.Item(iSrc).PathNum, CurJobItem.CurrentNodeItem(True, True),
							CurJobItem.Roots.Item(iSrc)(False) & CurJobItem.SubDir & ActnFileName, 0)
					NewFileName = ""
				End Try
			End If

			' With multiple changes, the item is deferred (eResume with eAttachHistory) when rule
			' flag bit 1 is clear, the job saves history and this is not its first use. Otherwise
			' the bit is removed from DifferMask, so the later eMultChanges tests in this routine
			' only ever see it cleared.
			If (DifferMask And FileDifferences.eMultChanges) Then
				If ((CurJobItem.Rules(ActnRuleNum).Flags And 1) = 0) AndAlso CurJobItem.SavesHistory AndAlso (Not CurJobItem.FirstUse) Then
					SetFileActionAll(SyncActions.eResume, ActionPath.FileHistoryFlags.eAttachHistory, True)
					Exit Try
				Else
					DifferMask = DifferMask And (Not FileDifferences.eMultChanges)
				End If
			End If

			'Skip objects created well after their last change when the rule asks for it
			If (iSrc <> 0) AndAlso
			   (CurJobItem.Rules(ActnRuleNum).Flags And &H8000000) AndAlso
			   (Hist(iSrc).CreateDate > (Hist(iSrc).AlterDate + 10000000)) Then
				SetFileActionAll(SyncActions.eSkip, ActionPath.FileHistoryFlags.None, True)
				Exit Try
			End If

			' The definition is looked up by method number, not by rule number. It controls which
			' condition groups (DoIfBothExist, DoIfNoDst, DoIfNoSrc, DstExists) apply.
			Dim RuleDef As RuleDefinition = RuleDefs(CShort(ActnMethod))

			'Setup Actions For Each Root.
			For CurDestRootId = 1 To CurJobItem.Rules(ActnRuleNum).NumDestRoots
				' The rule's indexer maps each destination slot to a root index. With NumDestRoots
				' = 0 the loop does nothing and no destinations are recorded.
				CurDestRoot = CurJobItem.Rules(ActnRuleNum)(CurDestRootId)
				CopySrcToDest = False

				' Both actions default to skip, so any branch below that assigns nothing leaves
				' the root untouched.
				Hist(CurDestRoot).FileAction = SyncActions.eSkip
				Hist(CurDestRoot).DirAction = SyncActions.eSkip

				' Roots that fail the first three tests (invalid folder, archive root without an
				' archive rule, non-operational history) bypass all the post-processing below.
				' They are never added to Destinations.
				If Not CurJobItem.Roots.Item(CurDestRoot).IsFolderValid Then
					InvalidateFileHistory(CurDestRoot)
					'---------------------------------------------------------------------------
					'Enforce Rules for Files pointing to the Archive Root
					'---------------------------------------------------------------------------
				ElseIf (CurJobItem.Roots.Item(CurDestRoot).IsArchiveRoot) AndAlso
								(CurJobItem.Rules(ActnRuleNum).ArchiveRuleId = 0) AndAlso
								(ActnMethod <> RuleMethods.eUpdateFromSource) Then
					Hist(CurDestRoot).FileAction = SyncActions.eSkip

				ElseIf (Hist(CurDestRoot).Flags And ActionPath.FileHistoryFlags.NonOpsTypes) Then
					Hist(CurDestRoot).FileAction = SyncActions.eSkip
				Else
					' Destination-only methods act only where the object currently exists. They
					' either delete it (an archive root is skipped instead) or stamp its
					' attributes.
					If RuleDef.Direction = RuleDefinition.SyncDirections.eDestOnly Then
						If Hist(CurDestRoot).AlterDate Then
							If RuleDef.DoIfDstExists Then
								If RuleDef.DstExists.DelFrom = RuleDefinition.DoToTypes.eDest Then
									If CurJobItem.Roots.Item(CurDestRoot).IsArchiveRoot Then
										Hist(CurDestRoot).FileAction = SyncActions.eSkip
									Else
										Hist(CurDestRoot).FileAction = SyncActions.eDeleteDest
									End If
								Else
									If RuleDef.DstExists.StampAttr = RuleDefinition.DoToTypes.eDest Then Hist(CurDestRoot).FileAction = SyncActions.eChgAttributes
								End If
							End If
						End If

					ElseIf (iSrc <> 0) AndAlso
								   (Not CurJobItem.Roots.Item(iSrc).IsFolderValid) Then
						' When the source folder itself is invalid, the destination is queued to
						' resume later and flagged so its history is restored.
						Hist(CurDestRoot).FileAction = SyncActions.eResume
						Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eRestoreHist

					Else    'Src Exists and Directions is not eDestOnly
						' For a deletion with no rename, an ifAnyDeleted check that passes under
						' Mirror ends evaluation for this root. The root keeps whatever action
						' ProcessRuleDoIf left and goes straight to filtering.
						If (Len(NewFileName) = 0) AndAlso (DifferMask And FileDifferences.eDeleted) AndAlso
									ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifAnyDeleted, RuleDef.AnyDeleted, iSrc, CurDestRoot) AndAlso
									(ActnMethod = RuleMethods.eMirror) Then GoTo CopyFile_RulesDone
						'---------------------------------------------------------------------------
						'iSrc is the source root, CurDestRoot is the destination root
						'---------------------------------------------------------------------------
						If (Not CBool(CurDestRoot = iSrc)) AndAlso (iSrc <> 0) Then
							' This attribute stamp is provisional. The BothExist checks below may
							' still replace the action through ProcessRuleDoIf.
							If (Hist(CurDestRoot).Differ And FileDifferences.eAttr) AndAlso (RuleDef.DstExists.StampAttr = RuleDefinition.DoToTypes.eDest) Then
								Hist(CurDestRoot).FileAction = SyncActions.eChgAttributes
								Hist(iSrc).FileAction = SyncActions.eNoOp
							End If

							'---------------------------------------------------------------------------
							' Src = Old; Dest= Does not exist AND NewFileName is still populated
							'-------------------------------------------------------------------------
							If (Len(NewFileName) > 0) AndAlso (Not CurJobItem.Roots.Item(CurDestRoot).IsArchiveRoot) AndAlso
							   (Hist(CurDestRoot).AlterDate) AndAlso (Hist(iSrc).AlterDate = 0) Then

								If DirFound Then
									' Folders are tested with DirExists under the destination's
									' path; files are tested with FileExists on the bare new name.
									NewNameExists = CurJobItem.Roots.Item(CurDestRoot).DirExists(CurJobItem.Roots.Item(CurDestRoot).Path & NewFileName)
								Else
									NewNameExists = CurJobItem.Roots.Item(CurDestRoot).FileExists(NewFileName)
								End If		'Check to see if renamed file exists on destination

								' If the destination lacks the new name, it is only stamped and
								' flagged eRenameSrcFromDest. The source gets NoOp, so no content
								' moves.
								If Not NewNameExists Then
									'If the renamed file is not on Dest then only the attributes are stamped
									Hist(CurDestRoot).FileAction = SyncActions.eChgAttributes
									Hist(iSrc).FileAction = SyncActions.eNoOp
									Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eRenameSrcFromDest
									GoTo CopyFile_RulesDone
								Else
									' Because NewFileName is module-scoped for this call and
									' ByRef, clearing it also turns off the rename checks for
									' later destination roots and for the caller.
									NewFileName = ""		'Else set it to blank to do normal rule processing
									If ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifAnyDeleted, RuleDef.AnyDeleted, iSrc, CurDestRoot) AndAlso
										(ActnMethod = RuleMethods.eMirror) Then GoTo CopyFile_RulesDone
								End If

							End If
							'---------------------------------------------------------------------------
							' Rules for Rule Set = *BothExist
							'---------------------------------------------------------------------------
							If (Hist(CurDestRoot).AlterDate > 0) AndAlso (Hist(iSrc).AlterDate > 0) AndAlso (RuleDef.DoIfBothExist) Then
								If Hist(CurDestRoot).Differ And FileDifferences.eNewer Then
									CopySrcToDest = CopySrcToDest OrElse ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifSrcOlder, RuleDef.BothExist.SrcOlder, iSrc, CurDestRoot)
								ElseIf Hist(CurDestRoot).Differ And FileDifferences.eOlder Then
									CopySrcToDest = CopySrcToDest Or ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifSrcNewer, RuleDef.BothExist.SrcNewer, iSrc, CurDestRoot)
								ElseIf (Hist(CurDestRoot).Differ And FileDifferences.eSize) Then
									If ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifSizeDiff, RuleDef.BothExist.SizeDiff, iSrc, CurDestRoot) Then
										CopySrcToDest = True
									Else
										' A declined size rule copies nothing for this root; the
										' remaining checks and later roots are still processed.
										CopySrcToDest = False
									End If
								Else          'Files not different in size
									CopySrcToDest = CopySrcToDest Or ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifSrcSame, RuleDef.BothExist.SrcSame, iSrc, CurDestRoot)
								End If
								' Attribute, case and date stamps are tried in that order. Once
								' one returns True, the Not CopySrcToDest guards skip the rest.
								If Not (CopySrcToDest) AndAlso (Hist(CurDestRoot).Differ And FileDifferences.eAttr) Then
									CopySrcToDest = ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifStamp, RuleDef.BothExist.AttrDiff, iSrc, CurDestRoot)
								End If
								If Not (CopySrcToDest) AndAlso (Hist(CurDestRoot).Differ And FileDifferences.eCase) Then
									CopySrcToDest = ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifStamp, RuleDef.BothExist.CaseDiff, iSrc, CurDestRoot)
								End If

								If Not (CopySrcToDest) AndAlso (Hist(CurDestRoot).Differ And FileDifferences.eDate) Then
									CopySrcToDest = ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifStamp, RuleDef.BothExist.DatesDiff, iSrc, CurDestRoot)
								End If

								Dim fCheckAttrs As Boolean
								' Security is only compared when nothing is chosen yet and
								' CanCopySecurity allows it. Archive roots always compare;
								' otherwise folders need rule bit &H1000 and files need bit
								' &H2000.
								If Not (CopySrcToDest) AndAlso (CanCopySecurity(iSrc, CurDestRoot, False, False)) Then
									If CurJobItem.Roots.Item(iSrc).IsArchiveRoot OrElse CurJobItem.Roots.Item(CurDestRoot).IsArchiveRoot Then
										fCheckAttrs = True
									ElseIf (Hist(CurDestRoot).Attr And MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) Then
										fCheckAttrs = CBool(CurJobItem.Rules(ActnRuleNum).Flags And &H1000)
									Else
										fCheckAttrs = CBool(CurJobItem.Rules(ActnRuleNum).Flags And &H2000)
									End If
									' A security difference is recorded in Differ and decided by
									' the AttrDiff rule, the same rule used for attribute stamps.
									If (fCheckAttrs) AndAlso Not CompareSecurity(CurDestRoot, TriggerRequest) Then
										Hist(CurDestRoot).Differ = Hist(CurDestRoot).Differ Or FileDifferences.eSecurity
										CopySrcToDest = ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifStamp, RuleDef.BothExist.AttrDiff, iSrc, CurDestRoot)
									End If
								End If

								'Copy the Share over if different.
								If Not (CopySrcToDest) AndAlso (DirFound) AndAlso
										((CurJobItem.Rules(ActnRuleNum).Method = RuleMethods.eMigrateCopy) OrElse
										 (CurJobItem.Rules(ActnRuleNum).Method = RuleMethods.eMigrateMove)) AndAlso
										 (Not MigratePro.CompareShare(CurJobItem.Roots.Item(iSrc).Server, CurJobItem.Roots.Item(iSrc).ComService(),
														  CurJobItem.Roots.Item(CurDestRoot).Server, CurJobItem.Roots.Item(CurDestRoot).ComService,
														  CurJobItem.Roots.Item(iSrc).PathFromRoot(True, True, False, False, 0, 0), CurJobItem.Roots.Item(CurDestRoot).PathFromRoot(True, True, False, False, 0, 0),
														  CurJobItem.Rules(ActnRuleNum))) Then

									Hist(CurDestRoot).Differ = Hist(CurDestRoot).Differ Or FileDifferences.eShare
									CopySrcToDest = ProcessRuleDoIf(RuleDefinition.DoIfTypes.ifStamp, RuleDef.BothExist.AttrDiff, iSrc, CurDestRoot)
								End If

								'---------------------------------------------------------------------------
								'Enforce Rules for Rule Set = *NoDstExists
								'---------------------------------------------------------------------------
							ElseIf (Hist(iSrc).AlterDate > 0) AndAlso (RuleDef.DoIfNoDst) Then
								If (RuleDef.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest) Then
									CopySrcToDest = True
									Hist(CurDestRoot).FileAction = SyncActions.eCopyToDestNl
									Hist(iSrc).FileAction = SyncActions.eNoOp

								ElseIf (RuleDef.NoDst.DelFrom = RuleDefinition.DoToTypes.eSrc) Then
									If (Not CurJobItem.Roots.Item(iSrc).IsArchiveRoot) Then Hist(iSrc).FileAction = SyncActions.eDeleteDest

								ElseIf (RuleDef.NoDst.MoveTo = RuleDefinition.DoToTypes.eDest) Then
									CopySrcToDest = True
									Hist(CurDestRoot).FileAction = SyncActions.eCopyToDestNl
									If CurJobItem.Roots.Item(iSrc).IsArchiveRoot Then
										Hist(iSrc).FileAction = SyncActions.eNoOp
									Else
										Hist(iSrc).FileAction = SyncActions.eRemoveFromSrc
									End If
								End If

								'---------------------------------------------------------------------------
								'Enforce Rules for Rule Set = *NoSrcExists
								'---------------------------------------------------------------------------
							ElseIf (Hist(CurDestRoot).AlterDate > 0) AndAlso (RuleDef.DoIfNoSrc) Then
								' Destination present, source absent. An archive destination with
								' a selected version restores that version, as a folder or a file
								' depending on the Directory attribute.
								If (CurJobItem.Roots.Item(CurDestRoot).IsArchiveRoot) AndAlso
								   (CurJobItem.Roots.Item(CurDestRoot).ArchiveSelVersionNum <> 0) Then
									If (Hist(CurDestRoot).Attr And MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) Then
										Hist(CurDestRoot).FileAction = SyncActions.eRestoreDir
									Else
										Hist(CurDestRoot).FileAction = SyncActions.eRestoreFile
									End If
									Hist(CurDestRoot).ArchiveSelVer = CurJobItem.Roots.Item(CurDestRoot).ArchiveSelVersionNum
									CopySrcToDest = False

								ElseIf (RuleDef.NoSrc.CopyTo = RuleDefinition.DoToTypes.eSrc) Then
									CopySrcToDest = True
									Hist(CurDestRoot).FileAction = SyncActions.eCopyToDestNl
								ElseIf (CBool(RuleDef.NoSrc.DelFrom = RuleDefinition.DoToTypes.eDest) AndAlso Len(NewFileName) = 0) Then
									Hist(CurDestRoot).FileAction = SyncActions.eDeleteDest
								ElseIf (RuleDef.NoSrc.MoveTo = RuleDefinition.DoToTypes.eSrc) Then
									CopySrcToDest = True
									Hist(iSrc).FileAction = SyncActions.eCopyToDestNl
									Hist(CurDestRoot).FileAction = SyncActions.eRemoveFromSrc
								End If
							End If
						End If
					End If

CopyFile_RulesDone:
					' tDirSrc is declared at method scope and never reset. Once one root's source
					' action is eRemoveFromSrc, later roots in this call are also filtered as
					' moves.
					If (iSrc <> 0) AndAlso (Hist(iSrc).FileAction = SyncActions.eRemoveFromSrc) Then tDirSrc = True
					If (Hist(CurDestRoot).FileAction = SyncActions.eCopyToDestNl) OrElse
					   (Hist(CurDestRoot).FileAction = SyncActions.eCopyToDestGt) OrElse
					   (Hist(CurDestRoot).FileAction = SyncActions.eDeleteDest) OrElse tDirSrc Then
						' A nonzero DefFilterFileSize turns on size filtering. A positive value is
						' a minimum: with 500, a 499-byte file is skipped. A negative value is a
						' maximum: with -1000, a file of 1000 bytes or more is skipped and 999
						' passes. Copies and moves test the source size; deletes test the
						' destination size.
						If (JobSet.DefFilterFileSize) Then
							If (Hist(CurDestRoot).FileAction = SyncActions.eCopyToDestNl) OrElse
							   (Hist(CurDestRoot).FileAction = SyncActions.eCopyToDestGt) OrElse tDirSrc Then
								If (JobSet.DefFilterFileSize > 0) Then
									If (Hist(iSrc).FileSize < JobSet.DefFilterFileSize) Then
										Hist(CurDestRoot).FileAction = SyncActions.eSkip
										Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eFiltered
										ActnFileSizeFiltered = True
										' When a move is filtered out, the removal from the source
										' is cancelled as well, so the object is not lost.
										If (tDirSrc) Then Hist(iSrc).FileAction = SyncActions.eSkip
									End If
								Else
									If (Hist(iSrc).FileSize >= JobSet.DefFilterFileSize * -1) Then
										Hist(CurDestRoot).FileAction = SyncActions.eSkip
										Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eFiltered
										ActnFileSizeFiltered = True
										If (tDirSrc) Then Hist(iSrc).FileAction = SyncActions.eSkip
									End If
								End If
							Else
								If (JobSet.DefFilterFileSize > 0) Then
									If (Hist(CurDestRoot).FileSize < JobSet.DefFilterFileSize) Then
										'With History -  Absent (eSkip) If eDeleteDest we should have history to clean.
										Hist(CurDestRoot).FileAction = SyncActions.eSkip
										Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eFiltered
										ActnFileSizeFiltered = True
									End If
								Else
									If (Hist(CurDestRoot).FileSize >= JobSet.DefFilterFileSize * -1) Then
										Hist(CurDestRoot).FileAction = SyncActions.eSkip
										Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eFiltered
										ActnFileSizeFiltered = True
									End If
								End If
							End If
						End If
					End If

					' On archive roots, copies and stamps of folders become eDirMoveToSrc under
					' the source's name. Deletes become a restore, or a skip if the object is
					' absent. For folders this only happens when a version is selected; otherwise
					' they keep eDeleteDest.
					If CurJobItem.Roots.Item(CurDestRoot).IsArchiveRoot Then
						If (Hist(CurDestRoot).Attr And MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) Then
							Select Case Hist(CurDestRoot).FileAction
								Case SyncActions.eCopyToDestNl, SyncActions.eCopyToDestGt, SyncActions.eChgAttributes
									Hist(CurDestRoot).FileName = Hist(iSrc).FileName
									Hist(CurDestRoot).FileAction = SyncActions.eDirMoveToSrc
								Case SyncActions.eDeleteDest
									If (CurJobItem.Roots.Item(CurDestRoot).ArchiveSelVersionNum) Then
										If (Hist(CurDestRoot).AlterDate = 0) Then
											Hist(CurDestRoot).FileAction = SyncActions.eSkip
										Else
											Hist(CurDestRoot).FileAction = SyncActions.eRestoreDir
										End If
									End If
							End Select

						Else
							Select Case Hist(CurDestRoot).FileAction
								Case SyncActions.eCopyToDestGt
									' UpdateFromSource keeps eCopyToDestGt here, so the counting
									' step below turns it into eChgFileName.
									If ActnMethod = RuleMethods.eUpdateFromSource Then GoTo CopyFile_ArchRootsDone
									'This protects files, from the source Archive Root.
									'Because If we are deleting and adding the archive object, because of a restore on the source,
									'we will clean more archive files than we should.
									Hist(CurDestRoot).FileAction = SyncActions.eCopyToDestNl

								Case SyncActions.eChgAttributes
									' An attribute stamp on an archive file is recorded as a new
									' archive entry of type eFromArchive.
									Hist(CurDestRoot).FileAction = SyncActions.eArchive
									Hist(CurDestRoot).ArchiveType = ArchInternalTypes.eFromArchive

								Case SyncActions.eDeleteDest 'This will ensure that the record is properly updated
									If Hist(CurDestRoot).AlterDate = 0 Then
										Hist(CurDestRoot).FileAction = SyncActions.eSkip
									Else
										Hist(CurDestRoot).FileAction = SyncActions.eRestoreFile
									End If
							End Select
						End If
					End If

CopyFile_ArchRootsDone:
					' NumContentDests counts only destinations that receive content or a stamp.
					' Deletes join Destinations but not NumContentDests, so a file whose only work
					' is deletes reaches the NumContentDests = 0 branch below.
					Select Case Hist(CurDestRoot).FileAction
						Case SyncActions.eSkip, SyncActions.eNoOp, SyncActions.eRemoveFromSrc, SyncActions.eIgnore, SyncActions.eInvalidSrc
							'Files that are Moved to Destination or removed from source are not counted.
						Case SyncActions.eNone
							' A bare eNone on a non-source root becomes skip. An eNone left on the
							' source root is settled after the loop.
							If CurDestRoot <> iSrc Then Hist(CurDestRoot).FileAction = SyncActions.eSkip

							'---------------------------------------------------------------------------
							'Mark this file to be copied to Destination
							'---------------------------------------------------------------------------
						Case SyncActions.eCopyToDestNl
							' The return value is not used here; the same call is made before
							' overwrites and stamps.
							CanCopySecurity(iSrc, CurDestRoot, False, False)
							' Rule bit &H200 suppresses new copies to non-archive roots and flags
							' them eSupNoBackup. Under UpdateFromSource, new copies are always
							' refused and logged.
							If (CurJobItem.Rules(ActnRuleNum).Flags And &H200) AndAlso
							   (Not CurJobItem.Roots.Item(CurDestRoot).IsArchiveRoot) Then
								Hist(CurDestRoot).FileAction = SyncActions.eSkip
								Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eSupNoBackup
							Else
								If (ActnMethod = RuleMethods.eUpdateFromSource) Then
									Hist(CurDestRoot).FileAction = SyncActions.eSkip
									Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eSupNoBackup
									cSyncCommon.LogEvent(EventSeverity.eError, EventCategory.Rules, MELRADEX_Msg(2342), #1/1/1900#,
											CurJobItem.Roots.Item(CurDestRoot).PathFromRoot(True, True, False, False, 0, 0), False,
											CurJobItem.Roots.Item(CurDestRoot).ComServiceName, False, 0L, 0.0, CurJobItem.Id, False, True, -1,
											CurJobItem.Roots.Item(CurDestRoot).PathNum, CurJobItem.CurrentNodeItem(True, True),
											"[" & CurJobItem.Roots.Item(CurDestRoot).ComServiceName & "]" & CurJobItem.Roots.Item(CurDestRoot).PathFromRoot(True, True, False, False, 0, 0), 0)
								Else
									' Destinations is filled from index 1 in loop order, and
									' NumDestinations is its length.
									NumContentDests = NumContentDests + 1
									NumDestinations = NumDestinations + 1
									Destinations(NumDestinations) = CurDestRoot
									If DifferMask And FileDifferences.eMultChanges Then
										If Not CurJobItem.Roots.Item(CurDestRoot).IsArchiveRoot Then Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eMergeFiles
									End If
								End If
							End If
							'---------------------------------------------------------------------------
							'Overwrite the destination file with the source file
							'----------------------------------------------------------------------------
						Case SyncActions.eCopyToDestGt
							' Under UpdateFromSource an overwrite becomes a file-name change, but
							' it still counts as a content destination.
							If ActnMethod = RuleMethods.eUpdateFromSource Then
								Hist(CurDestRoot).FileAction = SyncActions.eChgFileName
							Else
								CanCopySecurity(iSrc, CurDestRoot, False, False)
							End If

							NumContentDests = NumContentDests + 1
							NumDestinations = NumDestinations + 1
							Destinations(NumDestinations) = CurDestRoot
							If DifferMask And FileDifferences.eMultChanges Then
								Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eMergeFiles
							End If

						Case SyncActions.eDeleteDest
							' Deletes are refused and logged under UpdateFromSource, matching how
							' new copies are treated above.
							If ActnMethod = RuleMethods.eUpdateFromSource Then
								Hist(CurDestRoot).FileAction = SyncActions.eSkip
								Hist(CurDestRoot).Flags = Hist(CurDestRoot).Flags Or ActionPath.FileHistoryFlags.eSupNoBackup
								cSyncCommon.LogEvent(EventSeverity.eError, EventCategory.Rules, MELRADEX_Msg(2362), #1/1/1900#,
										CurJobItem.Roots.Item(CurDestRoot).PathFromRoot(True, True, False, False, 0, 0), False,
										CurJobItem.Roots.Item(CurDestRoot).ComServiceName, False, 0L, 0.0, CurJobItem.Id, False, True, -1,
										CurJobItem.Roots.Item(CurDestRoot).PathNum, CurJobItem.CurrentNodeItem(True, True),
										"[" & CurJobItem.Roots.Item(CurDestRoot).ComService.DisplayName(False) & "]" & CurJobItem.Roots.Item(CurDestRoot).PathFromRoot(True, True, False, False, 0, 0), 0)
							Else
								NumDestinations = NumDestinations + 1
								Destinations(NumDestinations) = CurDestRoot
							End If

						Case SyncActions.eChgAttributes, SyncActions.eRestoreFile, SyncActions.eArchive, SyncActions.eRestoreDir, SyncActions.eDirMoveToSrc
							If ActnMethod = RuleMethods.eUpdateFromSource Then
								Hist(CurDestRoot).FileAction = SyncActions.eChgFileName
							Else
								CanCopySecurity(iSrc, CurDestRoot, False, False)
							End If
							NumContentDests = NumContentDests + 1
							NumDestinations = NumDestinations + 1
							Destinations(NumDestinations) = CurDestRoot
					End Select
				End If
			Next

			' The source root is settled from what the destinations received. The rules below
			' apply only when a source was chosen.
			If iSrc Then
				If NumContentDests = 0 Then
					' With no content destinations, a pending removal from the source becomes a
					' delete of the source. This happens only when all job paths are valid and no
					' older, newer or size difference exists. Any other source action except
					' delete or resume becomes skip.
					If (Hist(iSrc).FileAction = SyncActions.eRemoveFromSrc) AndAlso
					   (CurJobItem.NumValidPaths = CurJobItem.Roots.Count) AndAlso
					   (DifferMask And (FileDifferences.eOlder Or FileDifferences.eNewer Or FileDifferences.eSize)) = 0 Then
						Hist(iSrc).FileAction = SyncActions.eDeleteDest
					ElseIf (Hist(iSrc).FileAction <> SyncActions.eDeleteDest) AndAlso (Hist(iSrc).FileAction <> SyncActions.eResume) Then
						Hist(iSrc).FileAction = SyncActions.eSkip
					End If

					' iSrc is module-level, so clearing it tells later stages there is no source.
					' A size-filtered item keeps its source.
					If Not ActnFileSizeFiltered Then iSrc = 0
				Else
					' With at least one content destination, an idle source is set to NoOp rather
					' than left as none or skip.
					If (Hist(iSrc).FileAction = SyncActions.eNone) OrElse (Hist(iSrc).FileAction = SyncActions.eSkip) Then Hist(iSrc).FileAction = SyncActions.eNoOp		'No Operators should be done
				End If

				If iSrc Then
					' ActnFileName is refreshed from the source's history, which may carry a name
					' differing from the trigger's.
					ActnFileName = Hist(iSrc).FileName
					If (FoundRenameSrcFormArchive) Then
						' A fallback source overrides everything computed above: every root
						' resumes with eNoRuleSource.
						SetFileActionAll(SyncActions.eResume, ActionPath.FileHistoryFlags.eNoRuleSource, True)
					ElseIf (SrcFound) Then
						' This pass covers every root in the job, not just the rule's
						' destinations. Roots with pending work get the eSkipPriorityUp flag.
						For CurDestRootId = 1 To CurJobItem.Roots.Count()
							With Hist(CurDestRootId)
								If (.FileAction = SyncActions.eSkip) OrElse (.FileAction = SyncActions.eSkipPriorityUp) OrElse (.FileAction = SyncActions.eNoOp) Then Continue For
								.Flags = .Flags Or ActionPath.FileHistoryFlags.eSkipPriorityUp
							End With
						Next
					End If
				End If
			End If
		Catch ex As Exception
			MELRADEX_AssertErrAttach(ex, "", "")
			' The error is annotated first and then rethrown, so the caller still sees the failure
			' after the Finally block runs.
			Throw
		Finally
			' Finally also runs after every Exit Try, so folder items always end with their action
			' in DirAction. Actions ordered at or after eResume, except eChgFileName, stay in
			' FileAction and leave DirAction skipped. All others move to DirAction and FileAction
			' is reset to eNone.
			If (DirFound) Then
				For CurDestRoot = 1 To CurJobItem.Roots.Count
					If Hist(CurDestRoot).FileAction >= SyncActions.eResume AndAlso
					   Hist(CurDestRoot).FileAction <> SyncActions.eChgFileName Then
						Hist(CurDestRoot).DirAction = SyncActions.eSkip
					Else
						Hist(CurDestRoot).DirAction = Hist(CurDestRoot).FileAction
						Hist(CurDestRoot).FileAction = SyncActions.eNone
					End If
				Next
			End If
		End Try
	End Sub

End Module
