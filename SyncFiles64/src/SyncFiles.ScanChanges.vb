Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.ActPathEnums
Imports MELRADEXEnumLib.MFTEnums
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.WinAPIs
Imports ZendaTec
Imports ZendaTec.LinkEnums
Imports ZendaTec.ReparsePoint
Imports ZendaTec.MELRADEXFileIO
Imports ZendaTec.MELRADEXFileIO.FileIOCommon
Imports MELRADEXLicenseLib
Imports MELRADEXLicenseLib4
Imports QuaroTo
Imports FenraLia
Imports SyncCommonLib
Imports SyncCommonLib.SyncCommon
Imports SyncDBLib
Imports SyncObjSecurityLib.SecurityDefinitions

Partial Module SyncFiles

#Region "FILE SCAN CHANGES"
    ''' <summary>
    ''' Compares each path's history record for the current entry and picks iSrc as the source. It
    ''' sets Differ flags on each record and ORs them into DifferMask. iSrc can change during the
    ''' scan, and bDoSubFolders is cleared in ActnFlags when no deeper scan is needed. Errors are
    ''' attached and rethrown.
    ''' </summary>
    Private Sub ScanFileChanges(ByVal TriggerRequest As FileTaskRequest, ByRef NewFileName As String)
        Dim bTimesMatch As Boolean
        Dim iMatchedOnDateAttr, iRoot, iSubRoot, DestIdx As Integer
        Dim iSubIdx As Integer
        Dim iNumMatched As Integer
        Dim iDirsNotFound As Integer
        Dim iNumArchive As Integer
        Dim iNumLocal As Integer
        Dim iState As Integer
        Dim TestSize As Long
        Dim TestDate As Long
        Dim SizesDiffer As Boolean
        Dim PathFound As Boolean
        Dim OrigDateFound As Boolean
        Dim MultiOrigDateFound As Boolean

        Try
            'initialize the DifferMask here, because it can be reset several times within this procedure,
            'hwever, we need to remember the file differences that were computed from loops that processed multiple paths
            DifferMask = CType(0, FileDifferences)
            ' Rule number 0 leaves iSrc at 0, and the sub exits before any comparison.
            If ActnRuleNum = 0 Then
                iSrc = 0
            Else
                Select Case RuleDefs(ActnMethod).Direction
                    Case RuleDefinition.SyncDirections.eSrcToDest
                        iSrc = CurJobItem.Rules(ActnRuleNum).iSourceRoot
                    Case RuleDefinition.SyncDirections.eMulti
                        iSrc = GetMultiWaySourcePath(CurJobItem.Rules(ActnRuleNum), TriggerRequest, NewFileName)

                    Case Else
                        iSrc = 0
                End Select
            End If

            ' DirFound is only ever set to True here, so it must already be False when no path
            ' holds a folder.
            For iRoot = 1 To CurJobItem.Roots.Count
                If CBool(Hist(iRoot).Attr And FileAttributes.FILE_ATTRIBUTE_DIRECTORY) Then
                    DirFound = True
                    Exit For
                End If
            Next iRoot

            If iSrc = 0 Then
                If ActnRuleNum <> 0 Then
                    'sometimes one of the paths is set to folder only and the action will take folder action on all except that paths
                    'in these cases will exming the filespec will define the history record to skip setting differences we only need to change a few things
                    For iRoot = 1 To CurJobItem.Roots.Count
                        ' When any path holds a folder, a path with no create date is given the
                        ' directory attribute. A missing copy then reads as a missing folder, and
                        ' only a present non-folder entry is flagged eMismatch below.
                        If DirFound AndAlso Hist(iRoot).CreateDate = 0 Then Hist(iRoot).Attr = CType(FileAttributes.FILE_ATTRIBUTE_DIRECTORY, FileAttributes)
                        If CurJobItem.Roots(iRoot).IsFolderValid Then
                            If DirFound And ((Hist(iRoot).Attr And FileAttributes.FILE_ATTRIBUTE_DIRECTORY) = 0) Then
                                'if its supposed to be a folder and folder was not found and its not a ftp folder then 
                                'it's possible that if ftp caching is on then it will be possible that the path was not opened determing its a folder
                                Hist(iRoot).Differ = Hist(iRoot).Differ Or FileDifferences.eMismatch
                                DifferMask = DifferMask Or FileDifferences.eMismatch
                            End If
                            If CurJobItem.Roots(iRoot).IsArchiveRoot Then
                                iNumArchive += 1
                            Else
                                iNumLocal += 1
                            End If
                        End If

                    Next iRoot
                    ' Archive paths are marked older only when valid archive paths and valid
                    ' non-archive paths both exist.
                    If iNumArchive > 0 AndAlso iNumLocal > 0 Then
                        For iRoot = 1 To CurJobItem.Roots.Count
                            If CurJobItem.Roots(iRoot).IsArchiveRoot AndAlso CurJobItem.Roots(iRoot).IsFolderValid Then
                                'if there were multiple local paths and this is a zip path then flag this zip path as older
                                Hist(iRoot).Differ = Hist(iRoot).Differ Or FileDifferences.eOlder
                                DifferMask = DifferMask Or FileDifferences.eOlder
                            End If

                        Next

                    End If
                End If
                ' With no rule there is nothing further to compare; all code below indexes
                ' Rules(ActnRuleNum).
                If ActnRuleNum = 0 Then Exit Sub
            Else
                For iRoot = 1 To CurJobItem.Roots.Count
                    If DirFound AndAlso Hist(iRoot).CreateDate = 0 Then Hist(iRoot).Attr = CType(FileAttributes.FILE_ATTRIBUTE_DIRECTORY, FileAttributes)
                Next
                ' With a known source, only the source entry is checked here for a folder or file
                ' mismatch. The other paths are checked in the pass below.
                If DirFound And (Hist(iSrc).Attr And FileAttributes.FILE_ATTRIBUTE_DIRECTORY) = 0 Then
                    Hist(iSrc).Differ = Hist(iSrc).Differ Or FileDifferences.eMismatch
                    DifferMask = DifferMask Or FileDifferences.eMismatch
                End If
            End If

            ' The baseline pass runs only for files on all-NTFS jobs. In every other case
            ' bTimesMatch stays False and SizesDiffer stays False, so the coarse time comparison
            ' is never used.
            If Not DirFound AndAlso CurJobItem.AllNTFSVolumes Then
                'first get the initial source file date
                'more than just archive, ftp and rms paths, when the source path is invalid it can result in a day light savings time error
                If iSrc Then
                    'lets get the initial file size, date and type we need to validate that all files have the same size and date
                    If (Hist(iSrc).AlterDate <> 0) Then
                        TestDate = Hist(iSrc).AlterDate
                        TestSize = Hist(iSrc).FileSize
                    End If
                End If
                bTimesMatch = True
                For DestIdx = 1 To CurJobItem.Rules(ActnRuleNum).NumDestRoots
                    iRoot = CurJobItem.Rules(ActnRuleNum)(DestIdx)
                    If CurJobItem.Roots(iRoot).IsFolderValid Then
                        If Hist(iRoot).AlterDate <> 0 Then
                            ' A zero TestSize means no baseline yet. A zero-length source
                            ' therefore leaves the first dated destination to set both the size
                            ' and the date.
                            If TestSize = 0 Then
                                'lets get the initial file size, date and type we need to validate that all files have the same size and date
                                TestSize = Hist(iRoot).FileSize
                                TestDate = Hist(iRoot).AlterDate
                            Else
                                If Hist(iRoot).FileSize <> TestSize Then
                                    SizesDiffer = True
                                End If
                                ' Any non-zero CompareFT result counts as a time difference. The
                                ' scan stops at the first one, so SizesDiffer reflects only the
                                ' paths checked before it.
                                If CompareFT(Hist(iRoot).AlterDate, TestDate) Then
                                    bTimesMatch = False
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next DestIdx
            End If
