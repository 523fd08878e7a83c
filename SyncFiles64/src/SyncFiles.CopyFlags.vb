' Builds the open flags, path flags and extended open parameters that a copy, archive or delete
' request carries for its source path and for one other path, then separately folds each root's
' action into the parent directory node. SetCopyRequestFlags takes the source from
' Request.ActionPaths(Request.SourcePathIdx), sets up that source, then the path passed in, then
' returns to the source once the other path's security flags are known. It reads shared module
' state throughout: CurJobItem (roots, volumes, rules, job flags), Hist indexed by root,
' ActnRuleNum, cRuleSet, DeltaOption and MinFileSizeForDelta. ShouldReadSecurityStreams is called
' only at the end of that pass, because it scans the per-path flags set earlier in it.
' SetParentAction runs on its own and reconciles Hist actions with the parent node's cache
' entries.
Option Strict Off
Option Explicit On

Imports SyncUtilLib
Imports SyncQMgrLib
Imports SyncDBLib
Imports SyncObjSecurityLib
Imports SyncWorkFilters
Imports ValriRiaLib
Imports DorleTra.MELRADEXCommon
Imports SyncCommonLib.SyncCommon
Imports FileHistory
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MFTEnums
Imports MELRADEXEnumLib.WinAPIs
Imports MELRADEXWorkFilters
Imports FenraLia
Imports FenraLia.SQLEnums
Imports ZendaTec
Imports ZendaTec.FileTaskRequest
Imports ZendaTec.ActionPath
Imports ZendaTec.MELRADEXFileRequest
Imports ZendaTec.MELRADEXFileRequest2
Imports ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags
Imports ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2
Imports ZendaTec.MELRADEXFileIOEnums
Imports ZendaTec.FileInfoClasses
Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra

Partial Module SyncFiles

    ''' <summary>
    ''' Fills in the flags for one request. The source path's OpenFlags are set in the first With
    ''' block, and later blocks test them (force encryption, backup semantics, GetActualSize), so
    ''' the order of the blocks matters. iRoot picks the root used for encryption log messages and
    ''' for the creation-time rules near the end, and it need not equal ActionPath.RootIndex.
    ''' </summary>
    Friend Sub SetCopyRequestFlags(ByVal Request As FileTaskRequest, ByVal ActionPath As ActionPath, ByVal iRoot As Integer)
        Try
            ' Every step below works on this same ActionPath object, so its flags carry over into
            ' the later blocks and into ShouldReadSecurityStreams.
            Dim SrcActionPath As ActionPath = Request.ActionPaths(Request.SourcePathIdx)
            With SrcActionPath
                ' A restore rule makes the source open the archive version selected in that root's
                ' history entry, instead of the current file.
                If CurJobItem.HasRestoreRule Then
                    .ArchiveVersion = Hist(.RootIndex).ArchiveSelVer
                    .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_By_Archive_Version
                End If
                ' Under Option Strict Off a nonzero ArchiveVersion counts as True, so any version
                ' set by the restore rule or set beforehand marks the source as an archive-version
                ' source.
                If .ArchiveVersion Then
                    .Flags = .Flags Or ActionPathFlags.ActionPathSrcArchiveVersion
                End If
                'START: Force Encryption internal setup
                If (Hist(.RootIndex).Attr And FileAttributes.Encrypted) Then
                    ' An encrypted source gets Force_Encryption only when its volume reports
                    ' encryption and its agent server reports IsWin2K. Otherwise the flag stays
                    ' off and an error event naming the root path is logged, and the copy setup
                    ' continues.
                    If CurJobItem.Roots(.RootIndex).Volume.Encryption AndAlso CurJobItem.Roots(.RootIndex).AgentServer.IsWin2K Then
                        .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Force_Encryption
                    Else
                        ' Pending error state is cleared first so that the logged event is not
                        ' mixed with an earlier error.
                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent(EventSeverity.esrError, EventCategory.SyncProcessing, _
                            MELRADEX_Msg(MELRADEXMsgs.MELRADEX_Msg_Unable_To_Process) & MELRADEX_Msg(MELRADEXMsgs.MELRADEX_Msg_Path) & _
                                MELRADEX_Msg(MELRADEXMsgs.MELRADEX_Msg_Win2K_Required_For_Encryption), _
                                #1/1/1900#, CurJobItem.Roots(.RootIndex).PathFromRoot(True, True, False, True, 0, ArchInternalTypes.ArchInternalNone), _
                                False, CurJobItem.Roots(.RootIndex).ComServiceName, False, 0L, 0.0, CurJobItem.Id, False, True, -1, _
                                CurJobItem.Roots(.RootIndex).PathNum, CurJobItem.CurrentNodeItem(True, True), _
                                "[" & CurJobItem.Roots(.RootIndex).ComService.DisplayName(False) & "]" & CurJobItem.Roots(.RootIndex).PathFromRoot(True, True, False, True, 0, ArchInternalTypes.ArchInternalNone), _
                                AlertFilter_FilterTypes.AlertFilterErrors)
                    End If
                End If
                'END: Force Encryption internal setup
                If (Hist(SrcActionPath.RootIndex).Attr And FileAttributes.Encrypted) = 0 AndAlso Not .IsFTP AndAlso (cRuleSet(ActnRuleNum).Flags2 And RuleFlags2BackupRead) = 0 AndAlso _
                    CurJobItem.Roots(SrcActionPath.RootIndex).Volume.AllowBackupRead Then
                    ' Turn on FILE_FLAG_BACKUP_SEMANTICS for source regardless of whether or not the source file is readonly!
                    .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_BackupSemantics
                End If
            End With

            ' Extended open parameters for the source. These hold exclusivity, locking and the
            ' timestamps to apply.
            With SrcActionPath.SuperOpenParams
                ' This test on ArchiveFileVersions has an empty body, so it changes nothing.
                If (CurJobItem.Flags And JobFlags.ArchiveFileVersions) Then
                End If
                'For Delete processing later. Always allow for sufficient time to delete a file.
                If (CurJobItem.Rules(ActnRuleNum).Flags And RuleFlagAlwaysExclusive) AndAlso (SrcActionPath.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_Force_Encryption) = 0 Then
                    ' for syncobjtype.syncobjtype.syncobjtype users the delete may be before a sync and requires more time to delete files.
                    If SyncObjType = SyncObjectTypes.SyncObjTypeUsers AndAlso Request.OpenRetryDelay < 30 Then Request.OpenRetryDelay = 30
                    ' Exclusive handling applies only when the rule demands it and the source is
                    ' not being force-encrypted. ForceExclusiveOpen builds on CloseStopSharing,
                    ' and CloseDelAfterOpen is checked only inside ForceExclusiveOpen. That last
                    ' flag goes onto the source's OpenFlags, not onto these parameters.
                    .Flags = .Flags Or MELRADEX_File_Request_CloseStopSharingAfterOpen
                    If CurJobItem.Rules(ActnRuleNum).Flags And RuleFlagForceExclusiveOpen Then
                        .Flags = .Flags Or MELRADEX_File_Request_CloseStopForceExclusiveAfterOpen
                        If CurJobItem.Rules(ActnRuleNum).Flags And RuleFlagCloseDelAfterOpen Then SrcActionPath.OpenFlags = SrcActionPath.OpenFlags Or MELRADEX_File_Request_CloseDelAfterOpen
                    End If
                End If
                ' Locking during the copy is controlled by the rule alone and does not depend on
                ' the exclusive settings above.
                If (CurJobItem.Rules(ActnRuleNum).Flags And RuleFlagLockFileDuringCopy) Then
                    .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Lock_File_During_Copy
                End If
                ' The creation time is always taken from the source history. When the root keeps
                ' creation dates, the access and write times are also copied and
                ' Set_All_TimeStamps makes all three apply.
                .NewCreationTime = Hist(SrcActionPath.RootIndex).CreateDate
                If CurJobItem.Roots(SrcActionPath.RootIndex).DateCreated Then
                    .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Set_All_TimeStamps
                    .NewLastAccessTime = Hist(SrcActionPath.RootIndex).AccessDate
                    .NewLastWriteTime = Hist(SrcActionPath.RootIndex).AlterDate
                    .NewCreationTime = Hist(SrcActionPath.RootIndex).CreateDate
                End If
            End With

            ' This block works on the path passed in. It may be the source itself, as the
            ' IsSourcePath test shows, so flags set here can add to the ones set on the source
            ' above.
            With ActionPath
                ' For an archive root, the selected archive version becomes this path's version. A
                ' non-source path also records the root's current archive version number as
                ' ArchiveVersionPrior.
                If CurJobItem.Roots(ActionPath.RootIndex).IsArchiveRoot Then
                    .ArchiveVersion = Hist(.RootIndex).ArchiveSelVer
                    If Not .IsSourcePath Then
                        .ArchiveVersionPrior = CurJobItem.Roots(.RootIndex).ArchiveFileVersionNum
                    End If
                    .Flags = .Flags Or ActionPathFlags.ActionPathSrcArchiveVersion
                    ' A nonzero rule number takes the date-keeping branch. KeepModifyDate is
                    ' tested before KeepCreateDate, so when both are set only
                    ' FILE_WRITE_ATTRIBUTES is added. With rule number zero, the path is simply
                    ' opened by archive version.
                    If ActnRuleNum Then 'Archive
                        If cRuleSet(ActnRuleNum).Flags And RuleFlagKeepAccessDate Then
                            .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_By_Archive_Version
                            If (cRuleSet(ActnRuleNum).Flags And RuleFlagKeepModifyDate) Then
                                .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_FILE_WRITE_ATTRIBUTES
                            ElseIf cRuleSet(ActnRuleNum).Flags And RuleFlagKeepCreateDate Then
                                .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Preserve_Create_Time
                            End If
                        End If
                    Else
                        .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_By_Archive_Version
                    End If
                End If
                ' Force encryption is copied from the source onto this path only when this path's
                ' own volume and server support it. Otherwise it is removed from this path and the
                ' error is logged against root iRoot rather than this path's root.
                If (SrcActionPath.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_Force_Encryption) Then
                    If CurJobItem.Roots(.RootIndex).Volume.Encryption AndAlso CurJobItem.Roots(.RootIndex).AgentServer.IsWin2K Then
                        .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Force_Encryption
                    Else
                        .OpenFlags = .OpenFlags And Not MELRADEX_File_Request_Flags.MELRADEX_File_Request_Force_Encryption
                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent(EventSeverity.esrError, EventCategory.SyncProcessing, _
                            MELRADEX_Msg(MELRADEXMsgs.MELRADEX_Msg_Unable_To_Create) & MELRADEX_Msg(MELRADEXMsgs.MELRADEX_Msg_Path) & _
                                MELRADEX_Msg(MELRADEXMsgs.MELRADEX_Msg_Win2K_Required_For_Encryption), _
                                #1/1/1900#, CurJobItem.Roots(iRoot).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.ArchInternalNone), _
                                False, CurJobItem.Roots(iRoot).ComServiceName, False, 0L, 0.0, CurJobItem.Id, False, True, -1, _
                                CurJobItem.Roots(iRoot).PathNum, CurJobItem.CurrentNodeItem(True, True), _
                                "[" & CurJobItem.Roots(iRoot).ComService.DisplayName(False) & "]" & CurJobItem.Roots(iRoot).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.ArchInternalNone), _
                                AlertFilter_FilterTypes.AlertFilterErrors)
                    End If
                End If

                ' Delta handling is considered only for unencrypted, non-delete, non-FTP transfers
                ' with DeltaOption not "N". Rule flags are checked in order: DisableDelta clears
                ' both delta flags, ForceDeltaProcessing sets both, and otherwise size and server
                ' tests decide whether Process_Deltas is set on its own.
                If (.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_Force_Encryption) = 0 AndAlso Request.FileAction <> FileTaskRequest.ActionRequests.rqDelete AndAlso Not .IsFTP AndAlso Not SrcActionPath.IsFTP AndAlso DeltaOption <> "N" Then
                    ' now see if we need to send a signature for the source file if it is on the same server.
                    If (CurJobItem.Rules(ActnRuleNum).Flags And RuleFlagsDisableDelta) <> 0 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Delta processing has been forced off by rule. RootPath=[{0}]{1}", .ComServerName, .RootPath), True, True)
                        End If
                        .OpenFlags = .OpenFlags And Not (MELRADEX_File_Request_Flags.MELRADEX_File_Request_Process_Deltas Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Skip_Meta_Data)
                    ElseIf (CurJobItem.Rules(ActnRuleNum).Flags And RuleFlagsForceDeltaProcessing) <> 0 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Delta processing has been forced on for all files by rule. RootPath=[{0}]{1}", .ComServerName, .RootPath), True, True)
                        End If
                        .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Process_Deltas Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Skip_Meta_Data
                    ' Both files must be at least MinFileSizeForDelta. A DeleteFileSize of zero or
                    ' less means no upper limit. For example, with DeleteFileSize at 1000, a
                    ' target of 1500 gets no deltas, while one of 800 can.
                    ElseIf .SuperOpenParams.CurFileSize >= MinFileSizeForDelta AndAlso SrcActionPath.SuperOpenParams.CurFileSize >= MinFileSizeForDelta Then
                        If ((.SuperOpenParams.CurFileSize < CurJobItem.Rules(ActnRuleNum).DeleteFileSize) OrElse (CurJobItem.Rules(ActnRuleNum).DeleteFileSize <= 0)) Then
                            ' Deltas across servers need either the job's AllowDeltaAcrossServers
                            ' flag, or this root's server name matching its service server name
                            ' with this path's service server differing from the source's. Names
                            ' are compared in upper case.
                            If ((CurJobItem.Flags And JobFlags.AllowDeltaAcrossServers) <> 0) OrElse (CurJobItem.Roots(.RootIndex).Server.ServerName.ToUpperInvariant = CurJobItem.Roots(.RootIndex).ComService.ComServerNameUpper AndAlso .ComServerNameUpper <> SrcActionPath.ComServerNameUpper) Then
                                ' Only the first attempt asks for deltas. A retry
                                ' (FileRetriesAttempted above zero) leaves Process_Deltas off.
                                If Request.FileRetriesAttempted = 0 Then
                                    .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Process_Deltas
                                End If
                            End If
                        End If
                    End If
                    ' This runs after every branch above, including the forced-on one. So when
                    ' source and target share a service server name, delta flags are always
                    ' removed again.
                    If (.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_Process_Deltas) AndAlso .ComServerNameUpper = SrcActionPath.ComServerNameUpper Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Suppressing deltas for ineligible path for RootPath=[{0}]{1}", .ComServerName, .RootPath), True, True)
                        End If
                        ' we do not need to request meta-deltas for files on same computer because we can always use
                        ' local file operations.
                        .OpenFlags = .OpenFlags And Not (MELRADEX_File_Request_Flags.MELRADEX_File_Request_Process_Deltas Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Skip_Meta_Data)
                    End If
                End If
                ' AlwaysZeroLengthFile is added to every path this method handles. A sparse source
                ' also adds ExcludeSpecialFiles.
                .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_AlwaysZeroLengthFile
                If SrcActionPath.SuperOpenParams.CurAttributes And FileAttributes.SparseFile Then
                    .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_ExcludeSpecialFiles
                End If

                ' The file system names are matched exactly as "NTFS" or "ReFS". Other volumes get
                ' none of the sparse or attribute flags below.
                If SrcActionPath.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_GetActualSize Then ' only set thing if we read with the getactualsize flag.
                    If CurJobItem.Roots(.RootIndex).Volume.FileSystemType = "NTFS" OrElse CurJobItem.Roots(.RootIndex).Volume.FileSystemType = "ReFS" Then
                        'IF (COMPRESSED, SPARSE) then Set SPI_File_Request_Write_SetSparseFile flag. If actual size = file size,. Call SetSparse(false) after open so it gets cleared.
                        If CurJobItem.Roots(.RootIndex).IsArchiveRoot Then
                            ' An archive-root target gets SetSparseFile except for rqArchiveSet.
                            ' For a non-archive target fed from an archive-root source, attributes
                            ' are copied from the source path instead.
                            If Request.FileAction <> FileTaskRequest.ActionRequests.rqArchiveSet Then 'Last Archive version of file is kept in the same state as last sync version.
                                .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Write_SetSparseFile
                            End If
                        ElseIf CurJobItem.Roots(SrcActionPath.RootIndex).IsArchiveRoot Then
                            ' this case prevents SPI from applying any file attributes that are not set on this archive root path
                            .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Write_CopyAttributesFromSrcPath
                            ' if we are not reading and writing the Owner, Permission and Auditing info, then we want to check for and make sure we ignore the acl from the original
                            ' source file when trying to figure out if we have to copy the acl or not. (for example drop/add volume).
                            ' however since the code checks the archive secinfo flags, that will not happen anyway if we are not copying that info.
                            If Not (((SrcActionPath.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_GetActualSize) <> 0) And CurJobItem.Roots(.RootIndex).Volume.PersistentACLs) Then
                                ' The GetActualSize term is always true inside this block, so the
                                ' test reduces to the volume lacking PersistentACLs. Only in that
                                ' case is the source ACL ignored.
                                .Flags = .Flags Or ActionPathFlags.ActionPathIgnoreSrcANDAcl
                            End If
                        End If
                    End If

                End If

                ' The history entry for this root decides whether security is written before the
                ' data, after it, or both. ShouldReadSecurityStreams later checks these two flags
                ' on other paths.
                If Hist(.RootIndex).WriteSecurity Then
                    .Flags = .Flags Or ActionPathFlags.ActionPathSyncWriteSecBefore
                End If
                If Hist(.RootIndex).WriteSecurityAfter Then
                    .Flags = .Flags Or ActionPathFlags.ActionPathSyncWriteSecAfter
                End If
                ' An archive-root target receiving deltas, other than an rqArchiveSet request, is
                ' always recreated rather than updated in place.
                If CurJobItem.Roots(.RootIndex).IsArchiveRoot AndAlso CBool(.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_Process_Deltas) AndAlso Request.FileAction <> FileTaskRequest.ActionRequests.rqArchiveSet Then
                    ' we always need to create a new file to deltas are necessary.
                    .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Force_ReCreate
                End If
                ' Both Streams branches need backup semantics on the source. A volume with streams
                ' gets OpenDestSecurityReadWrite. One without streams reads security only when the
                ' job replicates ACLs or the root is FTP.
                If CurJobItem.Roots(.RootIndex).Volume.Streams AndAlso (SrcActionPath.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_BackupSemantics) <> 0 Then
                    .OpenFlags = .OpenFlags Or MELRADEX_File_Request_OpenDestSecurityReadWrite ' open seperate stream reads.
                End If
                If CurJobItem.Roots(.RootIndex).Volume.Streams = False AndAlso (SrcActionPath.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_BackupSemantics) <> 0 Then ' make sure we read the ACL's for the root path.
                    If ((CurJobItem.Flags And JobFlags.ReplicateACLs) <> 0) OrElse CurJobItem.Roots(.RootIndex).IsFtp Then
                        .Flags = .Flags Or ActionPathFlags.ActionPathSyncReadSec
                    End If
                End If
                ' Delete requests add Eof_Zero_Last_Write_Time to this path.
                If Request.FileAction = FileTaskRequest.ActionRequests.rqDelete Then
                    .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_Eof_Zero_Last_Write_Time
                End If
                ' The rule's security options are checked in order and only the first match
                ' applies. IncludeACL sets Modify_DACL_Only and adds the compressed attribute to
                ' NewAttributes. ExcludeDACL keeps the source's compressed bit. IncludeAtts, or
                ' any rule method other than the two archive methods, clears PreserveDacl.
                ' Whatever is left keeps attributes and clears the compressed bit.
                If (CurJobItem.Rules(ActnRuleNum).Flags2 And SecurityIncludeACL) Then
                    .Flags = .Flags Or ActionPathFlags.ActionPathPreserveDacl
                    With .SuperOpenParams
                        .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Modify_DACL_Only
                        .NewAttributes = .NewAttributes Or FileAttributes.Compressed
                    End With
                ElseIf (CurJobItem.Rules(ActnRuleNum).Flags2 And SecurityExcludeDACL) Then
                    .Flags = .Flags Or ActionPathFlags.ActionPathPreserveDacl
                    With .SuperOpenParams
                        .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Preserve_DACL
                        .NewAttributes = (.NewAttributes And Not FileAttributes.Compressed) Or (SrcActionPath.SuperOpenParams.CurAttributes And FileAttributes.Compressed)
                    End With
                ElseIf (CurJobItem.Rules(ActnRuleNum).Flags2 And SecurityIncludeAtts) OrElse (CurJobItem.Rules(ActnRuleNum).Method <> RuleMethods.RuleMethodArchive AndAlso CurJobItem.Rules(ActnRuleNum).Method <> RuleMethods.RuleMethodArchiveAfterAge) Then
                    .Flags = .Flags And Not ActionPathFlags.ActionPathPreserveDacl
                    With .SuperOpenParams
                        .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Include_Atts
                    End With
                Else
                    .Flags = .Flags Or ActionPathFlags.ActionPathPreserveDacl
                    With .SuperOpenParams
                        .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Preserve_Atts
                        .NewAttributes = .NewAttributes And Not FileAttributes.Compressed
                    End With
                End If
                ' PreserveDacl survives only when the compressed bit would change. For example, an
                ' already compressed file under IncludeACL has the bit in both values, so the flag
                ' is removed again.
                If (.SuperOpenParams.CurAttributes And FileAttributes.Compressed) = (.SuperOpenParams.NewAttributes And FileAttributes.Compressed) Then
                    .Flags = .Flags And Not ActionPathFlags.ActionPathPreserveDacl
                End If
                With .SuperOpenParams
                    ' Owner, DACL and SACL are each requested when the rule's permission mask
                    ' selects them, or when either this path or the source is on an archive root.
                    If (CurJobItem.Rules(ActnRuleNum).PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner) <> 0 OrElse CurJobItem.Roots(ActionPath.RootIndex).IsArchiveRoot OrElse SrcActionPath IsNot Nothing AndAlso CurJobItem.Roots(SrcActionPath.RootIndex).IsArchiveRoot Then
                        .SecInfo = .SecInfo Or SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
                    End If
                    If (CurJobItem.Rules(ActnRuleNum).PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions) <> 0 OrElse CurJobItem.Roots(ActionPath.RootIndex).IsArchiveRoot OrElse SrcActionPath IsNot Nothing AndAlso CurJobItem.Roots(SrcActionPath.RootIndex).IsArchiveRoot Then
                        .SecInfo = .SecInfo Or SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
                    End If
                    If (CurJobItem.Rules(ActnRuleNum).PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing) <> 0 OrElse CurJobItem.Roots(ActionPath.RootIndex).IsArchiveRoot OrElse SrcActionPath IsNot Nothing AndAlso CurJobItem.Roots(SrcActionPath.RootIndex).IsArchiveRoot Then
                        .SecInfo = .SecInfo Or SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
                    End If
                    'END: Set SPI Security Flags.
                    ' Here we want to overwrite the existing file if it is found and not just zero the eof. do not want to take up extra room
                    ' for the file.
                    If .CurFileSize > CurJobItem.Rules(ActnRuleNum).DeleteFileSize AndAlso CurJobItem.Rules(ActnRuleNum).DeleteFileSize > 0 AndAlso CurJobItem.Rules(ActnRuleNum).Method <> RuleMethods.RuleMethodBackupDeleteArchive AndAlso CurJobItem.Rules(ActnRuleNum).Method <> RuleMethods.RuleMethodBackupDeleteArchiveAfterAge Then
                        ' For example, with DeleteFileSize 1000 and CurFileSize 1500,
                        ' Truncate_When_File_Too_Big is set. It is not set when DeleteFileSize is
                        ' zero or less, or when the rule method is one of the two
                        ' backup-delete-archive methods.
                        .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Truncate_When_File_Too_Big
                    End If
                    ' If we do not attempt to open the file with write timestamps set, then always force null write timestamps on close.
                    If Not CurJobItem.Roots(ActionPath.RootIndex).IsArchiveRoot AndAlso .CurLastWriteTime = 0 Then
                        .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Beyond_Set_Null_Last_Write_Time
                    End If
                    ' This tests the rule's Flags against a JobFlags member, and when the bit is
                    ' set the request gets ForceDelete.
                    If (CurJobItem.Rules(ActnRuleNum).Flags And JobFlags.ForceDeleteOfFiles) Then
                        .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_ForceDelete
                    End If
                    ' SetStdInfoAfter is skipped for force delete, force encryption, FTP targets,
                    ' the truncate case above, and primary file names ending in .MDB or .ACCDB in
                    ' any letter case.
                    If (.Flags And MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_ForceDelete) = 0 AndAlso CBool(ActionPath.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_Force_Encryption) = 0 AndAlso Not ActionPath.IsFTP AndAlso (.Flags And MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Truncate_When_File_Too_Big) = 0 AndAlso Right(Request.PrimaryFileName, 4).ToUpperInvariant <> ".MDB" AndAlso Right(Request.PrimaryFileName, 5).ToUpperInvariant <> ".ACCDB" Then
                        .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_SetStdInfoAfter
                    End If
                    ' Not binds tighter than And here, so the last term is nonzero when at least
                    ' one of owner, auditing or permissions is left out of the mask. The flag
                    ' therefore applies only to partial security copies between non-archive roots
                    ' with NTFS permissions included.
                    If CanCopySecurity(SrcActionPath.RootIndex, iRoot, True, False) AndAlso Not CurJobItem.Roots(SrcActionPath.RootIndex).IsArchiveRoot AndAlso Not CurJobItem.Roots(iRoot).IsArchiveRoot AndAlso (CurJobItem.Rules(ActnRuleNum).Flags And RuleFlagIncludeNTFSAccessPermissions) AndAlso ((Not CurJobItem.Rules(ActnRuleNum).PermissionMask And (RuleItem.PermissionMaskEnum.RuleCopyOwner Or RuleItem.PermissionMaskEnum.RuleCopyAuditing Or RuleItem.PermissionMaskEnum.RuleCopyPermissions))) Then
                        ' tell the work engine that we do not want noacl when get security fails.
                        .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Do_Not_Apply_NO_ACL_Flag_When_Get_Security_Fails
                    End If
                    ' When root iRoot keeps creation dates, the parent's created timestamp is set
                    ' as well.
                    If CurJobItem.Roots(iRoot).DateCreated Then
                        .Flags = .Flags Or MELRADEX_File_Request_Flags2.MELRADEX_File_Request_Flags2_Set_Parent_Created_TimeStamp
                    End If
                    ' For an archive root iRoot, a source created no earlier than the archive copy
                    ' uses the create date from Hist(Globals.iSrc). Otherwise the creation time is
                    ' moved just past the archive's own: a create date of 1000 becomes 3000, since
                    ' file-time units are 100 ns and 2000 of them is 0.2 ms.
                    If CurJobItem.Roots(iRoot).IsArchiveRoot Then
                        If Hist(SrcActionPath.RootIndex).CreateDate >= Hist(iRoot).CreateDate Then
                            .NewCreationTime = Hist(Globals.iSrc).CreateDate
                        Else
                            .NewCreationTime = Hist(iRoot).CreateDate + 2000L
                        End If
                    ElseIf CurJobItem.Roots(iRoot).DateCreated Then
                        .NewCreationTime = Hist(SrcActionPath.RootIndex).CreateDate
                    End If
                    ' A source read from an archive version other than the newest (the last index)
                    ' gets a creation time of zero. For a non-archive iRoot it stays zero. For an
                    ' archive iRoot, zero is replaced with the current time further down.
                    If CurJobItem.Roots(SrcActionPath.RootIndex).IsArchiveRoot AndAlso CurJobItem.Roots(SrcActionPath.RootIndex).ArchiveSelVerIdx <> (CurJobItem.CurrentNodeItem.NumArchiveVersions(SrcActionPath.RootIndex) - 1) Then
                        ' this fixes a bug for handling and old source archive file version for restore or sync archive. 
                        ' create time is first 
                        .NewCreationTime = 0 ' use the real one on disk for this one.
                    End If
                    If CurJobItem.Roots(iRoot).IsArchiveRoot Then
                        ' This looks at the archive version just before the selected one (selected
                        ' index minus one), which only exists when the selected index is above
                        ' zero.
                        If Hist(SrcActionPath.RootIndex).AlterDate > Hist(SrcActionPath.RootIndex).CreateDate AndAlso CurJobItem.Roots(iRoot).ArchiveSelVerIdx > 0 AndAlso CurJobItem.Roots(iRoot).ArchiveVersionInfo(CurJobItem.Roots(iRoot).ArchiveSelVerIdx - 1).CreateDate > CurJobItem.Roots(iRoot).ArchiveVersionInfo(CurJobItem.Roots(iRoot).ArchiveSelVerIdx - 1).AlterDate Then
                            ' don't want to screw things up for using the historical info.
                            .NewCreationTime = 0
                        End If
                        ' Zero is replaced by the current UTC time as a file time, the same unit
                        ' as the history dates.
                        If .NewCreationTime = 0 Then
                            .NewCreationTime = Date.UtcNow.ToFileTimeUtc
                        End If
                        'Only set the time to file time if it is older than what is already there.
                        Dim FileTime As Long = Hist(iRoot).AlterDate
                        If Hist(iRoot).CreateDate > FileTime Then FileTime = Hist(iRoot).CreateDate
                        ' Both values also take the target's create date as a floor, so the test
                        ' below passes whenever the source write time is no later than the
                        ' target's latest date. For example, a target altered at 5000 and created
                        ' at 6000 with a source altered at 4000 gives FileTime 6000 and
                        ' SrcFileTime 6000, so the current time is used. If that time is not after
                        ' 6000, it becomes 8000.
                        Dim SrcFileTime As Long = Hist(SrcActionPath.RootIndex).AlterDate
                        If Hist(iRoot).CreateDate > SrcFileTime Then SrcFileTime = Hist(iRoot).CreateDate
                        If SrcFileTime <= FileTime Then
                            .NewCreationTime = Date.UtcNow.ToFileTimeUtc
                            If .NewCreationTime <= FileTime Then
                                .NewCreationTime = FileTime + 2000L
                            End If
                        End If
                    End If
                End With
            End With
            ' Set BackupRead (in read) on source or target (if source is compressed)
            With SrcActionPath 'In FileIO. SetRequest(AddReadAction = true)
                ' This must run after the flags on this path have been set above, because
                ' ShouldReadSecurityStreams scans every path in the request for those
                ' write-security flags.
                If ShouldReadSecurityStreams(Request) Then
                    .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_File_Request_OpenSourceSourceSecurityRead
                Else
                    .OpenFlags = .OpenFlags And Not MELRADEX_File_Request_Flags.MELRADEX_File_Request_OpenSourceSourceSecurityRead
                End If
            End With
        Catch e As Exception
            ' The error is annotated and then rethrown unchanged, so the caller still sees the
            ' failure.
            MELRADEX_AssertErrAttach(e, "", "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the source uses backup semantics, is not on an archive root, and the
    ''' rule method is not IncludeRootPath. At least one other path must also have completed its
    ''' action with write-before security set.
    ''' </summary>
    Private Function ShouldReadSecurityStreams(ByVal Request As FileTaskRequest) As Boolean
        Dim SrcActionPath As ZendaTec.ActionPath = Request.ActionPaths(Request.SourcePathIdx)
        If SrcActionPath.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_BackupSemantics AndAlso Not CurJobItem.Roots(SrcActionPath.RootIndex).IsArchiveRoot AndAlso cRuleSet(ActnRuleNum).Method <> RuleMethods.RuleMethodIncludeRootPath Then
            For Each pathItem As ZendaTec.ActionPath In Request.ActionPaths
                With pathItem
                    'START: There is a valid write destination path that imliedly allows backup semantics
                    If .ActionResult = ActionResults.actActionComplete AndAlso pathItem IsNot SrcActionPath AndAlso (.Flags And ActionPathFlags.ActionPathSyncWriteSecBefore) <> 0 Then
                        ' The outer test already rules out an archive-root source, so here only a
                        ' path without write-after security makes the result True.
                        If (.Flags And ActionPathFlags.ActionPathSyncWriteSecAfter) = 0 OrElse CurJobItem.Roots(SrcActionPath.RootIndex).IsArchiveRoot Then
                            Return True
                        End If
                    End If
                End With
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Makes the parent node's cache entries reflect what was done to this node on each root. A
    ''' missing parent ends the call at once.
    ''' </summary>
    Private Sub SetParentAction()
        Try
            Dim i As Integer
            Dim ParentNode As NodeItem = CurJobItem.CurrentNodeItem.ParentNodeItem
            ' updates the parent directory to make sure that file information reflects action taken on a file work request(s).
            If ParentNode Is Nothing Then Exit Sub
            ' Roots and Hist are both walked from 1 to Count, so Hist is indexed from 1 here.
            For i = 1 To CurJobItem.Roots.Count
                With Hist(i)
                    ' ProcessChildrenOnly is reset to actNone in this node's own history before it
                    ' is compared with the parent.
                    If .FileAction = SyncActions.actProcessChildrenOnly Then
                        .FileAction = SyncActions.actNone
                    End If
                    ' Only roots where the file has a write date or is marked as not existing take
                    ' part.
                    If (.AlterDate <> 0) OrElse (.FileAction = SyncActions.actNoneExist) Then
                        If (ParentNode.CacheEntryByRoot(i) Is Nothing = False) Then
                            ' A parent still at ProcessChildrenOnly takes the child's action when
                            ' that action is at or below actRetrieveFileAtts in the enum order.
                            ' After that, any mismatch marks the parent entry actErrors. For
                            ' example, a parent already set to a different action is flagged
                            ' rather than overwritten.
                            If (ParentNode.CacheEntryByRoot(i).FileAction = SyncActions.actProcessChildrenOnly) AndAlso (.FileAction <= SyncActions.actRetrieveFileAtts) Then
                                ParentNode.CacheEntryByRoot(i).FileAction = .FileAction
                            End If
                            If (ParentNode.CacheEntryByRoot(i).FileAction <> .FileAction) Then
                                ParentNode.CacheEntryByRoot(i).FileAction = SyncActions.actErrors
                            End If
                        End If
                    End If
                End With
            Next
        Catch e As Exception
            ' Unlike SetCopyRequestFlags, a failure here is not rethrown. It is reported and the
            ' whole job is aborted.
            AssertDebugNotify(e, "", "", "", True, MsgBoxStyle.Exclamation)
            cSyncWatch.CancelJob(SyncStsTypes.stAbortJob)
        End Try
    End Sub

End Module
