' Walks one folder of a node for a sync, one file name at a time. ReadFileHistory lists the folder
' on every valid root in parallel through ReadAllRoots and ListRootFolder. It joins each entry
' with the node's FileActions and FileHistory rows and adds entries that only the history knows.
' The results go into a sorted file list, and folders also go into a folder list for the folder
' pass. NextFile then drops the group it returned last time and gathers the next run of entries
' sharing one upper-cased name. It fills roots that lack the name and publishes the result through
' Globals, the per-root Hist array and m_CacheByPath. CacheSortKey makes a name's entries sort
' next to each other, which is what lets NextFile find a group by reading from the head of the
' list. BrowseFolderContents reuses the same root listing to answer browse and version commands.
Imports ZendaTec.ActionPath
Imports ZendaTec.FileTaskRequest
Imports SyncCommonLib.SyncCommon
Imports System.Security.AccessControl
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib
Imports ZendaTec
Imports MELRADEXDBLib4

Partial Friend Class NodeItem
    Implements IDisposable


#Region "IEnumerator"

    ''' <summary>
    ''' Returns True once the next name's state sits in Globals, Hist and m_CacheByPath. It returns
    ''' False, the function's default value, when the list is missing or used up, after an abort, or
    ''' after an exception. The list and its saved index are chosen by Globals.ProcessDirsOnly, so
    ''' the file pass and the folder pass keep separate positions.
    ''' </summary>
    Public Function NextFile() As Boolean
        Dim Proc As Integer = 0
        Dim sFirst As String = ""

        Dim ListToProcess As SortedList(Of String, CacheEntry) = Nothing
        Dim iList As Integer
        Dim bFoundOne As Boolean
        Dim CE As CacheEntry
        ' LastCE is set during the scan and read again when each archive root's Hist is built, so
        ' it lives outside the loop body.
        Dim LastCE As CacheEntry = Nothing
        Dim iRoot As Integer

        Try
            Proc = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".NextFile", -2)

            ' m_IdxFile and m_IdxFolder hold how many entries the previous call returned. Those
            ' entries are removed at the top of the loop, not when they are returned, so the
            ' entries of the name last handed out stay in the list until the next call.
            If Globals.ProcessDirsOnly = True Then
                ListToProcess = m_FolderList
                iList = m_IdxFolder
            Else
                ListToProcess = m_FileList
                iList = m_IdxFile
            End If

' NewCache is where a group is skipped. The local iList still holds that group's size, so the
' removal step at the top of the loop discards the group before the next name is read.
NewCache:
            Do
                ' Every per-name output is reset here, so values from the previous name cannot
                ' carry into this one. AllDirPaths starts True, and only a non-folder entry that
                ' is present on a root clears it.
                bFoundOne = False
                Globals.ActnFileActionsRow = Nothing
                Globals.DirFound = False
                Globals.AllDirPaths = True
                Globals.AllDestPaths = False
                Globals.ActnFlags = 0
                Globals.ActnFileName = ""
                Dim dirAction As SyncActions
                Dim sArchiveFileName As String = ""
                Globals.HistoricalFileName = ""
                Globals.ActnArchiveVersion = 0
                Globals.ActnRuleNum = 0
                Globals.ActnMethod = 0
                LastCE = Nothing

                If ListToProcess IsNot Nothing Then
                    If ListToProcess.Count > 0 Then

                        ' Example: if the last call returned three entries, for one name on three
                        ' roots, iList is 3 and the first three sorted entries are removed.
                        For ij = 0 To iList - 1
                            ListToProcess.RemoveAt(0)
                        Next

                        ' If the removal empties the list, execution falls through to the Exit
                        ' Function below and NextFile returns False, which ends the walk.
                        If ListToProcess.Count = 0 Then
                            ListToProcess.TrimExcess()
                        Else

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} items remaining to process, {1:n0} FileActions rows in memory, {2:n0} Nodes rows in memory. ", ListToProcess.Count, cSyncDBAccess.Tables.FileActions.Rows.Count, cSyncDBAccess.Tables.Nodes.Rows.Count), True, True)