SetSrcToFirstValid:
            'If we get here when HFS then we compare all vol paths to the first vol path.
            'If the first path had a time that was >1 second compared to other paths and we found that lower date paths
            'were =within 1 second then we use the lower time path as a source so files have the same date after sync.
            For DestIdx = 1 To CurJobItem.Rules(ActnRuleNum).NumDestRoots
                iRoot = CurJobItem.Rules(ActnRuleNum)(DestIdx)
                If CurJobItem.Roots(iRoot).IsFolderValid Then
                    With Hist(iRoot)
                        If DirFound And ((.Attr And FileAttributes.FILE_ATTRIBUTE_DIRECTORY) = 0) Then
                            'if its supposed to be a folder and folder was not found and its not a ftp folder then 
                            'it's possible that if ftp caching is on then it will be possible that the path was not opened determing its a folder
                            .Differ = .Differ Or FileDifferences.eMismatch
                        End If
                        If CurJobItem.Flags And CuJobFlags.eAllowSubDirs Then
                            'When using Scan Subfolder(s) action may be set to scan only selected subfolders, however,
                            'some roots may have subfolders that are not selected. this will be noted in the SelectedSubDirs array member.
                            'this check will see if the selected folder is for a path that supports the current selected folder, if
                            'not then this history record will be flaged to not be used for the current folder
                            'Also, if this is a wild card subfolder name specified at the rule level, then it is
                            'possible that the subfolder is not available under the same parent folder, but is available
                            'under another parent folder with the same subfolder name, thus create the folder on the other path
                            'if a subfolder is specified at the folder pair level only make a folder if the subfolder
                            'already exists in the parent folder --- this will be caught in the SyncOnePath subfolder logic
                            If CurJobItem.SubDir <> "\" Then
                                If iSrc Then
                                    ' Below the job root, the job item's indexer decides whether a
                                    ' path holds the current subfolder. A missing source also
                                    ' clears bDoSubFolders, so no deeper folders are scanned.
                                    PathFound = CurJobItem(iSrc)
                                    If Not PathFound Then
                                        Hist(iSrc).OrigDate = 0
                                        Hist(iSrc).Flags = Hist(iSrc).Flags Or ActionPath.FileHistoryFlags.pProcessed
                                        ActnFlags = ActnFlags And Not FileTaskRequest.FileActionsFlags.bDoSubFolders
                                    End If
                                Else
                                    PathFound = True
                                End If
                                ' A path is skipped when either it or the source lacks the
                                ' subfolder. Only a path that itself lacks it counts toward
                                ' iDirsNotFound.
                                If Not CurJobItem(iRoot) OrElse Not PathFound Then
                                    .OrigDate = 0
                                    .Flags = .Flags Or ActionPath.FileHistoryFlags.pProcessed
                                    If Not CurJobItem(iRoot) Then
                                        iDirsNotFound += 1
                                    End If
                                    Continue For
                                End If
                            ElseIf DirFound Then
                                If iSrc Then
                                    ' At the job root a zero AlterDate marks the folder as absent
                                    ' on that path.
                                    PathFound = Hist(iSrc).AlterDate <> 0
                                    If Not PathFound Then
                                        Hist(iSrc).OrigDate = 0
                                        Hist(iSrc).Flags = Hist(iSrc).Flags Or ActionPath.FileHistoryFlags.pProcessed
                                        ActnFlags = ActnFlags And Not FileTaskRequest.FileActionsFlags.bDoSubFolders
                                    End If
                                Else
                                    PathFound = True
                                End If
                                If .AlterDate = 0 OrElse Not PathFound Then
                                    .OrigDate = 0
                                    .Flags = .Flags Or ActionPath.FileHistoryFlags.pProcessed
                                    If .AlterDate = 0 Then
                                        iDirsNotFound += 1
                                    End If
                                    Continue For
                                End If
                            End If
                        End If

                        If CurJobItem.Rules(ActnRuleNum).Flags And CuJobRuleFlags.eExFoldSubDirs Then
                            'if the root folder path does not contain the parent folder, then dont create the root folder
                            If (DirFound And .AlterDate = 0) OrElse Not CurJobItem.SubfolderExists(iRoot) Then
                                .OrigDate = 0
                                .Flags = .Flags Or ActionPath.FileHistoryFlags.pctSuccess
                                iMatchedOnDateAttr += 1
                                Continue For
                            End If
                        End If

                        ' A non-archive entry on an archive root loses its date when the source
                        ' has one, so the date, size, attribute and case checks below skip this
                        ' path.
                        If CurJobItem.Roots(iRoot).IsArchiveRoot AndAlso .ArchiveType = ArchInternalTypes.eNotArchive Then
                            If Hist(iSrc).AlterDate Then
                                'if the rule has the exclude subfolders on and source root is a non zip root and the destination is a zip root then dont consider the zip root to be newer
                                'set .Alterdate to 0 rather than set file size to 0
                                .AlterDate = 0
                            End If
                        End If

                        If RuleDefs(ActnMethod).Direction = RuleDefinition.SyncDirections.eMulti AndAlso Not CurJobItem.Roots(iRoot).IsArchiveRoot Then
                            If ActnMethod <> RuleMethods.eMoveFilesToOneFolder Then 'Only multi-way that has special treatment for changes of the copy only method (the 'newer file copied to the others)
                                If CurJobItem.SavesHistory Then
                                    'note, use of the atrributes in this section can increase difference on a file when the file was read only in the other direcion but now its archive with the same time as the source file
                                    'however, the file will still be readonly when its copied. so that is not a big concern
                                    If CompareFT(.AlterDate, .OrigDate) OrElse (Not CurJobItem.Roots(iRoot).IsFtp AndAlso CompareAttr(.Attr, .OrigAttr, False, False)) Then
                                        ' The path has changed since history. A zero AlterDate
                                        ' with a prior OrigDate is a deletion: it is flagged only
                                        ' on the source path but counted for every path.
                                        If .AlterDate = 0 Then
                                            If .OrigDate Then
                                                If iRoot = iSrc Then
                                                    .Differ = .Differ Or FileDifferences.eDeleted
                                                End If
                                                iNumMatched += 1
                                            End If
                                        ElseIf (.Attr And FileAttributes.FILE_ATTRIBUTE_DIRECTORY) = 0 Then
                                            .Differ = .Differ Or FileDifferences.eChanged
                                            iNumMatched += 1

                                            If Not CurJobItem.Roots(iRoot).PathFirstUse Then
                                                'account for stale archives
                                                'this logic is in data consistency failures where archives need to be synchronized but there is only one
                                                'dated path in the folder set and both folder histories are deleted. Then when the archives are synchronized
                                                'if there were any older archives that exist they will come back to life.
                                                For iOrigIdx As Integer = 1 To CurJobItem.Rules(ActnRuleNum).NumDestRoots
                                                    Dim iOrigRoot As Integer = CurJobItem.Rules(ActnRuleNum)(iOrigIdx)
                                                    If Hist(iOrigRoot).OrigDate <> 0 Then
                                                        OrigDateFound = True
                                                    End If
                                                Next
                                                If OrigDateFound Then
                                                    For iSubIdx = 1 To CurJobItem.Rules(ActnRuleNum).NumDestRoots
                                                        iSubRoot = CurJobItem.Rules(ActnRuleNum)(iSubIdx)
                                                        ' Counts each valid path whose history date is later
                                                        ' than this path's. With iNumMatched above 1 this
                                                        ' can lead to eMultChanges after the loop.
                                                        If CurJobItem.Roots(iSubRoot).IsFolderValid AndAlso CompareFT(Hist(iSubRoot).OrigDate, .OrigDate) > 0 Then
                                                            iNumMatched += 1
                                                        End If
                                                    Next iSubIdx
                                                End If
                                            End If

                                        ElseIf Not CurJobItem.Roots(iRoot).IsFtp AndAlso CompareAttr(.Attr, .OrigAttr, False, False) Then
                                            'when only the attributes changed copy the attributes
                                            .Differ = .Differ Or FileDifferences.eChanged
                                            iNumMatched += 1

                                        End If
                                    End If
                                Else
                                    '2) When running just a New Alerts job with the Compare To History option on and the last alerts job
                                    '   was done in Report mode the differences will not update on the history file, thus this code should
                                    '   not be operative when running a Report mode job with Compare History on,
                                    '   it should only apply to Sync Mode jobs without the Compare History on
                                    If iSrc Then
                                        If bTimesMatch AndAlso SizesDiffer Then
                                            ' When all dates compared equal but sizes differed,
                                            ' only the quotient by 1,000,000 is compared, so small
                                            ' time differences are ignored. For example,
                                            ' 120,000,000 and 120,900,000 both give 120 and
                                            ' compare as equal, so no eChanged flag is set.
                                            iState = (Hist(iSrc).AlterDate \ 1000000).CompareTo(Hist(iRoot).AlterDate \ 1000000)
                                        Else
                                            iState = CompareFT(Hist(iSrc).AlterDate, .AlterDate)
                                        End If
                                    End If
                                    If iState Then
                                        .Differ = .Differ Or FileDifferences.eChanged
                                    End If
                                    ' A missing copy is flagged as deleted only when it is the
                                    ' source path.
                                    If .AlterDate = 0 Then
                                        If iRoot = iSrc Then
                                            .Differ = .Differ Or FileDifferences.eDeleted
                                        End If

                                    ElseIf Not CurJobItem.Roots(iRoot).IsFtp AndAlso iSrc AndAlso Not CurJobItem.Roots(iSrc).IsFtp AndAlso CompareAttr(.Attr, Hist(iSrc).Attr, False, False) Then
                                        .Differ = .Differ Or FileDifferences.eChanged
                                    End If
                                End If
                            End If

                        End If

                        If iSrc <> iRoot AndAlso iSrc Then
                            ' Both copies must be present. A zero date on either side skips the
                            ' time, size, attribute, encryption and case checks.
                            If Hist(iSrc).AlterDate AndAlso .AlterDate Then
                                If bTimesMatch AndAlso SizesDiffer Then
                                    ' Same coarse comparison as above. A result of 0 sends this
                                    ' path into the size checks below.
                                    iState = (Hist(iSrc).AlterDate \ 1000000).CompareTo(Hist(iRoot).AlterDate \ 1000000)
                                Else
                                    iState = CompareFT(Hist(iSrc).AlterDate, .AlterDate)
                                End If
                                'zero based archives folder wont be bigger but will have a different date
                                If Not DirFound AndAlso Not CurJobItem.Roots(iRoot).NoDates Then
                                    Select Case iState
                                        Case 0
                                            If (Hist(iSrc).FileSize = .FileSize) OrElse CurJobItem.Roots(iSrc).IsArchiveRoot OrElse CurJobItem.Roots(iRoot).IsArchiveRoot Then
                                                GoTo GetAttrDiff
                                            End If
                                            ' With eNewerSize the source moves to the larger copy
                                            ' (eLargerOnly) or to the smaller one. A copy that
                                            ' does not qualify is flagged eSize instead.
                                            If CurJobItem.Rules(ActnRuleNum).Flags And CuJobRuleFlags.eNewerSize Then
                                                If CurJobItem.Rules(ActnRuleNum).Flags And CuJobRuleFlags.eLargerOnly Then
                                                    If .FileSize > Hist(iSrc).FileSize Then
                                                        iSrc = iRoot
                                                        ' Restarts the destination pass with this larger
                                                        ' copy as the source. Differ flags and DifferMask
                                                        ' bits set on the earlier pass stay set. Each
                                                        ' restart needs a strictly larger size, so with a
                                                        ' finite set of paths the restarts end.
                                                        GoTo SetSrcToFirstValid
                                                    Else
                                                        .Differ = .Differ Or FileDifferences.eSize
                                                    End If
                                                Else
                                                    If .FileSize < Hist(iSrc).FileSize Then
                                                        iSrc = iRoot
                                                        ' Same restart, but each new source must be strictly
                                                        ' smaller, so this chain of restarts also ends.
                                                        GoTo SetSrcToFirstValid
                                                    Else
                                                        .Differ = .Differ Or FileDifferences.eSize
                                                    End If
                                                End If
                                            ElseIf Not CurJobItem.Rules(ActnRuleNum).Flags And CuJobRuleFlags.eLargerOnly Then
                                                .Differ = .Differ Or FileDifferences.eSize
                                            End If
                                        ' CompareFT(source, path) of -1 means the source time is
                                        ' lower, so this path is newer.
                                        Case -1
                                            .Differ = .Differ Or FileDifferences.eNewer
                                        Case 1
                                            .Differ = .Differ Or FileDifferences.eOlder
                                    End Select
                                End If
