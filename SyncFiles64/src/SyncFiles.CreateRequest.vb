' Builds or refreshes a file task request: one request object for one file action, carrying one
' action path for each root of the current job item. It takes settings from the triggering
' request, the current job item, its rules and priority definitions, and the module's per-root
' file history array Hist. It also reads shared module state such as iSrc, ActnRuleNum, DirFound
' and PriorityIdx, so the caller must set these first. On a new request every path is filled in.
' On a request being reused with the same action, only the action and source roots are refreshed.
Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Diagnostics
Imports System.Threading
Imports System.IO
Imports System.Data.SqlClient
Imports ZendaTec

Partial Module SyncFiles

    '-------------------------------------------------------------------------------
    '    Routine:  CreateFileTaskRequest
    '
    '    Description:
    '        Creates the file task request
    '-------------------------------------------------------------------------------
    Friend Function CreateFileTaskRequest(ByRef Request As FileTaskRequest, ByVal TriggerRequest As FileTaskRequest, ByVal NewAction As FileTaskRequest.ActionRequests, ByVal IdxRoot As Integer, ByVal FileName As String, ByVal FileActnFlags As FileTaskRequest.FileActionsFlags, Optional ByVal NewFileName As String = "") As Boolean

        ' Receives the token from the routine push helper, which the Finally block hands back to
        ' the matching pop.
        Dim ErrNum As Integer
        Dim IdxSrc As Integer
        Dim IsNewRequest As Boolean

        Try
            ErrNum = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncFiles.CreateFileTaskRequest", -2)

            'Regenerating pending request - Primarily due to a rename change where we keep the same request item
            If (Request IsNot Nothing AndAlso Request.FileAction <> NewAction) Then Return False

            'Create a File Task Request and populate it
            IdxSrc = iSrc
            ' Archive clear actions have no source root, so IdxSrc becomes 0. SourcePathIdx then
            ' becomes -1, and the source-based history and attribute steps below are skipped.
            If NewAction = FileTaskRequest.ActionRequests.ArchiveClear OrElse NewAction = FileTaskRequest.ActionRequests.ArchiveClearAndDelete Then IdxSrc = 0
            ' Only a missing request gets its header fields built. A reused request keeps its
            ' header and falls through to the path loop.
            If (Request Is Nothing) Then
                IsNewRequest = True
                ' The flag only accumulates: once any rename request is generated it stays True,
                ' whatever later calls do.
                m_GeneratedRename = m_GeneratedRename OrElse NewAction = FileTaskRequest.ActionRequests.Rename

                'Create a File Task Request and populate it
                Request = New FileTaskRequest(CurJobItem.Roots.Count)
                ' Retry counters, the event time, the queue ID and the trigger path index are
                ' carried over from the trigger request, so a regenerated request keeps counting
                ' retries from where the trigger left off.
                With Request
                    .AgentCompressLevel = CurJobItem.CompressLevel
                    .ex = Nothing
                    .EventTime = TriggerRequest.EventTime
                    .FileAction = NewAction
                    .FileActionsRow = ActnFileActionsRow
                    .FileActnFlags = FileActnFlags
                    .FileRetriesAllowed = CurJobItem.RetryFileCount
                    .FileRetriesAttempted = TriggerRequest.FileRetriesAttempted
                    .FileRetryDelay = CInt(CurJobItem.RetryFileWait)
                    .IdxRel = CurJobItem.RelIndex
                    ' Folder scan triggers are never treated as coming from the queue table.
                    If (TriggerRequest.IsFolderScan) Then
                        .InQueueTable = False
                    Else
                        .InQueueTable = TriggerRequest.InQueueTable
                    End If
                    .IsFolder = DirFound
                    .HasFtpActionPath = False
                    .NodeItemId = CurJobItem.CurrentNodeItem.NodeItemId
                    .OpenRetriesAllowed = 0
                    .OpenRetriesAttempted = TriggerRequest.OpenRetriesAttempted
                    .OpenRetryDelay = 0
                    .PrimaryFileName = FileName
                    .QID = TriggerRequest.QID
                    .RuleNum = ActnRuleNum
                    ' IdxSrc is 1-based and the path index is 0-based, so a source root of 0
                    ' yields -1, meaning no source path. The loop below sets this again for the
                    ' matching path.
                    .SourcePathIdx = IdxSrc - 1
                    .Subfolder = CurJobItem.SubDir
                    .TaskFinishTime = #1/1/1900#
                    .TriggerPathIdx = TriggerRequest.TriggerPathIdx
                    .WhenToProcess = Date.UtcNow
                    .MaxNetLoad = JobSet.PriorityDefs.MaxNetLoad(PriorityIdx)
                    .PeakBandwidth = JobSet.PriorityDefs.PeakBandwidth(PriorityIdx)
                    .MaxDataBlocksize = JobSet.PriorityDefs.MaxSduSize(PriorityIdx)
                    .ThreadPriority = JobSet.PriorityDefs.TaskPriority(PriorityIdx)

                    'When bandwidth is <= 1024 Kbps, SDU size should be 4 KB
                    'When bandwidth is > 1 Mbps, SDU size needs a minimum of 32 KB (or greater)
                    If (.PeakBandwidth <> 0 AndAlso .PeakBandwidth <= 1024 AndAlso .MaxDataBlocksize > (32 * 1024)) Then
                        ' For example, peak bandwidth 512 with a 64 KB block size gives 32 KB, and
                        ' peak bandwidth 100 gives 16 KB. The limit is skipped when the bandwidth
                        ' is 0 or the block size is already 32 KB or less.
                        .MaxDataBlocksize = 32 * 1024
                        If (.PeakBandwidth <= 128) Then .MaxDataBlocksize = 16 * 1024
                    End If
                    .Flags = 0
                    ' Set when any root of the job item failed to validate.
                    If (CurJobItem.Roots.Count <> CurJobItem.Roots.NumValidPaths) Then .Flags = .Flags Or ZendaTec.FileTaskRequest.RequestFlags.SourceRootInvalid 'But we can recovery at the file level during job processing
                    If (ActnRuleNum <> 0) Then
                        ' Busy-file retry settings come from the action rule only. Without a rule,
                        ' both stay 0.
                        .OpenRetriesAllowed = CurJobItem.Rules(ActnRuleNum).RetryBusyCount
                        .OpenRetryDelay = CInt(CurJobItem.Rules(ActnRuleNum).RetryBusyWait)
                        ' Enforces a floor of 30 on the open retry wait: a rule value of 5 becomes
                        ' 30.
                        If (.OpenRetryDelay < 30) Then .OpenRetryDelay = 30
                        'If we are deleting or archiving the source file, then set the file busy open flag
                        If ((cRuleSet(ActnRuleNum).Flags And AgentRuleFlags.DeleteSource) <> 0) Then .Flags = .Flags Or ZendaTec.FileTaskRequest.RequestFlags.DeleteSource
                        If ((cRuleSet(ActnRuleNum).Flags And AgentRuleFlags.ArchiveSource) <> 0) Then .Flags = .Flags Or ZendaTec.FileTaskRequest.RequestFlags.ArchiveSource
                        If ((CurJobItem.Rules(ActnRuleNum).Flags2 And RuleItem.RuleFlagsEnum.LockCopy) <> 0) Then .Flags = .Flags Or ZendaTec.FileTaskRequest.RequestFlags.LockCopy
                    End If
                    ' A trigger that came from queued actions makes the new request point at the
                    ' queue table.
                    If (((TriggerRequest.Flags) And ZendaTec.FileTaskRequest.RequestFlags.QueuedAction) <> 0) Then
                        .Flags = .Flags Or ZendaTec.FileTaskRequest.RequestFlags.InQueueTable
                        .WhenToProcess = #6/1/2001# 'Indicates an action that must be retried and the current item in the queue is not necessarily the action we will find in the db to process
                    End If
                End With
            End If

            'Set up the local file history
            '-----------------------------
            If (IdxSrc <> 0) Then
                ' Normalises the three source history times through ValidFileTime before they are
                ' copied into the path parameters below.
                With Hist(IdxSrc)
                    .AlterDate = MELRADEXMsgManager4.cMELRADEX.ValidFileTime(.AlterDate, False)
                    .AccessDate = MELRADEXMsgManager4.cMELRADEX.ValidFileTime(.AccessDate, False)
                    .CreateDate = MELRADEXMsgManager4.cMELRADEX.ValidFileTime(.CreateDate, False)
                End With
            End If

            'Set up the paths for a primary file based job item
            '---------------------------------------------------
            Dim Path As ZendaTec.ActionPath
            ' Roots are 1-based while ActionPaths is 0-based, hence idx - 1. ActionPaths was sized
            ' from Roots.Count when the request was created.
            For idx As Integer = 1 To CurJobItem.Roots.Count
                Path = Request.ActionPaths(idx - 1)
                'We do not need to refresh the information for the first path as long as it is the source/action path
                If (idx = IdxRoot OrElse idx = IdxSrc) Then
                    ' A valid action or source root is marked Success and gets a fresh server time
                    ' difference and parent folder id. It then jumps past the reset to refill
                    ' every remaining field, on both new and reused requests.
                    If (CurJobItem.Roots(idx).IsValid) Then
                        Path.ActionResult = ActionPath.ActionResults.Success
                        Path.AgentTimeDiff = CurJobItem.Roots(idx).ComService.ServerTimeDiff
                        Path.ParentFolderId = CLng(CurJobItem.CurrentNodeItem(False, True))
                        GoTo skip1
                    End If
                End If
                ' On a reused request, every other root keeps its existing path state untouched.
                If (Not IsNewRequest) Then Continue For
                Path.ActionResult = ActionPath.ActionResults.Unknown