' NextCache restarts the scan of the current group without removing anything. It is used after a
' history copy has been added, so the new entry is read together with the rest of the group.
NextCache:

                            ' Roots are indexed from 1. Hist is reset from HistX and m_CacheByPath
                            ' is cleared for every root, so a root with no entry in this group
                            ' still holds Nothing after the scan and is filled in below.
                            For iRoot = 1 To Globals.CurJobItem.Roots.Count
                                Hist(iRoot) = HistX
                                m_CacheByPath(iRoot) = Nothing
                            Next
                            Dim Ce1 As CacheEntry

                            ' The scan runs from the head of the list while the upper-cased name
                            ' matches the first entry's. Because every key begins with that name,
                            ' a name's entries on all roots are adjacent. Exit For leaves iList at
                            ' the index of the first other name, and a full pass leaves it at
                            ' Count, so either way iList equals the group size.
                            For iList = 0 To ListToProcess.Count - 1
                                CE = ListToProcess.Values(iList)
                                Ce1 = CE
                                If iList = 0 Then
                                    sFirst = Ce1.FileName.ToUpperInvariant
                                    sArchiveFileName = Ce1.FileName
                                Else
                                    If Ce1.FileName.ToUpperInvariant <> sFirst Then
                                        Exit For
                                    End If
                                End If

                                ' Rows that were deleted or detached after ReadFileHistory
                                ' attached them are dropped, so nothing below reads a dead row.
                                If Ce1.FileActionsRow IsNot Nothing Then
                                    With Ce1.FileActionsRow
                                        If .RowState = DataRowState.Deleted OrElse .RowState = DataRowState.Detached Then
                                            Ce1.FileActionsRow = Nothing
                                        End If

                                    End With
                                End If

                                If Ce1.FileHistoryRow IsNot Nothing Then
                                    With Ce1.FileHistoryRow
                                        If .RowState = DataRowState.Deleted OrElse .RowState = DataRowState.Detached Then
                                            Ce1.FileHistoryRow = Nothing
                                        End If

                                    End With
                                End If

                                ' A zero create date marks an entry built only from the history,
                                ' not found on its root. Such an entry can still set DirFound and
                                ' the action name, but it cannot set bFoundOne or clear
                                ' AllDirPaths.
                                If Ce1.CreateDate <> 0 Then
                                    bFoundOne = True
                                    If (Ce1.Attr And FileAttributes.Directory) <> 0 Then
                                        Globals.DirFound = True
                                    Else
                                        Globals.AllDirPaths = False
                                    End If
                                Else
                                    If CType(Ce1.Attr, FileAttributes) And FileAttributes.Directory Then
                                        Globals.DirFound = True
                                        If Len(Globals.ActnFileName) = 0 Then Globals.ActnFileName = Ce1.FileName
                                    End If
                                End If
                                ' Only the first entry of each root in the group becomes that
                                ' root's cache entry. Because the current copy's key sorts before
                                ' the keys of its archive versions, that first entry is the
                                ' current copy whenever one exists.
                                If m_CacheByPath(Ce1.IdxRoot) Is Nothing Then
                                    m_CacheByPath(Ce1.IdxRoot) = New CacheEntryForRoot
                                    m_CacheByPath(Ce1.IdxRoot).CacheEntry = CE
                                End If

                                ''''''''''''''''''''' For Archive Roots Only: Logic to preserve values for the latest non-archive entry with non-deleted file action info
                                If Globals.CurJobItem.Roots(Ce1.IdxRoot).IsArchiveRoot Then
                                    ' Outside a restore, an archive root's current copy that has a
                                    ' history row and an alter date becomes LastCE. Every later
                                    ' archive-root entry in the group that does not meet this test
                                    ' copies LastCE's action, rows and original values.
                                    If Ce1.ArchiveType = 0 AndAlso SyncRunMode <> SyncRunModes.RestoreFiles AndAlso Ce1.FileHistoryRow IsNot Nothing AndAlso Ce1.AlterDate <> 0 Then
                                        LastCE = CE
                                    Else
                                        If LastCE IsNot Nothing Then
                                            'Saves history for last non-archive version, as well as latest file action, etc.
                                            Ce1.FileAction = LastCE.FileAction
                                            Ce1.FileActionsRow = LastCE.FileActionsRow
                                            Ce1.FileHistoryRow = LastCE.FileHistoryRow
                                            Ce1.OrigAttr = LastCE.OrigAttr
                                            Ce1.OrigDate = LastCE.OrigDate
                                            Ce1.OrigDirAction = LastCE.OrigDirAction
                                            Ce1.OrigFileAction = LastCE.OrigFileAction
                                        End If
                                        ' ArchiveVersions starts with eleven slots (ReDim to 10)
                                        ' and grows by ten whenever the count reaches its upper
                                        ' bound. Example: at the tenth version NumArchiveVersions
                                        ' is 10, equal to UBound 10, so the array becomes 0..20
                                        ' and the version is stored in slot 9.
                                        If m_CacheByPath(Ce1.IdxRoot).ArchiveVersions Is Nothing Then
                                            ReDim m_CacheByPath(Ce1.IdxRoot).ArchiveVersions(10)
                                        End If
                                        ' Only entries with a positive version are counted. The
                                        ' count is raised before the store, so the nth version of
                                        ' a root goes to index n-1.
                                        If Ce1.ArchVersion > 0 Then
                                            m_CacheByPath(Ce1.IdxRoot).NumArchiveVersions += 1
                                            If m_CacheByPath(Ce1.IdxRoot).NumArchiveVersions >= UBound(m_CacheByPath(Ce1.IdxRoot).ArchiveVersions) Then
                                                ReDim Preserve m_CacheByPath(Ce1.IdxRoot).ArchiveVersions(m_CacheByPath(Ce1.IdxRoot).NumArchiveVersions + 10)
                                            End If
                                            m_CacheByPath(Ce1.IdxRoot).ArchiveVersions(m_CacheByPath(Ce1.IdxRoot).NumArchiveVersions - 1) = CE
                                        End If
                                    End If
                                End If

                                'Running truth is stored in the Hist array, which eventually gets used to update the FileHistory table with values applicable to the end of the sync job.
                                Hist(Ce1.IdxRoot).AccessDate = Ce1.AccessDate
                                Hist(Ce1.IdxRoot).AlterDate = Ce1.AlterDate
                                Hist(Ce1.IdxRoot).ArchiveType = Ce1.ArchiveType
                                ' Once Hist holds the Encrypted bit for a root, later entries of
                                ' that root in the group keep it, even when their own attributes
                                ' lack it.
                                If CType(Hist(Ce1.IdxRoot).Attr, FileAttributes) And FileAttributes.Encrypted Then
                                    Hist(Ce1.IdxRoot).Attr = CType(Ce1.Attr, FileAttributes) Or FileAttributes.Encrypted
                                Else
                                    Hist(Ce1.IdxRoot).Attr = Ce1.Attr
                                End If
                                Hist(Ce1.IdxRoot).CreateDate = Ce1.CreateDate
                                Hist(Ce1.IdxRoot).EntryCreateTime = Ce1.EntryCreateTime
                                ' The first history row found for a root is kept; later entries of
                                ' the same root do not replace it.
                                If Hist(Ce1.IdxRoot).FileHistoryRow Is Nothing Then
                                    Hist(Ce1.IdxRoot).FileHistoryRow = Ce1.FileHistoryRow
                                End If

                                Hist(Ce1.IdxRoot).FileName = Ce1.FileName
                                Hist(Ce1.IdxRoot).FileSize = Ce1.FileSize
                                Hist(Ce1.IdxRoot).Flags = Ce1.HistFlags
                                Hist(Ce1.IdxRoot).OrigAttr = Ce1.OrigAttr
                                Hist(Ce1.IdxRoot).OrigDate = Ce1.OrigDate
                                ' A next release date is carried only for an entry that no rule
                                ' matched. Otherwise Hist gets the same fixed date the code uses
                                ' for none everywhere else here.
                                If Ce1.RuleNumber = 0 AndAlso Ce1.NextRelDate <> #1/1/1900# Then
                                    Hist(Ce1.IdxRoot).NextRelDate = Ce1.NextRelDate
                                Else
                                    Hist(Ce1.IdxRoot).NextRelDate = #1/1/1900#
                                End If
                                ' The first nonzero rule number in the group fixes the action's
                                ' rule, and that rule's method is read from m_Relation.Rules.
                                ' Later rule numbers in the scan do not change it.
                                If Globals.ActnRuleNum = 0 AndAlso Ce1.RuleNumber <> 0 Then
                                    Globals.ActnRuleNum = Ce1.RuleNumber
                                    Globals.ActnMethod = m_Relation.Rules(Globals.ActnRuleNum).Method
                                End If

                                ' ActnFlags collects every entry's flags by OR, while the archive
                                ' version is taken from the first entry that has a nonzero one.
                                Globals.ActnFlags = Globals.ActnFlags Or Ce1.ActnFlags
                                If Globals.ActnArchiveVersion = 0 Then Globals.ActnArchiveVersion = Ce1.ArchVersion

                                '' Hist gets its values from the File Actions table
                                If Ce1.FileActionsRow IsNot Nothing Then
                                    ' The last entry with a FileActions row sets
                                    ' ActnFileActionsRow. In a restore, that row's flags, rule,
                                    ' method and save-history setting replace what the scan has
                                    ' gathered so far. A current copy (archive type 0) also takes
                                    ' the row's archive version.
                                    Globals.ActnFileActionsRow = Ce1.FileActionsRow
                                    Hist(Ce1.IdxRoot).ArchiveSelVer = Globals.ActnFileActionsRow.ArchiveVersion
                                    If SyncRunMode = SyncRunModes.RestoreFiles Then
                                        Globals.ActnFlags = CType(Globals.ActnFileActionsRow.Flags, FileActionsFlags)
                                        Globals.ActnRuleNum = Globals.ActnFileActionsRow.RuleNumber
                                        Globals.ActnMethod = CType(Globals.ActnFileActionsRow.Method, RuleMethods)
                                        Globals.ActnSaveHistory = Globals.ActnFileActionsRow.SaveHistory
                                        Globals.ActnArchiveVersion = Ce1.FileActionsRow.ArchiveVersion
                                        If Ce1.ArchiveType = 0 Then Ce1.ArchVersion = Globals.ActnArchiveVersion
                                    End If
                                    ' The action name comes from the first FileActions row seen
                                    ' and is also recorded as the historical name. This gives the
                                    ' stored name precedence over the names listed on disk, which
                                    ' may differ from it in letter case.
                                    If Len(Globals.ActnFileName) = 0 Then Globals.ActnFileName = Ce1.FileActionsRow.FileName : Globals.HistoricalFileName = Globals.ActnFileName
                                End If

                                '' To meet rule method for restores and handle Version rules
                                If Ce1.FileHistoryRow IsNot Nothing AndAlso SyncRunMode = SyncRunModes.RestoreFiles Then
                                    ' In a restore, the actions recorded at the last sync, not
                                    ' those of the current pass, decide which roots become sources
                                    ' and destinations below.
                                    Hist(Ce1.IdxRoot).DirAction = CType(Ce1.FileHistoryRow.DirAction, SyncActions)
                                    Hist(Ce1.IdxRoot).FileAction = CType(Ce1.FileHistoryRow.FileAction, SyncActions)
                                    Hist(Ce1.IdxRoot).OrigFileAction = CType(Ce1.FileHistoryRow.OrigFileAction, SyncActions)
                                    Hist(Ce1.IdxRoot).OrigDirAction = CType(Ce1.FileHistoryRow.OrigDirAction, SyncActions)
                                End If

                                ' In the folder pass, Hist takes the entry's own folder and file
                                ' actions, which SetHistory copied from the history row when one
                                ' existed.
                                If Globals.ProcessDirsOnly Then
                                    Hist(Ce1.IdxRoot).DirAction = Ce1.DirAction
                                    Hist(Ce1.IdxRoot).FileAction = Ce1.FileAction
                                End If
                                Hist(Ce1.IdxRoot).SecurityDescriptor = Ce1.SecurityDescriptor
                                ' A folder that has history and is met in the file pass is queued
                                ' for the folder pass. TryGetValue keeps Add from throwing on a
                                ' key that is already queued.
                                If Ce1.FileHistoryRow IsNot Nothing AndAlso (Ce1.Attr And FileAttributes.Directory) <> 0 AndAlso Not Globals.ProcessDirsOnly Then
                                    Dim ce2 As CacheEntry = Nothing
                                    Dim sKey As String = CacheSortKey(CE)
                                    If m_FolderList Is Nothing Then m_FolderList = New SortedList(Of String, CacheEntry)(256)
                                    If Not m_FolderList.TryGetValue(sKey, ce2) Then m_FolderList.Add(sKey, CE)
                                End If
                                Ce1 = Nothing
                            Next

                            ' In the folder pass, a group with nothing present on any root is
                            ' history only. A folder goes to DeleteFolderIfMissing, any other name
                            ' has its history deleted, and the group is skipped through NewCache,
                            ' where iList removes it.
                            If Not bFoundOne AndAlso Globals.ProcessDirsOnly Then
                                If Globals.DirFound Then
                                    DeleteFolderIfMissing()
                                    GoTo NewCache
                                Else
                                    Globals.DeleteDBHistory(False)
                                    GoTo NewCache
                                End If
                            End If

                            ' A group whose single entry became LastCE, a current copy on an
                            ' archive root with no other entries, returns nothing and is skipped.
                            If LastCE IsNot Nothing AndAlso iList = 1 Then GoTo NewCache

                            ' The group size is saved so the next call removes exactly these
                            ' entries. Filler entries added below increase it when they land
                            ' inside this group.
                            If Globals.ProcessDirsOnly Then
                                m_IdxFolder = iList
                            Else
                                m_IdxFile = iList
                            End If

                            If Len(Globals.ActnFileName) = 0 Then Globals.ActnFileName = sArchiveFileName

                            ' Example: a name that is a folder on one root and a file on another
                            ' leaves DirFound True and AllDirPaths False, so RecursionHaltPath is
                            ' set. A name that is a folder wherever it is present, or is present
                            ' nowhere, keeps AllDirPaths and gets AddDirPaths and
                            ' InheritDestSecInDir.
                            If Globals.AllDirPaths Then Globals.ActnFlags = Globals.ActnFlags Or FileActionsFlags.InheritDestSecInDir Or FileActionsFlags.AddDirPaths
                            If Globals.DirFound AndAlso Not Globals.AllDirPaths Then Globals.ActnFlags = Globals.ActnFlags Or FileActionsFlags.RecursionHaltPath
                            ' The folder pass returns only names that are folders on every root
                            ' where they are present and that carry no RecursionHaltPath flag; any
                            ' other name is skipped.
                            If Globals.ProcessDirsOnly Then
                                If Not (Globals.AllDirPaths AndAlso (Globals.ActnFlags And FileActionsFlags.RecursionHaltPath) = 0) Then GoTo NewCache
                            End If

                            ' In a restore, the FileActions row's rule, method and save-history
                            ' setting win. Its flags replace the gathered ones only for a file in
                            ' the file pass. A row with no rule but with ArchActiveDescendant set
                            ' is treated as rule 1.
                            If Globals.ActnFileActionsRow IsNot Nothing AndAlso SyncRunMode = SyncRunModes.RestoreFiles Then
                                Globals.AllDestPaths = False
                                Globals.ActnRuleNum = Globals.ActnFileActionsRow.RuleNumber
                                Globals.ActnMethod = CType(Globals.ActnFileActionsRow.Method, RuleMethods)
                                Globals.ActnSaveHistory = Globals.ActnFileActionsRow.SaveHistory
                                If Not Globals.ProcessDirsOnly AndAlso Not Globals.DirFound Then Globals.ActnFlags = CType(Globals.ActnFileActionsRow.Flags, FileActionsFlags)
                                If Globals.ActnRuleNum = 0 AndAlso CInt(Globals.ActnFlags And FileActionsFlags.ArchActiveDescendant) Then Globals.ActnRuleNum = 1 : Globals.ActnMethod = m_Relation.Rules(Globals.ActnRuleNum).Method
                            End If

                            ' Destinations is filled from index 1. iSrc stays 0 when no root turns
                            ' out to be a source.
                            Globals.NumDestinations = 0
                            Globals.iSrc = 0

                            ' Each root with no entry in this group gets a filler CacheEntry named
                            ' after the action, with the group's rule and FileActions row. It has
                            ' no create date, so it reads as absent from that root.
                            For iRoot = 1 To Globals.CurJobItem.Roots.Count
                                If m_CacheByPath(iRoot) Is Nothing Then
                                    m_CacheByPath(iRoot) = New CacheEntryForRoot
                                    m_CacheByPath(iRoot).CacheEntry = New CacheEntry
                                    With m_CacheByPath(iRoot).CacheEntry
                                        .FileName = Globals.ActnFileName
                                        .HistoricalFileName = ""
                                        .RuleNumber = Globals.ActnRuleNum
                                        .NextRelDate = #1/1/1900#
                                        .IdxRoot = iRoot
                                        .FileActionsRow = Globals.ActnFileActionsRow

                                        ' A history row is looked up only when there is an action
                                        ' row, using the row's FileId and this root's path number;
                                        ' the log notes when one is found.
                                        If .FileActionsRow IsNot Nothing AndAlso .FileHistoryRow Is Nothing Then
                                            .FileHistoryRow = GetHistoryRow(m_Relation.Id, .FileActionsRow.FileId, Globals.CurJobItem.Roots(iRoot).PathNum)
                                            If .FileHistoryRow IsNot Nothing AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileHistoryRow referenced for long file name for RootNumber={0}", .FileHistoryRow.RootNumber), True, True)
                                        End If

                                        Hist(iRoot).FileHistoryRow = .FileHistoryRow
                                    End With
                                    ' In the folder pass, an entry already queued under the same
                                    ' key is reused and refreshed with the group's name, rule and
                                    ' rows. Otherwise the filler is inserted, and because its key
                                    ' sorts inside the current group, m_IdxFolder grows by one so
                                    ' the next call removes it too.
                                    If Globals.ProcessDirsOnly Then
                                        Dim ce2 As CacheEntry = Nothing
                                        Dim sKey As String = CacheSortKey(m_CacheByPath(iRoot).CacheEntry)
                                        If m_FolderList.TryGetValue(sKey, ce2) Then
                                            m_CacheByPath(iRoot).CacheEntry = ce2
                                            With ce2
                                                .FileName = Globals.ActnFileName
                                                .HistoricalFileName = ""
                                                .RuleNumber = Globals.ActnRuleNum
                                                .IdxRoot = iRoot
                                                .FileActionsRow = Globals.ActnFileActionsRow
                                                If .FileActionsRow IsNot Nothing Then
                                                    .FileHistoryRow = cSyncDBAccess.Tables.FileHistory.FindByRelationIdFileIdRootNumber(m_Relation.Id, .FileActionsRow.FileId, m_Relation.Roots(.IdxRoot).PathNum)
                                                End If
                                            End With
                                        Else
                                            m_FolderList.Add(sKey, m_CacheByPath(iRoot).CacheEntry)
                                            m_IdxFolder += 1
                                        End If

                                    Else
                                        ' In the file pass, a name that is a folder wherever it is
                                        ' present gives the filler the Directory attribute, which
                                        ' AddListItem uses when deciding whether to queue it for
                                        ' the folder pass as well.
                                        If Globals.AllDirPaths Then
                                            m_CacheByPath(iRoot).CacheEntry.Attr = FileAttributes.Directory
                                        End If
                                        ' The counts are compared because AddListItem ignores a
                                        ' duplicate key. Only a real insert moves the saved index
                                        ' and the local group size, so a later jump to NewCache
                                        ' removes the filler along with the group.
                                        Dim kdx As Integer = m_FileList.Count
                                        AddListItem(m_CacheByPath(iRoot).CacheEntry, False)
                                        If m_FileList.Count > kdx Then
                                            m_IdxFile += 1
                                            iList += 1
                                        End If
                                    End If
                                End If

                                With m_CacheByPath(iRoot).CacheEntry
                                    If .RuleNumber = 0 Then .RuleNumber = Globals.ActnRuleNum
                                    If Len(.FileName) = 0 Then .FileName = Globals.ActnFileName
                                End With

                                ' When AllDirPaths holds, Hist marks the name as a folder on every
                                ' root, and the cache entry takes the same attributes so the two
                                ' agree.
                                With Hist(iRoot)
                                    If Globals.AllDirPaths Then
                                        .Attr = .Attr Or FileAttributes.Directory
                                        m_CacheByPath(iRoot).CacheEntry.Attr = .Attr
                                    End If

                                    If Len(.FileName) = 0 Then .FileName = Globals.ActnFileName
                                    ' A zero action means none was recorded, and KeepInSynch is
                                    ' used as the default.
                                    If .DirAction = 0 Then .DirAction = SyncActions.KeepInSynch
                                    If .FileAction = 0 Then .FileAction = SyncActions.KeepInSynch

                                    If m_Relation.Roots(iRoot).IsArchiveRoot Then
                                        ' On every archive root, Hist takes LastCE's history row,
                                        ' which belongs to the current copy.
                                        If LastCE IsNot Nothing Then .FileHistoryRow = LastCE.FileHistoryRow

                                        ' With a rule matched and a create date in Hist, an
                                        ' archive rule method marks the entry as
                                        ' ArchiveOutersection with the action's archive version.
                                        ' An entry with no alter date becomes KeepEntry instead
                                        ' and is stamped with the current UTC file time.
                                        If Globals.ActnRuleNum <> 0 AndAlso .CreateDate <> 0 Then

                                            Select Case Globals.ActnMethod
                                                Case RuleMethods.ArchAction, RuleMethods.ArchDelete, RuleMethods.ArchToBin
                                                    .ArchiveType = MELRADEXEnumLib.MELRADEXEnums.ArchInternalTypes.ArchiveOutersection
                                                    .ArchiveSelVer = Globals.ActnArchiveVersion

                                                    If .AlterDate = 0 Then
                                                        .ArchiveType = MELRADEXEnumLib.MELRADEXEnums.ArchInternalTypes.KeepEntry
                                                        .AlterDate = Date.UtcNow.ToFileTimeUtc

                                                    End If
                                            End Select

                                        End If

                                    End If

                                End With

                                ' In a restore or the folder pass, each root's Hist folder action
                                ' (for a folder) or file action sets the root's role. Copy-like
                                ' actions append the root to Destinations; archived, deleted,
                                ' out-of-criteria and replaced make it the source, and the last
                                ' such root wins. Example: CopyTo on root 1, Deleted on root 2 and
                                ' AddingDir on root 3 give NumDestinations 2, Destinations(1)=1,
                                ' Destinations(2)=3 and iSrc 2.
                                If SyncRunMode = SyncRunModes.RestoreFiles OrElse Globals.ProcessDirsOnly = True Then
                                    If Globals.DirFound Then
                                        dirAction = Hist(iRoot).DirAction
                                    Else
                                        dirAction = Hist(iRoot).FileAction
                                    End If

                                    Select Case dirAction
                                        Case SyncActions.AddingDir, SyncActions.CopyFrom, SyncActions.CopyTo, SyncActions.ArchTo, SyncActions.OverWriteFrom
                                            Globals.NumDestinations += 1
                                            Globals.Destinations(Globals.NumDestinations) = iRoot
                                        Case SyncActions.Archived, SyncActions.Deleted, SyncActions.NotInCriteria, SyncActions.Replaced
                                            Globals.iSrc = iRoot

                                    End Select
                                End If

                                ' Hist's flags are taken from the root's cache entry, replacing
                                ' the value the scan copied from the last entry of that root.
                                Hist(iRoot).Flags = m_CacheByPath(iRoot).CacheEntry.HistFlags

                                With m_Relation.Roots(iRoot)
                                    If .IsArchiveRoot Then
                                        ' ArchiveNewFile and ArchiveBuildAVInfo are called before
                                        ' the root's version fields used below are read:
                                        ' ArchiveSelVerIdx, ArchiveVersionInfo and
                                        ' ArchiveFileVerIdx.
                                        .ArchiveNewFile()
                                        .ArchiveBuildAVInfo()

                                        ' A negative ArchiveSelVerIdx means no archive version is
                                        ' selected for this name on this root.
                                        If .ArchiveSelVerIdx < 0 Then
                                            Select Case Globals.ActnMethod
                                                Case RuleMethods.ArchToBin, RuleMethods.ArchAction, RuleMethods.ArchDelete
                                                    ' For an archive rule on a folder with no versions
                                                    ' at all, the path of a version-1 HistoryCopy is
                                                    ' built. The root's file service is then asked to
                                                    ' set the entry's original attributes and creation
                                                    ' time on that path.
                                                    If .ArchiveVersionInfo.VersionCount = 0 AndAlso Globals.DirFound Then
                                                        Dim sFile As String = m_Relation.Roots(iRoot).Path & m_Relation.SubDir & ArchiveBuildName(m_CacheByPath(iRoot).CacheEntry.FileName, 1, ArchInternalTypes.HistoryCopy)
                                                        Dim SFR2 As New ZendaTec.MELRADEXFileRequest2
                                                        SFR2.NewAttributes = m_CacheByPath(iRoot).CacheEntry.OrigAttr
                                                        SFR2.NewCreationTime = m_CacheByPath(iRoot).CacheEntry.CreateDate
                                                        Dim FTR As New FileTaskRequest(1) With {.FileAction = FileTaskRequest.ActionRequests.SetMELRADEXFileInfo,
                                                                .ComServiceAccessName = m_Relation.Roots(iRoot).ComService.AccessName, .ComServerName = m_Relation.Roots(iRoot).ComService.ComServerName,
                                                                .JobDisplayId = Globals.ServiceSet.JobDisplayId}

                                                        With FTR.ActionPaths(0)
                                                            .ActionResult = ActionResults.Pending
                                                            .ComServiceAccessName = FTR.ComServiceAccessName
                                                            .ComServerName = FTR.ComServerName
                                                            .SuperOpenParams = SFR2
                                                            .FileName = sFile
                                                            ' The action path follows the root's settings:
                                                            ' change-journal use, directory hard links, FTP
                                                            ' details, server, agent registration and path
                                                            ' credentials are all passed on.
                                                            If m_Relation.Roots(iRoot).UseChangeJournal Then .Flags = .Flags Or ActionPath.ActionPathFlags.FromChangeJournal
                                                            If CInt(m_Relation.Roots(iRoot).Flags) And MELRADEXEnumLib.MFTEnums.RootPathFlags.DirectoryHardLinks Then .Flags = .Flags Or ActionPath.ActionPathFlags.DirectoryHardLinks
                                                            .IsFTP = m_Relation.Roots(iRoot).IsFtp
                                                            .FtpProperties = m_Relation.Roots(iRoot).FTPInfo
                                                            .RequiredPrivileges = m_Relation.Roots(iRoot).Server.PrivilegesNeeded
                                                            .ServerName = m_Relation.Roots(iRoot).Server.ServerName
                                                            .AgentReg1 = m_Relation.Roots(iRoot).AgentServer.AgentReg1S
                                                            .AgentReg2 = m_Relation.Roots(iRoot).AgentServer.AgentReg2S
                                                            .PathUserId = m_Relation.Roots(iRoot).PathUserId
                                                            .PathPassword = m_Relation.Roots(iRoot).PathPassword
                                                        End With

                                                        ' FTR is replaced by the service's reply. A thrown
                                                        ' exception or exception data in the reply is turned
                                                        ' into an Exception result, so the single check
                                                        ' below covers every failure.
                                                        FTR = m_Relation.Roots(iRoot).ComService.FileIOFileTaskRequest(FTR, True, Integer.MaxValue)
                                                        If FTR.ex IsNot Nothing Then
                                                            FTR.ActionPaths(0).ActionResult = ActionResults.Exception
                                                            FTR.ActionPaths(0).ResultExData = New DorleTra.MELRADEXExceptionData(FTR.ex)
                                                        ElseIf FTR.exData IsNot Nothing Then
                                                            FTR.ActionPaths(0).ActionResult = ActionResults.Exception
                                                            FTR.ActionPaths(0).ResultExData = FTR.exData
                                                        End If

                                                        ' Any result other than Completed aborts the walk.
                                                        ' The error is attached and logged for this root,
                                                        ' the job is cancelled, the relation is marked
                                                        ' aborted, and NextFile returns False after its
                                                        ' Finally block runs.
                                                        If FTR.ActionPaths(0).ActionResult <> ActionResults.Completed Then
                                                            cMELRADEX.MELRADEX_ErrAttach(0, , , , , , , , FTR.ActionPaths(0).ResultExData.CreateMELRADEXException(cMELRADEX), "")
                                                            Globals.cSyncCommon.LogEvent(EventSeverity.Exception, EventCategory.Archived, MELRADEX_Msg(4451), #1/1/1900#, sFile, , , , , , m_Relation.Id, , , -1, .PathNum, Me(True, True), "[" & .ComService.DisplayName(False) & "]" & sFile)
                                                            Globals.cSyncWatch.CancelJob(SyncStsTypes.Intact)
                                                            Globals.JobSet.RelationAborted = True
                                                            Exit Function
                                                        Else
                                                            Dim WFD As ZendaTec.MELRADEXFindDataMember = Nothing
                                                            Dim iRtn As Integer = m_Relation.Roots(iRoot).GetFindData(sFile, WFD, False)
                                                            ' A non-zero return from GetFindData is an error;
                                                            ' the job is cancelled, the relation marked
                                                            ' aborted and False returned.
                                                            If iRtn Then
                                                                cMELRADEX.MELRADEX_ErrAttach(0, , , , iRtn)
                                                                Globals.cSyncCommon.LogEvent(EventSeverity.Exception, EventCategory.Archived, "Error in GetFindData for new Archive record. ", #1/1/1900#, sFile, , , , , , m_Relation.Id, , , -1, .PathNum, Me(True, True), "[" & .ComService.DisplayName(False) & "]" & sFile)
                                                                Globals.cSyncWatch.CancelJob(SyncStsTypes.Intact)
                                                                Globals.JobSet.RelationAborted = True
                                                                Exit Function
                                                            End If
                                                            ' The history copy's find data becomes a new
                                                            ' HistoryCopy entry for this root. Its key sorts
                                                            ' after the root's current copy, inside the current
                                                            ' group, so the jump to NextCache rescans the group
                                                            ' from the head with the new entry included.
                                                            Dim NewCE As New CacheEntry
                                                            With NewCE

                                                                .AccessDate = WFD.ftLastAccessTime
                                                                .ActnFlags = 0
                                                                .AlterDate = WFD.ftLastWriteTime
                                                                .ArchiveType = ArchInternalTypes.HistoryCopy
                                                                .ArchVersion = 1    '' not actually stored for HistoryCopy records.
                                                                .Attr = WFD.dwFileAttributes
                                                                .CreateDate = WFD.ftCreationTime
                                                                .FileName = m_CacheByPath(iRoot).CacheEntry.FileName
                                                                .FileSize = 0&  '' Folder size is not stored here in historical copies.
                                                                .HistFlags = 0&
                                                                .HistoricalFileName = ""
                                                                .IdxRoot = iRoot
                                                                .OrigAttr = 0&  '' This field isn't used for historical copies since there is no chance to revert back to this record.
                                                                .OrigDate = 0&  '' This field isn't used for historical copies
                                                                .RuleNumber = Globals.ActnRuleNum
                                                                .NextRelDate = #1/1/1900#
                                                                .SecurityDescriptor = Nothing
                                                                ' The find data's security bytes are parsed into a
                                                                ' descriptor, which is flagged as a container when
                                                                ' the entry is a folder.
                                                                If WFD.Security IsNot Nothing Then
                                                                    .SecurityDescriptor = New CommonSecurityDescriptor(CBool(WFD.dwFileAttributes And FileAttributes.Directory), CBool(WFD.dwFileAttributes And FileAttributes.Directory), WFD.Security, 0)
                                                                End If

                                                            End With
                                                            AddListItem(NewCE, False)
                                                            GoTo NextCache
                                                        End If

                                                    End If
                                            End Select

                                            ' Without a selected version, the name still counts as
                                            ' a folder if the root's selected attributes say so,
                                            ' and Hist records the selected version number.
                                            Globals.DirFound = Globals.DirFound OrElse .ArchiveSelAttr And FileAttributes.Directory
                                            Hist(iRoot).ArchiveSelVer = .ArchiveSelVersionNum

                                            ' For an archive rule with neither a folder nor a file
                                            ' version to restore, the group is skipped, and
                                            ' NewCache removes it at once using iList.
                                            If (Globals.ActnMethod = RuleMethods.ArchAction OrElse Globals.ActnMethod = RuleMethods.ArchDelete OrElse Globals.ActnMethod = RuleMethods.ArchToBin) AndAlso Not (Globals.DirFound OrElse .ArchiveFileVerIdx >= 0) Then
                                                cMELRADEX.cMELRADEXLog.InsertMsg("Skipping archive file restore since no restore index was set.", True, True)
                                                GoTo NewCache
                                            End If
                                        Else
                                            ' With a version selected, CacheNext points at it, and
                                            ' Hist takes that version's dates, attributes, name,
                                            ' size and type, so the history update describes the
                                            ' chosen version. The Encrypted bit persists as it
                                            ' does above, flags are merged by OR, and a higher
                                            ' rule number on the version replaces the action's
                                            ' rule and method.
                                            .CacheNext = .ArchiveSelVerIdx
                                            Globals.ActnArchiveVersion = ArchiveVersionInfo(iRoot, .CacheNext).ArchVersion
                                            Hist(iRoot).AlterDate = ArchiveVersionInfo(iRoot, .CacheNext).AlterDate
                                            Hist(iRoot).CreateDate = ArchiveVersionInfo(iRoot, .CacheNext).CreateDate
                                            Hist(iRoot).AccessDate = ArchiveVersionInfo(iRoot, .CacheNext).AccessDate
                                            If CType(Hist(iRoot).Attr, FileAttributes) And FileAttributes.Encrypted Then
                                                Hist(iRoot).Attr = CType(ArchiveVersionInfo(iRoot, .CacheNext).Attr, FileAttributes) Or FileAttributes.Encrypted
                                            Else
                                                Hist(iRoot).Attr = ArchiveVersionInfo(iRoot, .CacheNext).Attr
                                            End If
                                            Hist(iRoot).OrigAttr = ArchiveVersionInfo(iRoot, .CacheNext).OrigAttr
                                            Hist(iRoot).OrigDate = ArchiveVersionInfo(iRoot, .CacheNext).OrigDate
                                            Globals.ActnFlags = Globals.ActnFlags Or ArchiveVersionInfo(iRoot, .CacheNext).ActnFlags
                                            Hist(iRoot).Flags = Hist(iRoot).Flags Or ArchiveVersionInfo(iRoot, .CacheNext).HistFlags
                                            Hist(iRoot).ArchiveSelVer = ArchiveVersionInfo(iRoot, .CacheNext).ArchVersion
                                            Hist(iRoot).ArchiveType = ArchiveVersionInfo(iRoot, .CacheNext).ArchiveType
                                            Hist(iRoot).FileName = ArchiveVersionInfo(iRoot, .CacheNext).FileName
                                            Hist(iRoot).FileSize = ArchiveVersionInfo(iRoot, .CacheNext).FileSize

                                            If ArchiveVersionInfo(iRoot, .CacheNext).RuleNumber > Globals.ActnRuleNum Then
                                                Globals.ActnRuleNum = ArchiveVersionInfo(iRoot, .CacheNext).RuleNumber
                                                Globals.ActnMethod = m_Relation.Rules(Globals.ActnRuleNum).Method
                                            End If
                                            Globals.ActnFlags = Globals.ActnFlags Or ArchiveVersionInfo(iRoot, .CacheNext).ActnFlags

                                            '' Get the file length from the newer version, if a newer version exists.
                                            '' This is because the length is displayed now as that of the newer file.
                                            If .ArchiveFileVerIdx >= 0 Then
                                                Hist(iRoot).FileSize = ArchiveVersionInfo(iRoot, .ArchiveFileVerIdx).FileSize
                                            End If
                                        End If
                                    End If
                                End With

                                ' This runs for every root after the archive handling: an ignored
                                ' or kept entry leaves Hist with no alter date for the history
                                ' update.
                                With Hist(iRoot)
                                    Select Case .ArchiveType
                                        Case ArchInternalTypes.IgnoreFile, ArchInternalTypes.KeepEntry
                                            .AlterDate = 0
                                    End Select
                                End With

                            Next

                            Exit Do

                        End If
                    End If
                End If
                ' This is reached only when the list is missing or empty after the removal, so
                ' NextFile returns False here.
                Exit Function
            Loop

            ' Outside a restore, the rule's method decides the action, and history is saved only
            ' when the relation saves history and the rule is a MultiWayRule. A restore keeps what
            ' the FileActions row supplied. No rule means NoRule and no history saving.
            If Globals.ActnRuleNum > 0 Then
                If SyncRunMode <> SyncRunModes.RestoreFiles Then
                    Globals.ActnMethod = m_Relation.Rules(Globals.ActnRuleNum).Method
                    Globals.ActnSaveHistory = m_Relation.SavesHistory AndAlso m_Relation.Rules(Globals.ActnRuleNum).MultiWayRule
                End If
            Else
                Globals.ActnMethod = RuleMethods.NoRule
                Globals.ActnSaveHistory = False
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Returning next file={0}, DirFound={1}, AddDirPaths={2}, NodeId={3}, ActnFlags={4}, ListToProcess.Count={5}",
                    Globals.ActnFileName, Globals.DirFound, Globals.AllDirPaths, m_NodeId, Globals.ActnFlags.ToString, ListToProcess.Count), True, True)
            End If
            ' A directory's missing Hist history row is filled from CacheEntryByRoot whether or not
            ' the log is active.
            If Globals.DirFound Then
                ' F1 to F4 only build the log line. F4 joins the FileActions FileId with the
                ' FileHistory FileId in parentheses, for example 42(42).
                Dim F1, F2, F3, F4 As String
                For iRoot = 1 To Globals.CurJobItem.Roots.Count
                    If CacheEntryByRoot(iRoot) Is Nothing Then
                        F1 = "(Nothing)" : F2 = "(Nothing)" : F3 = "(Nothing)" : F4 = ""
                    Else
                        F1 = "Present"
                        If CacheEntryByRoot(iRoot).FileActionsRow Is Nothing Then
                            F2 = "(Nothing)"
                            F4 = ""
                        Else
                            F2 = "Present"
                            F4 = CacheEntryByRoot(iRoot).FileActionsRow.FileId
                        End If
                        If CacheEntryByRoot(iRoot).FileHistoryRow Is Nothing Then
                            F3 = "(Nothing)"
                        Else
                            F3 = "Present" : F4 = F4 & "(" & CacheEntryByRoot(iRoot).FileHistoryRow.FileId & ")"
                            If Hist(iRoot).FileHistoryRow Is Nothing Then
                                Hist(iRoot).FileHistoryRow = CacheEntryByRoot(iRoot).FileHistoryRow
                                F3 &= "-Forced into Hist array"
                            End If
                        End If

                    End If
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Root Idx={0}, CacheEntryByRoot={1}, FileActionsRow={2}, FileHistoryRow={3}, FileId={4}", iRoot, F1, F2, F3, F4), True, True)
                Next
            End If

            Return True

        Catch ex As Exception
            ' Any exception switches on debug mode, cancels the job and marks the relation
            ' aborted. It then logs the roots' state and every queued entry, and NextFile returns
            ' False.
            cMELRADEX.DebugMode = True
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
            Globals.cSyncWatch.CancelJob(SyncStsTypes.Intact)
            Globals.JobSet.RelationAborted = True
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CurJobItem Is m_Relation={0}", Globals.CurJobItem Is m_Relation), True, True)
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CurJobItem.Roots Is Nothing={0}", Globals.CurJobItem.Roots Is Nothing), True, True)
            If ListToProcess IsNot Nothing Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ListToProcess.count={0}", ListToProcess.Count), True, True)
                For Each CE In ListToProcess.Values
                    cMELRADEX.cMELRADEXLog.InsertMsg(CE.ToString, True, True)
                Next
            End If
        Finally
            ' This runs on every exit, including the early returns, so the node count and last
            ' access time are refreshed each time.
            UpdateNodeCount()
            m_LastAccess = DateTime.UtcNow
            cMELRADEX.MELRADEX_RoutinePop(Proc)
        End Try

    End Function
#End Region

#Region "Folder contents"

    ''' <summary>
    ''' Reads the folder for NextFile: the entries that match FileSpec and the rules on each valid
    ''' root (the roots are read at the same time), each with its FileActions and FileHistory rows,
    ''' and, for each root, the entries that only the history still knows, with no create date, so
    ''' that their deletion is processed. Folders also go to the list of the folder pass. The first
    ''' error of a root's read is thrown once every read has ended.
    ''' </summary>
    Friend Sub ReadFileHistory(ByVal FileSpec As String, ByVal TriggerRequest As FileTaskRequest)
        Dim Proc As Integer
        Try
            Proc = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReadFileHistory " & FileSpec, -2)
            ' Under m_FileListLock, the file list is replaced, the folder list is dropped and both
            ' indexes are zeroed, so NextFile starts a fresh walk. AddListItem recreates the
            ' folder list when the first folder arrives.
            m_FileListLock.WaitOne()
            m_FileList = New SortedList(Of String, CacheEntry)(256)
            m_FolderList = Nothing
            m_IdxFile = 0
            m_IdxFolder = 0
            m_FileListLock.ReleaseMutex()

            'The FileActions rows of the folder by file name, with their FileHistory rows loaded.
            Dim ActionRows As New Dictionary(Of String, SyncDBLib.DBTables.FileActionsRow)(StringComparer.OrdinalIgnoreCase)
            ' The node's FileActions and FileHistory rows are loaded only when the value read
            ' through Me(False, False) is above zero; otherwise no entry carries history rows.
            If Me(False, False) > 0 Then
                Dim Names As String() = {"@RelationId", "@NodeId"}
                Dim Values As Object() = {m_Relation.Id, m_NodeId}
                ' Jet takes positional ? markers and other providers take the named @ parameters;
                ' the same Names and Values arrays serve both.
                If cAdoNet.IsJet Then
                    cAdoNet.FillDataTable("Select * from FileActions Where RelationId=? And NodeId=?", Nothing, CommandType.Text, 600, Values, Names, True, cSyncDBAccess.Tables.FileActions, 0, Nothing, Nothing, False)
                    cAdoNet.FillDataTable("Select * from FileHistory Where RelationId=? And NodeId=?", Nothing, CommandType.Text, 600, Values, Names, True, cSyncDBAccess.Tables.FileHistory, 0, Nothing, Nothing, False)
                Else
                    cAdoNet.FillDataTable("Select * from FileActions Where RelationId=@RelationId And NodeId=@NodeId", Nothing, CommandType.Text, 600, Values, Names, True, cSyncDBAccess.Tables.FileActions, 0, Nothing, Nothing, False)
                    cAdoNet.FillDataTable("Select * from FileHistory Where RelationId=@RelationId And NodeId=@NodeId", Nothing, CommandType.Text, 600, Values, Names, True, cSyncDBAccess.Tables.FileHistory, 0, Nothing, Nothing, False)
                End If
                ' The shared tables can hold rows of other relations and nodes, so rows are
                ' filtered again and deleted ones skipped. A FileSpec of * takes every row, any
                ' other FileSpec only the row with that exact name, ignoring case. A second row
                ' with the same name replaces the first in the dictionary.
                For Each Row As SyncDBLib.DBTables.FileActionsRow In cSyncDBAccess.Tables.FileActions.Rows
                    If Row.RowState <> DataRowState.Deleted AndAlso Row.RelationId = m_Relation.Id AndAlso Row.NodeId = m_NodeId AndAlso
                            (FileSpec = "*" OrElse String.Equals(Row.FileName, FileSpec, StringComparison.OrdinalIgnoreCase)) Then
                        ActionRows(Row.FileName) = Row
                    End If
                Next
            End If

            ' SeenNames collects, across the parallel root reads, each root-and-name pair that was
            ' listed, such as 2|report.txt. History-only entries are then built only where a root
            ' lacked the name.
            Dim SeenNames As New Concurrent.ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
            ReadAllRoots(Sub(IdxRoot) ReadRootFolder(IdxRoot, FileSpec, ActionRows, SeenNames), False)

            'Entries the history knows on a root where they were not found.
            For Each Row As SyncDBLib.DBTables.FileActionsRow In ActionRows.Values
                For IdxRoot As Integer = 1 To m_Relation.Roots.Count
                    ' Invalid roots, pairs already seen and roots with no FileHistory row for the
                    ' file are all skipped. The entry built here has no create date, so NextFile
                    ' treats it as missing on disk.
                    If Not m_Relation.Roots(IdxRoot).IsValid OrElse SeenNames.ContainsKey(IdxRoot & "|" & Row.FileName) Then Continue For
                    Dim HistRow As SyncDBLib.DBTables.FileHistoryRow = GetHistoryRow(m_Relation.Id, Row.FileId, m_Relation.Roots(IdxRoot).PathNum)
                    If HistRow Is Nothing Then Continue For
                    Dim CE As New CacheEntry With {.FileName = Row.FileName, .HistoricalFileName = "", .IdxRoot = IdxRoot, .Attr = CType(HistRow.Attributes, FileAttributes),
                        .RuleNumber = Row.RuleNumber, .NextRelDate = #1/1/1900#, .EntryCreateTime = Date.UtcNow, .ActnFlags = CType(Row.Flags, FileTaskRequest.FileActionsFlags)}
                    SetHistory(CE, Row, HistRow)
                    AddListItem(CE, False)
                Next
            Next
            ' Only a full folder read, with FileSpec *, also reads the node records and adds the
            ' missing folders.
            If FileSpec = "*" Then
                ReadNodesForFolderContents()
                AddMissingFolders()
            End If
            UpdateNodeCount()
        Catch ex As Exception
            ' The error is attached to the routine's error record and rethrown to the caller.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            m_LastAccess = Date.UtcNow
            cMELRADEX.MELRADEX_RoutinePop(Proc)
        End Try
    End Sub

    ''' <summary>
    ''' Runs Reader for each valid root of the job at the same time (one reader a root, as a browse
    ''' when Browse) and waits for all of them; the first error of a root's read is thrown then.
    ''' </summary>
    Private Sub ReadAllRoots(ByVal Reader As Action(Of Integer), ByVal Browse As Boolean)
        ' m_ReadFolderNumBusy starts at 1 as a hold. Each started read adds one, and the decrement
        ' after the loop removes the hold, so the completion event cannot be set before every read
        ' has been started. Example: two valid roots raise the count to 3 and the decrement leaves
        ' 2; with no valid root it drops to 0 and the event is set at once.
        m_ReadFolderContentResults = New List(Of ReadFolderReq)
        m_ReadFolderContentsComplete.Reset()
        m_ReadFolderNumBusy = 1
        For IdxRoot As Integer = 1 To m_Relation.Roots.Count
            If Not m_Relation.Roots(IdxRoot).IsValid Then Continue For
            ' The index is copied on each pass so each lambda calls Reader with its own root index
            ' rather than the loop variable's later value.
            Dim Idx As Integer = IdxRoot
            Dim Req As New ReadFolderReq With {.Root = m_Relation.Roots(IdxRoot)}
            ' Clearing the root's previous error first keeps an exception from an earlier read
            ' from being thrown after this one.
            Req.Root.ReadFolderException = Nothing
            m_ReadFolderContentResults.Add(Req)
            Threading.Interlocked.Increment(m_ReadFolderNumBusy)
            If Browse Then
                Req.AsyncBrowseObj = New RootPathItem.AsyncBrowseFolderContents(Sub() Reader(Idx))
                Req.ASyncResult = Req.AsyncBrowseObj.BeginInvoke(AddressOf CompleteBrowseFolderContents, Req)
            Else
                Req.AsyncObj = New RootPathItem.AsyncReadFolderContents(Sub() Reader(Idx))
                Req.ASyncResult = Req.AsyncObj.BeginInvoke(AddressOf CompleteReadFolderContents, Req)
            End If
        Next
        If Threading.Interlocked.Decrement(m_ReadFolderNumBusy) = 0 Then m_ReadFolderContentsComplete.Set()
        m_ReadFolderContentsComplete.WaitOne()
        ' Errors are checked in root order after every read has ended, so the exception of the
        ' first failing root is thrown and any others are dropped.
        For Each Req As ReadFolderReq In m_ReadFolderContentResults
            If Req.Root.ReadFolderException IsNot Nothing Then Throw Req.Root.ReadFolderException
        Next
    End Sub

    ''' <summary>
    ''' Adds each entry of this folder on the root IdxRoot that matches FileSpec and the rules to
    ''' the lists, with its rows of the history.
    ''' </summary>
    Private Sub ReadRootFolder(ByVal IdxRoot As Integer, ByVal FileSpec As String, ByVal ActionRows As Dictionary(Of String, SyncDBLib.DBTables.FileActionsRow), ByVal SeenNames As Concurrent.ConcurrentDictionary(Of String, Boolean))
        ListRootFolder(IdxRoot, FileSpec,
            Sub(Member As MELRADEXFindDataMember, CE As CacheEntry)
                ' The name is marked as seen before the rule test, so an entry the rules reject
                ' still counts as present and gets no history-only entry. For an archive copy, the
                ' parsed file name is what gets marked.
                SeenNames(IdxRoot & "|" & CE.FileName) = True
                Dim IsParentDir As Boolean, UnNestDir As Boolean, RuleNumber As Integer
                ' An entry that ProcessFile rejects is left out. For an accepted entry, the rule
                ' number and the parent-folder and un-nest results become its rule and action
                ' flags.
                If Not m_Relation.Rules.ProcessFile(Member, CE.FileName, IsParentDir, UnNestDir, RuleNumber, CE.ArchiveType, m_FullSubFolder, CE.NextRelDate) Then Return
                CE.RuleNumber = CShort(RuleNumber)
                If IsParentDir Then CE.ActnFlags = CE.ActnFlags Or FileTaskRequest.FileActionsFlags.RuleParent
                If UnNestDir Then CE.ActnFlags = CE.ActnFlags Or FileTaskRequest.FileActionsFlags.UnNestDir
                Dim Row As SyncDBLib.DBTables.FileActionsRow = Nothing
                ' The FileActions row is matched by name, ignoring case, and its history row is
                ' the one for this root's path number.
                If ActionRows.TryGetValue(CE.FileName, Row) Then SetHistory(CE, Row, GetHistoryRow(m_Relation.Id, Row.FileId, m_Relation.Roots(IdxRoot).PathNum))
                AddListItem(CE, False)
            End Sub)
    End Sub

    ''' <summary>
    ''' Lists the entries of this folder that match FileSpec on the root IdxRoot through the root's
    ''' file service and hands each to Found with its cache entry; an archive copy on an archive
    ''' root is entered under its file's name, with its version and type. A folder or file that is
    ''' not there lists nothing; another error is thrown.
    ''' </summary>
    Private Sub ListRootFolder(ByVal IdxRoot As Integer, ByVal FileSpec As String, ByVal Found As Action(Of MELRADEXFindDataMember, CacheEntry))
        Dim Root As RootPathItem = m_Relation.Roots(IdxRoot)
        Dim FolderPath As String = Root.Path & m_FullSubFolder
        Dim FindData As New MELRADEXFindData
        With FindData
            .SearchPath = New MELRADEXPathInfo(FolderPath & FileSpec, False, False, 0, False, 0, "")
            .RequestType = MELRADEXFindData.MELRADEXFindData_Requests.FindFirst
            .NetType = Root.Server.NetType
            .SecurityToReturn = 0
            .FilesToReturn = 70
            .IsFTPPath = Root.IsFtp
            .FtpProperties = Root.FTPInfo
            .Flags = MELRADEXFindData.MELRADEXFindData_Flags.Empty
            .RequiredPrivileges = Root.Server.PrivilegesNeeded
            .IsArchivePath = Root.IsArchiveRoot
            .ServerName = Root.Server.ServerName
            .PathUserName = Root.PathUserId
            .PathPassword = Root.PathPassword
        End With
        Do
            Dim FindEx As DorleTra.MELRADEXException = Nothing
            ' Each request returns an updated FindData, which carries the search state on to
            ' FindNext. A transport failure comes back in FindEx and is thrown.
            FindData = Root.ComService.FindDataRequest(FindData, Root.AgentServer.AgentReg1S, Root.AgentServer.AgentReg2S, FindEx)
            If FindEx IsNot Nothing Then Throw FindEx
            ' Codes 2, 3 and 18 end the listing without an error, as does an empty page. Any other
            ' nonzero code is thrown negated, so for example 5 is raised as -5.
            Select Case FindData.ErrorCode
                Case 0
                Case 2, 3, 18
                    Exit Do
                Case Else
                    Throw New DorleTra.MELRADEXException(cMELRADEX, FolderPath & FileSpec, -FindData.ErrorCode)
            End Select
            If FindData.FindDataMembers Is Nothing OrElse FindData.FindDataMembers.Length = 0 Then Exit Do
            For Each Member As MELRADEXFindDataMember In FindData.FindDataMembers
                If Member.FileName = "." OrElse Member.FileName = ".." Then Continue For
                Dim CE As New CacheEntry With {.FileName = Member.FileName, .HistoricalFileName = "", .IdxRoot = IdxRoot, .Attr = Member.dwFileAttributes,
                    .AlterDate = Member.ftLastWriteTime, .CreateDate = Member.ftCreationTime, .AccessDate = Member.ftLastAccessTime, .FileSize = Member.FileSize,
                    .EntryCreateTime = Date.UtcNow, .ArchiveType = ArchInternalTypes.NotArchived}
                ' Archive copies are entered under their file's own name, with version and type,
                ' so they join that file's group in the sorted list and in SeenNames.
                If Root.IsArchiveRoot AndAlso IsArchiveFile(CE.FileName) Then
                    CE.ArchiveType = ArchiveExtractType(CE.FileName)
                    CE.ArchVersion = ArchiveExtractVersion(CE.FileName)
                    CE.FileName = ArchiveExtractName(CE.FileName)
                End If
                If Member.Security IsNot Nothing Then
                    CE.SecurityDescriptor = New CommonSecurityDescriptor((CE.Attr And FileAttributes.Directory) <> 0, False, Member.Security, 0)
                End If
                Found(Member, CE)
            Next
            FindData.RequestType = MELRADEXFindData.MELRADEXFindData_Requests.FindNext
            FindData.FindDataMembers = Nothing
        Loop
        ' A FindClose is sent only when FindData carries a non-empty FileIOGuid. Its reply and any
        ' error are ignored.
        If FindData.FileIOGuid <> Guid.Empty Then
            FindData.RequestType = MELRADEXFindData.MELRADEXFindData_Requests.FindClose
            FindData.FindDataMembers = Nothing
            Root.ComService.FindDataRequest(FindData, Root.AgentServer.AgentReg1S, Root.AgentServer.AgentReg2S, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The entries of this folder on every valid root, or the copies and archive versions of the
    ''' file that Command names when it asks for a file's versions, as the browse and version
    ''' commands return them.
    ''' </summary>
    Friend Function BrowseFolderContents(ByVal Command As CommandRequest) As Concurrent.ConcurrentQueue(Of ZendaTec.FileVersion)
        Dim FileName As String = ""
        ' For a version request, only the file part of the command's path is used.
        If Command.CommandType = CommandRequest.CommandTypes.ServerCommand_GetFileVersions Then FileName = cMELRADEX.MELRADEX_GetFileFromPath(Command.FileName)
        ' A concurrent queue is used because every root enqueues from its own parallel read.
        m_FolderContents = New Concurrent.ConcurrentQueue(Of ZendaTec.FileVersion)
        ' The pattern name* lists the file and every entry whose name starts with it. The callback
        ' keeps only entries whose name, after archive parsing, equals the file, so report.txt*
        ' may list report.txt2, which is dropped.
        ReadAllRoots(Sub(IdxRoot) ListRootFolder(IdxRoot, If(Len(FileName) > 0, FileName & "*", "*"),
            Sub(Member As MELRADEXFindDataMember, CE As CacheEntry)
                If Len(FileName) > 0 AndAlso Not String.Equals(CE.FileName, FileName, StringComparison.OrdinalIgnoreCase) Then Return
                m_FolderContents.Enqueue(New ZendaTec.FileVersion With {.FileName = CE.FileName, .RootIndex = IdxRoot, .Version = CE.ArchVersion, .ArchiveType = CE.ArchiveType,
                    .LastWriteTime = Date.FromFileTimeUtc(CE.AlterDate), .FileSize = CE.FileSize, .Attributes = CE.Attr})
            End Sub), True)
        Return m_FolderContents
    End Function

    ''' <summary>Gives the entry its rows of the history and what they recorded at the last sync.</summary>
    Private Sub SetHistory(ByVal CE As CacheEntry, ByVal ActionsRow As SyncDBLib.DBTables.FileActionsRow, ByVal HistoryRow As SyncDBLib.DBTables.FileHistoryRow)
        CE.FileActionsRow = ActionsRow
        CE.FileHistoryRow = HistoryRow
        ' Without a history row, only the row references change; the entry's original values and
        ' actions stay as they were.
        If HistoryRow Is Nothing Then Return
        CE.OrigDate = CLng(HistoryRow.OrigDate)
        CE.OrigAttr = CType(HistoryRow.OrigAttr, FileAttributes)
        CE.HistFlags = CType(HistoryRow.Flags, ActionPath.FileHistoryFlags)
        CE.FileAction = CType(HistoryRow.FileAction, SyncActions)
        CE.DirAction = CType(HistoryRow.DirAction, SyncActions)
        CE.OrigFileAction = CType(HistoryRow.OrigFileAction, SyncActions)
        CE.OrigDirAction = CType(HistoryRow.OrigDirAction, SyncActions)
    End Sub

    ''' <summary>
    ''' The key of an entry in the file and folder lists: its name in upper case, ChrW(1), its root
    ''' index in six digits and ChrW(1), so that the entries of one name on every root sort
    ''' together; an archive version adds its version and type after the current copy.
    ''' </summary>
    Private Function CacheSortKey(ByVal CE As CacheEntry) As String
        ' Example: Report.txt on root 2 gives REPORT.TXT, ChrW(1), 000002, ChrW(1). The
        ' fixed-width numbers keep numeric order as text order, so root 10 sorts after root 9.
        Dim Key As String = CE.FileName.ToUpperInvariant & ChrW(1) & CE.IdxRoot.ToString("000000") & ChrW(1)
        ' Example: version 3 of type 5 appends 0003, ChrW(1), 005. The current copy's key is a
        ' prefix of its versions' keys, so it sorts ahead of them, and NextFile's LastCE handling
        ' depends on that order.
        If CE.ArchiveType <> ArchInternalTypes.NotArchived Then Key &= CE.ArchVersion.ToString("0000") & ChrW(1) & CInt(CE.ArchiveType).ToString("000")
        Return Key
    End Function

    ''' <summary>
    ''' Adds the entry to the file list unless an entry of the same key is there, and a folder also
    ''' to the list of the folder pass. UpdateCount refreshes the count of queued items shown.
    ''' </summary>
    Private Sub AddListItem(ByVal CE As CacheEntry, ByVal UpdateCount As Boolean)
        Dim Key As String = CacheSortKey(CE)
        Try
            ' The folder list is changed only while the file list lock is held, with its own lock
            ' taken inside it.
            m_FileListLock.WaitOne()
            If m_FileList Is Nothing Then m_FileList = New SortedList(Of String, CacheEntry)(256)
            ' The Return inside Try still runs Finally, so the mutex is released for a duplicate
            ' too. The first entry stored under a key is the one kept.
            If m_FileList.ContainsKey(Key) Then Return
            m_FileList.Add(Key, CE)
            ' Only current folders go to the folder list; archive versions of folders stay in the
            ' file list alone.
            If (CE.Attr And FileAttributes.Directory) <> 0 AndAlso CE.ArchiveType = ArchInternalTypes.NotArchived Then
                m_FolderListLock.WaitOne()
                If m_FolderList Is Nothing Then m_FolderList = New SortedList(Of String, CacheEntry)(256)
                If Not m_FolderList.ContainsKey(Key) Then m_FolderList.Add(Key, CE)
                m_FolderListLock.ReleaseMutex()
            End If
        Finally
            m_FileListLock.ReleaseMutex()
        End Try
        ' The count is refreshed after the lock has been released.
        If UpdateCount Then UpdateNodeCount()
    End Sub

#End Region

End Class