GetAttrDiff:
                                ' Attribute and encryption checks are skipped when either side is
                                ' FTP.
                                If Not CurJobItem.Roots(iRoot).IsFtp AndAlso Not CurJobItem.Roots(iSrc).IsFtp Then
                                    Dim bIgnoreHiddenSystemAttrDiff As Boolean = CBool(CurJobItem.Rules(ActnRuleNum).Flags2 And FileActionFlags2.eIgnoreHiddenSystemOnFolders)
                                    ' For the two mirror methods with eExcludeAttr, a path lacking
                                    ' the compressed bit is flagged. Without eExcludeAttr, and
                                    ' unless compressed attributes or hidden and system bits on
                                    ' folders are ignored, a compressed path is flagged.
                                    If (CurJobItem.Rules(ActnRuleNum).Method = RuleMethods.eMirrorSourceToDest) OrElse (CurJobItem.Rules(ActnRuleNum).Method = RuleMethods.eMirrorDestToSource) Then
                                        'changed how ignorehiddensystemfolders works in old mirror methods, in the initial data Xfer job
                                        'the hiddens were already get created and set even though the new Ignore system and hidden on folders is off
                                        'the ignore system and hidden confirms the behavior of the old mirror methods, by ignoring these differences
                                        If CBool(CurJobItem.Rules(ActnRuleNum).Flags2 And FileActionFlags2.eExcludeAttr) Then
                                            If (.Attr And FileAttributes.FILE_ATTRIBUTE_COMPRESSED) = 0 Then .Differ = .Differ Or FileDifferences.eAttr
                                        ElseIf (CurJobItem.Rules(ActnRuleNum).Flags2 And FileActionFlags2.eIgnoreCompressedAttr) = 0 Then
                                            If CBool(CurJobItem.Rules(ActnRuleNum).Flags2 And FileActionFlags2.eIgnoreHiddenSystemOnFolders) Then
                                                bIgnoreHiddenSystemAttrDiff = True
                                            ElseIf CBool(.Attr And FileAttributes.FILE_ATTRIBUTE_COMPRESSED) Then
                                                .Differ = .Differ Or FileDifferences.eAttr
                                            End If
                                        End If
                                    End If

                                    ' Once the mirror check has set eAttr, the forced-attribute
                                    ' comparison is skipped.
                                    If (.Differ And FileDifferences.eAttr) = 0 Then
                                        If (.Attr And FileAttributes.FILE_ATTRIBUTE_DIRECTORY) Then
                                            ' Folder attributes are compared only when the rule's
                                            ' IncludeAttr has the directory bit, and then the
                                            ' folder force sets are used.
                                            If (CurJobItem.Rules(ActnRuleNum).IncludeAttr And FileAttributes.FILE_ATTRIBUTE_DIRECTORY) Then
                                                If (CurJobItem.Rules(ActnRuleNum).Flags And CuJobRuleFlags.eExForceAttr) Then
                                                    'compare and flag files to be copied because the files are different
                                                    If CompareAttr(CType(.Attr And Not (CurJobItem.Rules(ActnRuleNum).FolderForceAttrOn Or CurJobItem.Rules(ActnRuleNum).FolderForceAttrOff), FileAttributes), CType(Hist(iSrc).Attr And Not (CurJobItem.Rules(ActnRuleNum).FolderForceAttrOn Or CurJobItem.Rules(ActnRuleNum).FolderForceAttrOff), FileAttributes), False, bIgnoreHiddenSystemAttrDiff) Then
                                                        .Differ = .Differ Or FileDifferences.eAttr
                                                    End If
                                                Else
                                                    ' Compares this path with the attributes the source
                                                    ' would have after forcing. For example, source
                                                    ' Archive with ForceAttrOn ReadOnly and ForceAttrOff
                                                    ' Hidden gives Archive Or ReadOnly.
                                                    If CompareAttr(.Attr, CType((Hist(iSrc).Attr Or CurJobItem.Rules(ActnRuleNum).FolderForceAttrOn) And Not CurJobItem.Rules(ActnRuleNum).FolderForceAttrOff, FileAttributes), True, bIgnoreHiddenSystemAttrDiff) Then
                                                        .Differ = .Differ Or FileDifferences.eAttr
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If CurJobItem.Rules(ActnRuleNum).Flags And CuJobRuleFlags.eExForceAttr Then
                                                'compare and flag files to be copied because the files are different
                                                If CompareAttr(CType(.Attr And Not (CurJobItem.Rules(ActnRuleNum).ForceAttrOn Or CurJobItem.Rules(ActnRuleNum).ForceAttrOff), FileAttributes), CType(Hist(iSrc).Attr And Not (CurJobItem.Rules(ActnRuleNum).ForceAttrOn Or CurJobItem.Rules(ActnRuleNum).ForceAttrOff), FileAttributes), False, bIgnoreHiddenSystemAttrDiff) Then
                                                    .Differ = .Differ Or FileDifferences.eAttr
                                                End If
                                            Else
                                                If CompareAttr(.Attr, CType((Hist(iSrc).Attr Or CurJobItem.Rules(ActnRuleNum).ForceAttrOn) And Not CurJobItem.Rules(ActnRuleNum).ForceAttrOff, FileAttributes), True, bIgnoreHiddenSystemAttrDiff) Then
                                                    .Differ = .Differ Or FileDifferences.eAttr
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' If the source is encrypted, an unencrypted copy is flagged
                                    ' only when the source server and volume both report support.
                                    ' If the source is not encrypted, any encrypted copy is
                                    ' flagged.
                                    If (Hist(iSrc).Attr And FileAttributes.FILE_ATTRIBUTE_ENCRYPTED) Then
                                        'encrypted files can be any of the archive HistIDs (1,2,3,4) for WIN2000/XP NTFS.
                                        'only files (not folders) can be encrypted. Check the src path to determine if encryption is ON
                                        If ((.Attr And FileAttributes.FILE_ATTRIBUTE_ENCRYPTED) = 0) AndAlso (CurJobItem.Roots(iSrc).Server.IsWin2K And CurJobItem.Roots(iSrc).Volume.Encryption) Then .Differ = .Differ Or FileDifferences.eEncrypted
                                    ElseIf (.Attr And FileAttributes.FILE_ATTRIBUTE_ENCRYPTED) Then
                                        .Differ = .Differ Or FileDifferences.eEncrypted
                                    End If
                                End If
                                ' CompareCase decides whether name case matters for this pair. The
                                ' names are compared with <>, so case-only differences are found
                                ' only under binary Option Compare.
                                If CompareCase(iSrc, iRoot) Then
                                    If Hist(iSrc).FileName <> Hist(iRoot).FileName Then
                                        .Differ = .Differ Or FileDifferences.eCase
                                    End If
                                End If
                            End If
                        End If

                        ' DifferMask collects every path's flags, including flags set on passes
                        ' before a source restart.
                        DifferMask = DifferMask Or .Differ

                    End With
                End If
            Next DestIdx

            ' eMultChanges needs more than one changed path, a multi-way rule and at least one
            ' path with a history date.
            If iNumMatched > 1 AndAlso CurJobItem.Rules(ActnRuleNum).MultiWayRule Then
                'there was more than one path not reflecting the change in a path
                For DestIdx = 1 To CurJobItem.Rules(ActnRuleNum).NumDestRoots
                    iRoot = CurJobItem.Rules(ActnRuleNum)(DestIdx)
                    If Hist(iRoot).OrigDate Then MultiOrigDateFound = True
                Next
                If MultiOrigDateFound Then
                    If DifferMask And (FileDifferences.eNewer Or FileDifferences.eOlder Or FileDifferences.eAttr Or FileDifferences.eSecurity) Then
                        DifferMask = DifferMask Or FileDifferences.eMultChanges
                    End If
                End If
            End If
            ' A single-file trigger on a multi-way rule without saved history gets eMultChanges
            ' from any time, attribute or security difference. No count of changed paths is
            ' required here.
            If TriggerRequest.TriggerPathIdx >= 0 AndAlso Not TriggerRequest.IsFolderScan AndAlso CurJobItem.Rules(ActnRuleNum).MultiWayRule AndAlso CBool(TriggerRequest.Flags And FileTaskRequest.RequestFlags.eHistoryCheckSubDir) AndAlso Not CurJobItem.SavesHistory Then
                If DifferMask And (FileDifferences.eNewer Or FileDifferences.eOlder Or FileDifferences.eAttr Or FileDifferences.eSecurity) Then
                    DifferMask = DifferMask Or FileDifferences.eMultChanges
                End If
            End If

            'If the current file was not found on any path then this
            'folder will be flagged as being a mis-match when reporting
            'differences.
            'This flag will be used to reset the file list
            If ((iDirsNotFound = CurJobItem.Rules(ActnRuleNum).NumDestRoots) OrElse (iMatchedOnDateAttr = CurJobItem.Rules(ActnRuleNum).NumDestRoots)) AndAlso DirFound Then
                ' Stops descending when every destination lacked the folder, or when every one was
                ' skipped by the exclude-subfolders check.
                ActnFlags = ActnFlags And Not FileTaskRequest.FileActionsFlags.bDoSubFolders
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw 'this will allow call stack to be raised immediately
        End Try


    End Sub