skip1:
                ' From here each path is fully rebuilt: paths reached by falling through are new
                ' with an Unknown result, and the others are valid action or source roots.
                Path.ArchiveVersion = 0
                Path.ArchiveVersionPrior = 0
                Path.BackupFolder = CurJobItem.Roots(idx).BackupRootPath
                Path.AltRootPath = CurJobItem.Roots(idx).AltRootPath
                Path.ComServiceAccessName = CurJobItem.Roots(idx).ComService.AccessName
                Path.ComServerName = CurJobItem.Roots(idx).ComService.ComServerName
                ' Copy statistics are reset only for copy-type actions. For other actions any
                ' previous CopyStats object is left as it was.
                If (Request.IsCopyAction) Then Path.CopyStats = New ZendaTec.CopyStats
                Path.BytesDeleted = 0
                Path.FileHistFlags = Hist(idx).Flags
                Path.FileHistoryRow = Hist(idx).FileHistoryRow
                Path.FRN = New ZendaTec.FRN With {.FRN1 = 0, .FRN2 = 0}
                Path.Flags = 0
                Path.FtpProperties = CurJobItem.Roots(idx).FTPInfo
                ' Having such an FTP root anywhere in the job limits the shared queue manager to a
                ' single pool thread, which affects every queued task, not just this request.
                If (Path.FtpProperties IsNot Nothing AndAlso Path.FtpProperties.IsFileCatalystServer) Then
                    cQueueMgr.MaxThreadPoolSize = 1
                End If
                Path.IdxPath = idx - 1
                Path.IsFTP = CurJobItem.Roots(idx).IsFtp
                Path.IsSourcePath = (idx = IdxSrc)
                If (Path.IsSourcePath) Then
                    Request.SourcePathIdx = idx - 1
                End If
                'Set the flag if we have an ftp path that we will use for this transfer (the session was successfully logged on)
                Request.HasFtpActionPath = (Request.HasFtpActionPath OrElse (Path.IsFTP AndAlso Path.ActionResult = ActionPath.ActionResults.Success))
                Path.RootPath = CurJobItem.Roots(idx).Path
                ' Server, file name and volume details can only be read from roots that validated.
                ' For invalid roots they keep their reset or previous values.
                If (CurJobItem.Roots(idx).IsValid) Then
                    Path.ServerName = CurJobItem.Roots(idx).Server.ServerName
                    'Start with the root path
                    Path.FileName = MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetFileFromPath(CurJobItem.Roots(idx).PathFromRoot(True, True, False, Path.IsSourcePath, Hist(idx).ArchiveFileVer, Hist(idx).ArchiveType))
                    ' Archive roots also get the name of the archive attribute file, built from
                    ' the selected archive version rather than the current file version.
                    If (CurJobItem.Roots(idx).IsArchiveRoot) Then Path.ArchAttrFileName = MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetFileFromPath(CurJobItem.Roots(idx).PathFromRoot(True, True, Path.IsSourcePath, False, Hist(idx).ArchiveSelVer, Hist(idx).ArchiveType))
                End If
                ' The new name of a rename applies to every path except the source path, which
                ' keeps its current name.
                If Len(NewFileName) > 0 AndAlso idx <> IdxSrc Then
                    Path.NewFileName = NewFileName
                Else
                    Path.NewFileName = ""
                End If
                Path.RootIndex = idx
                Path.SuperOpenParams = New ZendaTec.MELRADEXFileRequest2
                Path.USN = 0
                Path.USNDate = #1/1/1900#
                If (CurJobItem.Roots(idx).IsValid) Then
                    ' Upper-cased with the invariant culture, so volume keys compare the same
                    ' whatever the locale.
                    Path.VolumeKey = CurJobItem.Roots(idx).Volume.VolumeKey.ToUpperInvariant
                Else
                    Path.VolumeKey = ""
                End If
                ' Only the path that raised the trigger takes over its change journal position and
                ' file reference number. The other paths keep USN 0 and the reset date.
                If (idx - 1 = TriggerRequest.TriggerPathIdx) Then
                    'Use the trigger requests change journal tag so upon completion of the trigger request we can clear the info
                    Path.USN = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).USN
                    Path.USNDate = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).USNDate
                    '2.27.1.31 - Set the FRN to process
                    Path.FRN = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).FRN
                End If
                'SuperOpen parameters - They are used in many different paths though currently (5/10/2006), not used internally
                '-------------------------------------------------------------------------------------------------------------
                'Note: 1/16/2008 - Chg - We are using the ActionParamters for unique info not used else where.  Some things such as sec flags, last access, etc, can be used for live editing in the future.  The ActionParameters are basically going to store differences from the original file
                '---------------------------------------------------------------------------------------------------------------------------------------------------------
                With Path.SuperOpenParams
                    .CurAttributes = 0
                    .CurFileSize = 0
                    ' A zero last write time means the file has no valid history on this root. Its
                    ' current attributes and size then stay 0, and the DoReplace test below relies
                    ' on that.
                    .CurLastWriteTime = MELRADEXMsgManager4.cMELRADEX.ValidFileTime(Hist(idx).AlterDate, False)
                    If (.CurLastWriteTime <> 0) Then
                        .CurAttributes = AttrWindowsOnly(Hist(idx).Attr)
                        .CurFileSize = Hist(idx).FileSize
                        .CurLastWriteTime = MELRADEXMsgManager4.cMELRADEX.ValidFileTime(Hist(idx).AlterDate, False)
                    End If
                    If (CurJobItem.Roots(idx).IsValid) Then .NetType = CurJobItem.Roots(idx).Server.NetType
                    If (IdxSrc <> 0) Then
                        ' The new attributes are worked out from the source history. A file gets
                        ' the rule's ForceAttrOn bits minus its ForceAttrOff bits OR-ed in. For
                        ' example, source bits 0x20, ForceAttrOn 0x3 and ForceAttrOff 0x2 give
                        ' 0x20 Or 0x1 = 0x21. A folder gets the folder force bits only when the
                        ' rule's include attributes contain Directory.
                        If ((Hist(IdxSrc).Attr And MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) <> MELRADEXEnumLib.WinAPIs.FileAttributes.None) Then
                            ' Because the force bits are OR-ed in, ForceAttrOff only masks
                            ' ForceAttrOn: it never clears a bit the source already has.
                            If (CurJobItem.Rules(ActnRuleNum).IncludeAttr And MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) <> MELRADEXEnumLib.WinAPIs.FileAttributes.None Then
                                .NewAttributes = AttrWindowsOnly(Hist(IdxSrc).Attr) Or (CurJobItem.Rules(ActnRuleNum).FolderForceAttrOn And (Not CurJobItem.Rules(ActnRuleNum).FolderForceAttrOff))
                            Else
                                .NewAttributes = AttrWindowsOnly(Hist(IdxSrc).Attr)
                            End If
                        Else
                            .NewAttributes = AttrWindowsOnly(Hist(IdxSrc).Attr) Or (CurJobItem.Rules(ActnRuleNum).ForceAttrOn And (Not CurJobItem.Rules(ActnRuleNum).ForceAttrOff))
                        End If
                        .NewCreationTime = 0
                        ' Delete from target actions leave NewFileSize as it is.
                        If (Request.FileAction <> FileTaskRequest.ActionRequests.DeleteFromTarget) Then
                            .NewFileSize = Hist(IdxSrc).FileSize
                        End If
                        .NewLastAccessTime = 0
                        .NewLastWriteTime = Hist(IdxSrc).AlterDate  'Please keep this to the src file's last write time as it is used for local target set based retention archiving
                        ' On a rename, the source path is described by the attributes and date it
                        ' had before the change.
                        If (NewAction = FileTaskRequest.ActionRequests.Rename AndAlso idx = IdxSrc) Then
                            .NewAttributes = AttrWindowsOnly(Hist(IdxSrc).OrigAttr)
                            .NewLastWriteTime = Hist(IdxSrc).OrigDate
                        End If
                    ElseIf (ActnRuleNum <> 0 AndAlso Request.FileAction <> FileTaskRequest.ActionRequests.ArchiveClear) Then
                        If (.CurAttributes And MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) <> MELRADEXEnumLib.WinAPIs.FileAttributes.None Then
                            If (CurJobItem.Rules(ActnRuleNum).IncludeAttr And MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) <> MELRADEXEnumLib.WinAPIs.FileAttributes.None Then
                                .NewAttributes = .CurAttributes Or (CurJobItem.Rules(ActnRuleNum).FolderForceAttrOn And (Not CurJobItem.Rules(ActnRuleNum).FolderForceAttrOff))
                            Else
                                .NewAttributes = .CurAttributes
                            End If
                        Else
                            .NewAttributes = .CurAttributes Or (CurJobItem.Rules(ActnRuleNum).ForceAttrOn And (Not CurJobItem.Rules(ActnRuleNum).ForceAttrOff))
                        End If
                        .NewCreationTime = 0
                        .NewLastAccessTime = 0
                        .NewLastWriteTime = .CurLastWriteTime   'Please keep this to the src file's last write time as it is used for local target set based retention archiving
                    End If
                    If (CurJobItem.Roots(idx).IsValid AndAlso CurJobItem.Roots(idx).IsArchiveRoot) Then
                        ' On archive roots, the current and selected archive types take security
                        ' from the root path. Every other archive type takes it from the source
                        ' path.
                        Select Case Hist(idx).ArchiveType
                            Case MELRADEXEnumLib.MELRADEXEnums.ArchInternalTypes.Current, MELRADEXEnumLib.MELRADEXEnums.ArchInternalTypes.Selected
                                .SecFlags = .SecFlags Or MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.SecRootPath
                            Case Else
                                .SecFlags = .SecFlags Or MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.SecSourcePath
                        End Select
                        ' Request.ActionPaths(idx - 1) is the same path entry held in Path, so
                        ' this tests the archive attribute name set above.
                        If Not String.IsNullOrEmpty(Request.ActionPaths(idx - 1).ArchAttrFileName) Then .Flags = .Flags Or ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseArchiveAttrFile
                    End If
                    If (CurJobItem.Roots(idx).IsValid AndAlso CurJobItem.Roots(idx).Server.IsNetwareNet) Then .SecFlags = .SecFlags Or MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.IsNetware
                    .Flags = .Flags Or ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.CreateComputedTargetAttr 'Add this flag for now to test the access denied problem

                    ' Replace is requested only for copy or move onto a non-archive root where the
                    ' file already exists, which means its history had a valid last write time.
                    If (.CurLastWriteTime <> 0) Then
                        If (NewAction = ZendaTec.FileTaskRequest.ActionRequests.Copy OrElse NewAction = ZendaTec.FileTaskRequest.ActionRequests.Move) Then
                            If (Not CurJobItem.Roots(idx).IsArchiveRoot) Then
                                .Flags = .Flags Or ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.DoReplace
                            End If
                        End If
                    End If
                    '---------------------------------------------------------------------------------------------------------------
                    'Check the getattr flags and see if we need to preserve any of the permissions on the target
                    '---------------------------------------------------------------------------------------------------------------
                    .SecInfo = 0
                    If (ActnRuleNum <> 0) Then
                        ' Unless the rule allows adding security, the target is told not to add
                        ' any.
                        If ((CurJobItem.Rules(ActnRuleNum).Flags2 And RuleItem.RuleFlagsEnum.AddSecurity) = 0) Then .Flags = .Flags Or ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.DoNotAddSecurity
                        'Is Audit info being changed or preserved
                        If (CBool(CurJobItem.Rules(ActnRuleNum).PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing)) Then
                            .SecInfo = .SecInfo Or MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
                        End If
                        'Is profile group changed or preserved
                        If (CBool(CurJobItem.Rules(ActnRuleNum).PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner)) Then
                            .SecInfo = .SecInfo Or MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
                        End If
                        'Is DACL info being changed of preserved
                        If (CBool(CurJobItem.Rules(ActnRuleNum).PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions)) Then
                            .SecInfo = .SecInfo Or MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
                        End If
                    End If
                    ' Whenever this root or the source root is an archive root, all three classes
                    ' are used and the rule's choice above is replaced. The flags are distinct
                    ' bits, so adding them gives the same value as OR-ing them.
                    If (CurJobItem.Roots(idx).IsArchiveRoot OrElse (iSrc <> 0 AndAlso CurJobItem.Roots(iSrc).IsArchiveRoot)) Then .SecInfo = MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION + MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION + MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
                    ' A binary copy of the source's security descriptor is attached only to
                    ' non-source paths, and only when some security information is to be applied.
                    ' Otherwise the descriptor stays cleared.
                    If (.SecInfo <> 0 AndAlso iSrc <> 0) Then
                        .SecurityDescriptor = Nothing
                        If (Hist(iSrc).SecurityDescriptor IsNot Nothing AndAlso idx <> iSrc) Then
                            ReDim .SecurityDescriptor(Hist(iSrc).SecurityDescriptor.BinaryLength)
                            Hist(iSrc).SecurityDescriptor.GetBinaryForm(.SecurityDescriptor, 0)
                        End If
                    End If
                End With
                'Force change journal flag off if not NTFS or ReFS volume
                '--------------------------------------------------------
                Path.Flags = 0
                ' Path flags are rebuilt from scratch here, after the per-path parameters are set.
                Path.OpenFlags = 0
                If (CurJobItem.Roots(idx).UseChangeJournal) Then Path.Flags = Path.Flags Or ActionPath.ActionPathFlags.UseJournal
                If ((CurJobItem.Roots(idx).Flags And MELRADEXEnumLib.MFTEnums.RootPathFlags.BackupPath) <> 0) Then Path.Flags = Path.Flags Or ActionPath.ActionPathFlags.IsBackupPath
                If (CurJobItem.Roots(idx).IsValid AndAlso Not CurJobItem.Roots(idx).Server.IsNetwareNet) Then
                    ' The backup API flag is set only on valid, non-NetWare roots whose volume
                    ' reports NTFS or ReFS. For any other file system, or an invalid root, it
                    ' stays off.
                    If (CurJobItem.Roots(idx).Volume.FileSystemType = "NTFS" OrElse CurJobItem.Roots(idx).Volume.FileSystemType = "ReFS") Then Path.Flags = Path.Flags Or ActionPath.ActionPathFlags.UseBackupAPIs
                End If
                If (Path.IsFTP) Then
                    ' For FTP copy or move, the filter is marked as already checked when the
                    ' target folder is known to exist on that root. For a folder that means its
                    ' parent folder, and for a file the file's own folder.
                    If (Request.FileAction = FileTaskRequest.ActionRequests.Copy OrElse Request.FileAction = FileTaskRequest.ActionRequests.Move) Then
                        If (DirFound) Then
                            If CurJobItem.CurrentNodeItem.ParentFolderExists(idx) Then Path.Flags = Path.Flags Or ActionPath.ActionPathFlags.FilterChecked
                        Else
                            If CurJobItem.CurrentNodeItem.FolderInfoByPath(idx).FolderExists Then Path.Flags = Path.Flags Or ActionPath.ActionPathFlags.FilterChecked
                        End If
                    End If
                End If
                Path.RequiredPrivileges = CurJobItem.Roots(idx).Server.PrivilegesNeeded
                'Copy the agent r1 and r2 strings
                Path.AgentReg1 = CurJobItem.Roots(idx).AgentServer.AgentReg1S
                Path.AgentReg2 = CurJobItem.Roots(idx).AgentServer.AgentReg2S
                ' The request takes its agent strings from the first path that succeeded on the
                ' same communication server as the request. Later matches are ignored, because the
                ' request value is no longer empty.
                If (String.IsNullOrEmpty(Request.AgentReg1) AndAlso Path.ActionResult = ActionPath.ActionResults.Success AndAlso Path.ComServerNameUpper = Request.ComServerNameUpper) Then
                    Request.AgentReg1 = Path.AgentReg1
                    Request.AgentReg2 = Path.AgentReg2
                End If
                ' The root's path credentials are carried on each path.
                Path.PathUserId = CurJobItem.Roots(idx).PathUserId
                Path.PathPassword = CurJobItem.Roots(idx).PathPassword
            Next

            ' Reached only when no exception was raised. The one False return is the action
            ' mismatch at the top.
            Return True
            '------------------------------------------------------------------------------------------------
        Catch ex As Exception
            ' The error is attached to the message manager's context and rethrown unchanged to the
            ' caller. The Finally block still pops the routine entry.
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(ErrNum)
        End Try

    End Function

End Module