#End Region

#Region "FILE HISTORY INITIALIZE"
    ''' <summary>
    ''' Marks the path's history as invalid and records why: eNoScanSubDir or eNotSelected. Flags
    ''' are ORed in, so earlier bits remain.
    ''' </summary>
    Private Sub InvalidateFileHistory(ByRef Index As Integer)

        Dim args As ActionPath.FileHistoryFlags
        With Hist(Index)
            .FileAction = SyncActions.eInvalid
            ' Len is non-zero only when a no-scan subfolder is set. The test is a prefix match, so
            ' the no-scan subfolder \Temp matches the current SubDir \Temp\Logs.
            If Len(CurJobItem.Roots(Index).NoScanSubDir) AndAlso Left(CurJobItem.SubDir, Len(CurJobItem.Roots(Index).NoScanSubDir)) = CurJobItem.Roots(Index).NoScanSubDir Then
                args = ActnPathRsltValues.eNoScanSubDir 'Into category 'A'
            Else
                args = ActnPathRsltValues.eNotSelected  'Into category 'A'
            End If
            .Flags = .Flags Or args
        End With
    End Sub
#End Region

#Region "START NEW DIRECTORY"
    ''' <summary>
    ''' Prepares the scan of a new folder and reads its file history. Returns True only when
    ''' ReadFileHistory completes. The steps repeat while a retry is requested and the status allows
    ''' it.
    ''' </summary>
    Private Function StartNewDirectory(ByVal FileSpec As String, ByVal TriggerRequest As FileTaskRequest) As Boolean
        Dim Rslt As Boolean
        Dim ErrMsg As String = ""
        Dim ErrRootIdx As Integer
        Dim hProc As Integer
        Dim bRetry As Boolean

        hProc = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.StartNewDirectory", -2)

        Do
            bRetry = False
            Try
                ' Reinitialize File system filters
                PurgeSelfGenFilters(False)
                ProcessDirsOnly = False
                cProgress.StartFolder(TriggerRequest)
                ' Paths are checked before history is read on every pass, retries included.
                CheckForInvalidPaths()

                ' ErrRootIdx is reset each pass; 0 means the failure is not tied to one path.
                ErrRootIdx = 0

                If SyncRunMode = SyncRunModes.eInformation Then
                    Dim NodeItem = CurJobItem.CurrentNodeItem(True, False)
                End If

                ' Continue Do jumps to the Loop Until test, and bRetry is False here. A canceling
                ' job therefore leaves the loop after the Finally block runs, and the function
                ' returns False without reading history.
                If IsJobCanceling(SyncStsTypes.eJobDone) Then Continue Do

                CurJobItem.CurrentNodeItem.ReadFileHistory(FileSpec, TriggerRequest)

                Rslt = True

            Catch Ex As Exception
                MELRADEX_AssertErrAttach(Ex, "", "")
                If ErrRootIdx > 0 Then
                    'If the bRetry flag was reset then the job will complete and log the mismatch error
                    If CurJobItem.RetryPath(ErrRootIdx) Then
                        cMELRADEX.MELRADEX_ErrClear()
                        cMELRADEX.cMELRADEXLog.InsertMsg("Routine will be retried. ", True, True)
                        bRetry = True
                        Continue Do
                    End If
                End If
                If Len(ErrMsg) = 0 Then
                    ErrMsg = MELRADEX_Msg(ZendaTec.ErrorCodes.eInvFileProcFailed)
                End If

                ' A failure not tied to a valid path index aborts the relation and cancels the
                ' whole job.
                If ErrRootIdx = 0 OrElse ErrRootIdx > CurJobItem.Roots.Count Then

                    cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.eNormalErr, DorleTra.MELRADEXCommon.EventCategory.eActionAlert, MELRADEX_Msg(MELRADEXEnumLib.ErrorCodes.eInvFileProcFailed4), #1/1/1900#, MELRADEX_Msg(ZendaTec.ErrorCodes.eInvFileProcFailed1, CurJobItem.SubDir), False, "", False, 0, 0, CurJobItem.Id, False, True, -1, -1, 0, CurJobItem.SubDir, MFTEnums.AlertFilter_FilterTypes.eNotSet)
                    JobSet.RelationAborted = True
                    cSyncWatch.CancelJob(SyncStsTypes.eJobDone)

                    cProgress.SendStatus()
                Else
                    cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.eError, DorleTra.MELRADEXCommon.EventCategory.eFolderAlert, ErrMsg & " " & MELRADEX_Msg(MELRADEXEnumLib.ErrorCodes.eMsgHasBeenAutoCorrected4), #1/1/1900#, CurJobItem.Roots(ErrRootIdx).Path & CurJobItem.SubDir, False, CurJobItem.Roots(ErrRootIdx).ComServiceName, False, 0, 0, CurJobItem.Id, False, True, -1, CurJobItem.Roots(ErrRootIdx).PathNum, CurJobItem.CurrentNodeItem(True, True), CurJobItem.Roots(ErrRootIdx)(False) & CurJobItem.SubDir, MFTEnums.AlertFilter_FilterTypes.eSubDirAcessed)
                    If cMELRADEX.MELRADEXErr_Number = DorleTra.MELRADEXCommon.ErrorCodes.eInsufficientRights OrElse cMELRADEX.MELRADEXErr_Number = DorleTra.MELRADEXCommon.ErrorCodes.ePathError OrElse cMELRADEX.MELRADEXErr_Number = DorleTra.MELRADEXCommon.ErrorCodes.eSourcePathFound Then
                        If cSyncCommon.SyncStatus < SyncStsTypes.eJobDone Then cSyncCommon.SyncStatus = SyncStsTypes.eFailDone
                        bRetry = False
                    Else
                        If CurJobItem.SavesHistory Then
                            If cSyncCommon.SyncStatus < SyncStsTypes.eJobDone Then cSyncCommon.SyncStatus = SyncStsTypes.eFailDone
                            bRetry = False
                        Else
                            Hist(ErrRootIdx).Flags = Hist(ErrRootIdx).Flags Or 1
                            Hist(ErrRootIdx).DirAction = SyncActions.eInvalid

                            If cSyncCommon.SyncStatus = SyncStsTypes.eRunning Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Routine will be retried. ", True, True)
                                bRetry = True
                                Continue Do
                            End If
                        End If
                    End If
                End If
            Finally
                ' This runs after every pass, including one left through Continue Do. Once the
                ' status is eFailDone or beyond, the folder is counted as skipped and any retry
                ' requested in the Catch block is cancelled.
                If cSyncCommon.SyncStatus >= SyncStsTypes.eFailDone Then

                    FoldersSkipped += 1
                    bRetry = False
                End If
            End Try

        Loop Until bRetry = False

        cMELRADEX.MELRADEX_RoutinePop(hProc)
        Return Rslt
    End Function
#End Region

End Module
