Imports MELRADEX
Imports SyncDBLib
Imports SyncQMgrLib
Imports SyncUtilLib
Imports ZendaTec
Imports MELRADEXEnumLib.MELRADEXEnums
Imports SyncCommonLib.SyncCommon
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.IO
Imports System.Threading

Partial Friend Class NodeItem
  Implements IDisposable


  'Partial Declare items. Do not move.

  ''' <summary>
  ''' Returns Nothing when no FileHistory row exists for this relation, file and root, even after
  ''' loading from the database.
  ''' </summary>
  Friend Shared Function GetHistoryRow(ByVal RelationId As Integer, ByVal FileId As Integer, ByVal RootNumber As Integer) As SyncDBLib.DBTables.FileHistoryRow

    'Look for the requested historical file row.
    Dim Result As SyncDBLib.DBTables.FileHistoryRow = cSyncDBAccess.Tables.FileHistory.FindByRelationIdFileIdRootNumber(RelationId, FileId, CShort(RootNumber))

    'If we did not find it, load it so we can pick up the FileHistory record for any of the 
    'root paths (for "no change" situations where we may have the same copy in all the roots).
    If Result Is Nothing Then
      'Not currently loaded, load it so we can look for it easier.
      If cAdoNet.IsJet Then
        ' Jet takes positional "?" markers, so only the order of the values matters; the other
        ' branch binds by the @ names. Both load every root's history rows for the file, so
        ' later lookups for other roots are found in memory.
        cAdoNet.FillDataTable("Select FileHistory.* from FileHistory Where FileHistory.RelationId=? and FileHistory.FileId=? ",
                              Nothing, CommandType.Text, 600,
                              New Object() {RelationId, FileId},
                              New String() {"@RelationId", "@FileId"}, True, cSyncDBAccess.Tables.FileHistory,
                              0, Nothing, Nothing, False)
      Else
        cAdoNet.FillDataTable("Select FileHistory.* from FileHistory Where FileHistory.RelationId=@RelationId and FileHistory.FileId=@FileId ",
                              Nothing, CommandType.Text, 600,
                              New Object() {RelationId, FileId},
                              New String() {"@RelationId", "@FileId"}, True, cSyncDBAccess.Tables.FileHistory,
                              0, Nothing, Nothing, False)
      End If

      'Try to find the record again.
      Result = cSyncDBAccess.Tables.FileHistory.FindByRelationIdFileIdRootNumber(RelationId, FileId, CShort(RootNumber))
    End If

    'We should have the historical information.
    Return Result

  End Function
  Public Sub SaveUpdatedFileInfo(ByVal EventIdxTriggerRoot As Integer)
    'Save current file action results

    Dim RoutineId As Integer
    Dim CacheInfo As CacheEntry = Nothing

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SaveUpdatedFileInfo for " & ActnFileName)

      'Save the request information if we have one and cache information is enabled.
      For IdxRoot As Integer = 1 To m_Relation.Roots.Count

        'Get a reference to the cache item for this root path. (remains Nothing if we are not caching for this type of file).
        CacheInfo = Nothing
        ' CacheInfo stays Nothing for roots without a cache entry, and the block below then
        ' skips that root.
        If Me.m_CacheByPath(IdxRoot) IsNot Nothing Then CacheInfo = Me.m_CacheByPath(IdxRoot).CacheEntry

        '* Save updated archive version information - Updated for version 3.3.4
        If (m_Relation.Roots(IdxRoot).IsArchiveRoot) AndAlso (Me.m_CacheByPath(IdxRoot) IsNot Nothing) AndAlso (Me.m_CacheByPath(IdxRoot).NumArchiveVersions > 0) Then

          'For each archive version saved...
          For IdxArch As Integer = 0 To Me.m_CacheByPath(IdxRoot).NumArchiveVersions - 1

            'Move up the CacheEntry pointer to the archive version entry.
            Dim AVCache As CacheEntry = Me.m_CacheByPath(IdxRoot).ArchiveVersions(IdxArch)
            With AVCache
              .ActnFlags = ActnFlags
              .FileActionsRow = ActnFileActionsRow
              .FileHistoryRow = Hist(IdxRoot).FileHistoryRow
              .FileName = Hist(IdxRoot).FileName
              If Len(.FileName) = 0 Then .FileName = ActnFileName
              .HistFlags = Hist(.IdxRoot).Flags
              .HistoricalFileName = ActnFileName
              .OrigAttr = Hist(.IdxRoot).OrigAttr
              .OrigDate = Hist(.IdxRoot).OrigDate
              .OrigDirAction = Hist(IdxRoot).OrigDirAction
              .OrigFileAction = Hist(IdxRoot).OrigFileAction
              .RuleNumber = ActnRuleNum

              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ArchiveVersions IdxArch={0}, NodeId={1}, FileId={2}, Root Idx={3}, ActnFlags={4}", IdxArch, m_NodeId, If(.FileActionsRow Is Nothing, 0, .FileActionsRow.FileId), IdxRoot, .ActnFlags.ToString))
            End With
          Next
        End If

        If CacheInfo IsNot Nothing Then
          With CacheInfo
            .ActnFlags = ActnFlags
            .Attr = Hist(IdxRoot).Attr
            .DirAction = Hist(IdxRoot).DirAction
            .FileAction = Hist(IdxRoot).FileAction
            .FileActionsRow = ActnFileActionsRow
            .FileHistoryRow = Hist(IdxRoot).FileHistoryRow
            .FileName = Hist(IdxRoot).FileName
            If Len(.FileName) = 0 Then .FileName = ActnFileName
            .FileSize = Hist(IdxRoot).FileSize
            .HistFlags = Hist(.IdxRoot).Flags
            .HistoricalFileName = ActnFileName
            .IdxRoot = IdxRoot
            .OrigAttr = Hist(.IdxRoot).OrigAttr
            .OrigDate = Hist(.IdxRoot).OrigDate
            .OrigDirAction = Hist(IdxRoot).OrigDirAction
            .OrigFileAction = Hist(IdxRoot).OrigFileAction
            .RuleNumber = ActnRuleNum

            'Version 3.3.4: Archive versions are no longer stored in this cache even in the current version pointer.
            If (.ArchiveType = ArchInternalTypes.NotArchived) Then
              'This is no longer an archive version, use the native values.
              .AccessDate = Hist(IdxRoot).AccessDate
              .AlterDate = Hist(IdxRoot).AlterDate
              .ArchiveType = Hist(.IdxRoot).ArchiveType
              .ArchVersion = ActnArchiveVersion
              .CreateDate = Hist(IdxRoot).CreateDate
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
              Dim FAStr As String
              Dim FHStr As String
              Dim FISuffix As String
              If .FileActionsRow Is Nothing Then
                FAStr = "(Nothing)"
                FISuffix = ""
              Else
                FAStr = "Present"
                FISuffix = .FileActionsRow.FileId
              End If
              If .FileHistoryRow Is Nothing Then
                FHStr = "(Nothing)"
              Else
                FHStr = "Present, RootNumber=" & CInt(.FileHistoryRow.RootNumber)
                FISuffix = FISuffix & "(" & .FileHistoryRow.FileId & ")"
              End If
              cMELRADEX.cMELRADEXLog.InsertMsg(
                (String.Format("NodeId={0}, Root Idx={1}, FileActionsRow={2}, FileHistoryRow={3}, FileId={4}, ActnFlags={5}", m_NodeId, IdxRoot, FAStr, FHStr, FISuffix, .ActnFlags.ToString)))
            End If

            ' Linked action and history rows for different FileIds belong to different files.
            ' The throw is caught below and cancels the job as critical.
            If (.FileActionsRow IsNot Nothing) AndAlso (.FileHistoryRow IsNot Nothing) AndAlso (.FileActionsRow.FileId <> .FileHistoryRow.FileId) Then Throw New InvalidOperationException(MELRADEX_Msg(3906))
          End With
        End If

      Next

    Catch ex As Exception
      AssertDebugNotify(ex)
      ' Any failure while saving results cancels the whole job with critical status instead of
      ' reaching the caller.
      cSyncWatch.CancelJob(SyncStsTypes.jsCrit)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

  End Sub
  ''' <summary>
  ''' Returns Nothing when the root has no cache, no archive array, or Index is outside 0 to
  ''' Length - 1. Only a hit stamps m_LastAccess. IdxRoot is not range-checked here.
  ''' </summary>
  Friend ReadOnly Property ArchiveVersionInfo(ByVal IdxRoot As Integer, ByVal Index As Integer) As NodeItem.CacheEntry
    '* Get cache information for archive version of this node.
    '* IdxRoot must be filled.

    Get
      'Index must be in valid range
      Dim AC As CacheEntryForRoot = m_CacheByPath(IdxRoot)
      If AC Is Nothing Then
        Return Nothing
      ElseIf AC.ArchiveVersions Is Nothing Then
        Return Nothing
      ElseIf (Index < 0) OrElse (AC.ArchiveVersions.Length <= Index) Then
        Return Nothing
      Else
        'Mark when this item was last accessed.
        Me.m_LastAccess = Date.UtcNow
        'Return the specified cached record.
        Return AC.ArchiveVersions(Index)
      End If
    End Get
  End Property
  ''' <summary>
  ''' Reports zero when the root has no cache entry, so callers can loop 0 to N - 1 without a
  ''' Nothing check.
  ''' </summary>
  Public ReadOnly Property NumArchiveVersions(ByVal IdxRoot As Integer) As Integer
    Get
      Dim AC As CacheEntryForRoot = m_CacheByPath(IdxRoot)
      If AC Is Nothing Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumArchiveVersions=0 because m_CacheByPath(IdxRoot) is nothing for IdxRoot={0}", IdxRoot))
        Return 0
      Else
        Return AC.NumArchiveVersions
      End If
    End Get
  End Property
  ''' <summary>
  ''' Holds s_LockNodesTable for the whole rename. The Finally block releases it on every path,
  ''' including the early Exit Sub returns.
  ''' </summary>
  Public Sub RenameNode(ByVal NewName As String, ByVal NewParentNode As NodeItem)
    'Modifies this item to a new folder or subfolder with a different name. Cannot be used to move files under this subfolder because
    'the name of this node is kept the same. We include a different interface for subfolders instead.
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RenameNode")
      s_LockNodesTable.WaitOne()
      Dim NodeNameUC As String
      Dim OrigName As String
      Dim OrigParentSubfolder As String
      Dim OrigFullSubfolder As String
      Dim DelNode As NodeItem

      ' Normalize first so the equality and case-only checks below compare like forms.
      NewName = NormalizeNodeName(NewName)
      OrigName = m_NodeName
      OrigFullSubfolder = m_FullSubFolder

      ' A same-parent rename that differs only in case keeps the same case-insensitive keys, so
      ' only the name, row and NodeItemId change.
      If (m_ParentNodeItem Is NewParentNode) Then
        'If the name did not change, nothing is required. Essentially a no-op.
        If OrigName = NewName Then Exit Sub

        'If the name only changed in differences of case, update the node information and get out.
        If (NewName.Equals(OrigName, StringComparison.InvariantCultureIgnoreCase)) Then
          m_NodeName = NewName
          If m_NodesRow IsNot Nothing Then
            Me.NodesRow.NodeName = NewName
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
          End If
          UpdateNodeItemId()
          Exit Sub
        End If
      End If
      'Since this path could move up to a new item in the dictionary, go to the collection first. Also release old folder and create a new one, especially of the parent has changed.
      SyncLock CType(s_LockNodes, Object)
        ' s_Nodes is keyed by the old path. The entry is dropped here, and UpdateNodeItemId adds
        ' it back under the new key.
        If s_Nodes.ContainsKey(NodeItemId) Then s_Nodes.Remove(NodeItemId)
      End SyncLock

      'Change the name and move the item to the new parent item (unless they are the same instance).
      m_NodeName = NewName
      'Remove the instance in the current parent before changing to the new parent. Also make sure the Relation file tree is not protected with a lock while another is getting a lock.
      If m_ParentNodeItem IsNot Nothing Then
        SyncLock CType(m_LockSubNodes, Object)
          ' The removal uses OrigName, because m_NodeName already holds the new name.
          If (m_ParentNodeItem.m_SubNodes IsNot Nothing) Then m_ParentNodeItem.m_SubNodes.Remove(OrigName)
        End SyncLock
      End If
      'Install the new parent. Similarly synchronize in case the new parent is in an earlier parent in the relation structure.
      m_ParentNodeItem = NewParentNode
      'If this folder is already in the new parent item as a subnode, delete it under the assumption we are going to re-read it all.
      'This is a problem for restarts when we tripped over a file instead of the node directory record.
      UpdateNodeItemId() 'This also updates all existing child NodeItem subitems.

      If m_ParentNodeItem IsNot Nothing Then
        ' An existing subnode of the same name is discarded along with its row. Otherwise the
        ' SortedDictionary.Add below would throw on the duplicate key.
        DelNode = m_ParentNodeItem.FindSubNode(m_NodeName)
        If DelNode IsNot Nothing Then
          If DelNode.m_NodesRow IsNot Nothing Then DelNode.NodesRow.Delete() : DelNode.m_NodesRow = Nothing
          m_ParentNodeItem.RemoveSubNode(DelNode.NodeName.ToUpperInvariant)
          DelNode = Nothing
          cMELRADEX.cMELRADEXLog.InsertMsg("Deleted obsolete Sub-node for new parent. ")
        Else
          'Not an existing subnode just read it.
          'Now if the database has an existing subnode record, delete that also
          m_ParentNodeItem.ReadNodesForFolderContents()
          Dim DelList As List(Of SyncDBLib.DBTables.NodesRow)

          ' The match ignores case and is limited to this relation and the new parent. Only the
          ' first match is deleted.
          DelList = (From n As SyncDBLib.DBTables.NodesRow In cSyncDBAccess.Tables.Nodes
                    Where (n.RelationId = m_Relation.Id) AndAlso (n.ParentNodeId = Me.ParentNodeId) AndAlso (n.NodeName.ToUpperInvariant = m_NodeName.ToUpperInvariant)
                    Select n).ToList

          If DelList.Count > 0 Then
            DelList(0).Delete()
            cMELRADEX.cMELRADEXLog.InsertMsg("Deleted obsolete node for new parent. ")
          End If
        End If
        'Record that this node is now a subnode in the new parent node.
        If (m_NodesRow IsNot Nothing) Then Me.NodesRow.NodeName = m_NodeName
        SyncLock CType(m_LockSubNodes, Object)
          ' The dictionary is created case-insensitive, so names differing only in case share
          ' one key.
          If m_ParentNodeItem.m_SubNodes Is Nothing Then m_ParentNodeItem.m_SubNodes = New SortedDictionary(Of String, NodeItem)(StringComparer.OrdinalIgnoreCase)
          m_ParentNodeItem.m_SubNodes.Add(m_NodeName, Me)
        End SyncLock
      End If
      If (m_NodesRow IsNot Nothing) Then
        If m_ParentNodeItem Is Nothing Then
          ' ParentNodeId 0 marks a root node.
          Me.NodesRow.ParentNodeId = 0
        Else
          Me.NodesRow.ParentNodeId = m_ParentNodeItem(False, True)
        End If
      End If

      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Node renamed from ""{0}"" to ""{1}""", OrigFullSubfolder, m_FullSubFolder))
      ' One update writes the rename, the reparent and any row deletions made above.
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)

      'If the node is no longer in the database for any reason, release the reference to the previously retrieved node.
      If m_NodesRow IsNot Nothing Then
        ' A row deleted earlier ends as Deleted, or as Detached once the update accepts changes.
        ' Keeping it would leave this node pointing at a dead row.
        If (Me.NodesRow.RowState = DataRowState.Deleted) OrElse (Me.NodesRow.RowState = DataRowState.Detached) Then
          cMELRADEX.cMELRADEXLog.InsertMsg("Reference to nodes record released because it appears to have been deleted. ")
          m_NodesRow = Nothing
        End If
      End If

    Catch ex As Exception
      AssertDebugNotify(ex, , , , , MsgBoxStyle.Exclamation)
      ' A rename failure cancels the job with warning status, not critical.
      cSyncWatch.CancelJob(SyncStsTypes.jsWarn)
    Finally
      m_LastAccess = Date.UtcNow
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      s_LockNodesTable.ReleaseMutex()
    End Try
  End Sub
  ''' <summary>
  ''' Example: RelIndex 3, parent FullSubFolder "\Docs\" and node name "Work\" give FullSubFolder
  ''' "\Docs\Work\" and NodeItemId "3|\DOCS\WORK\". The root is always "\".
  ''' </summary>
  Protected Sub UpdateNodeItemId()
    'Update m_NodeItemId based on the NodeName of current node items and the Relation Index.
    'The RelIndex is constant but nodes get parents as they are generated. Therefore, don't depend 
    'on the parent being set at the time this row is created.
    Dim PrevId As String

    PrevId = m_NodeItemId

    If m_ParentNodeItem Is Nothing Then
      m_FullSubFolder = "\"
      m_NodeItemId = m_Relation.RelIndex.ToString & "|" & m_FullSubFolder.ToUpperInvariant
    Else
      m_FullSubFolder = m_ParentNodeItem.FullSubFolder & m_NodeName
      m_NodeItemId = m_Relation.RelIndex.ToString & "|" & m_FullSubFolder.ToUpperInvariant
    End If

    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Renaming NodeItemId from '{0}' to '{1}'", PrevId, m_NodeItemId))

    'Update the module name based on folder name (important for debugging name when tracing so we know which node is which).
    ModuleName = "SPINodeItem[" & Me.NodeItemId & "]"
    If m_NodeId > 0 Then ModuleName &= "[" & m_NodeId & "]"

    '* Ensure the unique Id list in the relation reflects this change in node item components.
    SyncLock CType(s_LockNodes, Object)
      If s_Nodes.ContainsKey(PrevId) Then s_Nodes.Remove(PrevId)
      If s_Nodes.ContainsKey(Me.NodeItemId) Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Changing s_Nodes reference, formerly for NodeItemId={0}", s_Nodes(Me.NodeItemId).NodeItemId))
        ' Another node already registered under the new key loses its s_Nodes entry to this one.
        s_Nodes(Me.NodeItemId) = Me
      Else
        s_Nodes.Add(Me.NodeItemId, Me)
      End If
    End SyncLock

    '* If we have any sub-items as well, asking them to update as well.
    SyncLock CType(m_LockSubNodes, Object)
      If m_SubNodes IsNot Nothing Then
        For Each NI As NodeItem In m_SubNodes.Values
          NI.UpdateNodeItemId()
        Next
      End If
    End SyncLock
  End Sub
  ''' <summary>
  ''' The node of the subfolder FolderName: the one this node already holds, else a new one with
  ''' NodesRow, or with the folder's Nodes row found in the database.
  ''' </summary>
  Public Function AddSubfolder(ByVal FolderName As String, Optional ByVal NodesRow As DBTables.NodesRow = Nothing) As NodeItem
    Dim SubNode As NodeItem = FindSubNode(FolderName)
    If SubNode Is Nothing Then
      SubNode = New NodeItem(m_Relation, Me, FolderName, NodesRow)
      SyncLock m_LockSubNodes
        If m_SubNodes Is Nothing Then m_SubNodes = New SortedDictionary(Of String, NodeItem)(StringComparer.OrdinalIgnoreCase)
        m_SubNodes(SubNode.NodeName) = SubNode
      End SyncLock
    End If
    m_LastAccess = Date.UtcNow
    Return SubNode
  End Function
  ''' <summary>The node of the subfolder FolderName if this node holds it, else Nothing; case is ignored.</summary>
  Public Function FindSubNode(ByVal FolderName As String) As NodeItem
    Dim SubNode As NodeItem = Nothing
    SyncLock m_LockSubNodes
      If m_SubNodes IsNot Nothing Then m_SubNodes.TryGetValue(NormalizeNodeName(FolderName), SubNode)
    End SyncLock
    Return SubNode
  End Function
  ''' <summary>
  ''' Stores in the folder's Nodes row (added if missing) when its backup copies are next thinned.
  ''' ScanBackup marks the folder so that thinning also looks for its subfolders in the backup
  ''' folder; ScanBackupDone clears the mark once they were looked for.
  ''' </summary>
  Public Sub SetNextBackupThin(ByVal NextThin As Date, Optional ByVal ScanBackupDone As Boolean = False, Optional ByVal ScanBackup As Boolean = False)
    If Me(False, True) < 0 Then Return
    Try
      s_LockNodesTable.WaitOne()
      With NodesRow
        .NextBackupThin = NextThin
        If ScanBackup Then .Flags = .Flags Or Nodes_Flags.ScanBackup
        If ScanBackupDone Then .Flags = .Flags And Not Nodes_Flags.ScanBackup
      End With
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
    Finally
      s_LockNodesTable.ReleaseMutex()
    End Try
  End Sub
  ''' <summary>
  ''' Errors are reported but not rethrown, unlike the other removal routines.
  ''' </summary>
  Protected Sub RemoveSubNode(ByVal Key As String)
    'Remove a NodeItem object from the cache. 
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveSubNode " & Key)

      'Remove the entry from the subnodes list.
      SyncLock CType(m_LockSubNodes, Object)
        If m_SubNodes IsNot Nothing Then m_SubNodes.Remove(Key)
      End SyncLock

      'Remove the entry from the folder list (if present).
      RemoveFromFolderList(Key)

      'Remove any files associated with this sub-path.
      If m_FileList IsNot Nothing Then
        ' List keys start with the uppercased subfolder name followed by ChrW(1). The prefix
        ' therefore matches every entry under that subfolder and no sibling that merely shares
        ' leading characters.
        Dim DelNameStart As String = Key.ToUpperInvariant & ChrW(1)
        ' The loop runs backwards so RemoveAt does not shift indexes that are still to be
        ' visited.
        For IxRemove As Integer = m_FileList.Count - 1 To 0 Step -1
          If m_FileList.Keys(IxRemove).StartsWith(DelNameStart) Then
            m_FileList.RemoveAt(IxRemove)
            Me.UpdateNodeCount()
          End If
        Next
      End If

      'Once removals are done, it is no longer loaded.
      m_ChildNodesLoaded = False

    Catch ex As Exception
      AssertDebugNotify(ex, , , , , MsgBoxStyle.OkOnly)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

  End Sub
  Private Sub RemoveSubfolder(ByVal FolderName As String)
    'Removes the subfolder rows from the nodes table as well as all the corresponding nodeitem objects
    'No files are deleted but we can't queue for deletion here due to our lock applied by sqlTransX.
    'Will caller requeue the delete when the relation can fully lock them out by requiring the relation.

    Dim RoutineId As Integer

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveSubfolder")
      ' Subnode keys end with a backslash, so the name must match that form before lookup.
      FolderName = cMELRADEX.MELRADEX_BackslashAtEnd(FolderName)

      Dim NI As NodeItem = Nothing
      SyncLock CType(m_LockSubNodes, Object)
        If (m_SubNodes IsNot Nothing) AndAlso (m_SubNodes.ContainsKey(FolderName)) Then
          NI = m_SubNodes.Item(FolderName)
        End If
      End SyncLock

      'Try to dispose the folder.
      If (NI IsNot Nothing) Then
        ' A subnode that is still in use stops the whole removal. Its folder-list entries stay
        ' and no delete is queued.
        If Not NI.DisposeIfNotInUse Then Exit Sub
      End If

      'Remove any folders associated with this sub-node.
      If m_FolderList IsNot Nothing Then
        Dim DelNameStart As String = FolderName.ToUpperInvariant & ChrW(1)
        For IxRemove As Integer = m_FolderList.Count - 1 To 0 Step -1
          If m_FolderList.Keys(IxRemove).StartsWith(DelNameStart) Then
            m_FolderList.RemoveAt(IxRemove)
          End If
        Next
      End If

      'Remove all records with the same name.
      Try
        s_LockNodesTable.WaitOne()

        'Find an existing node with the same name to reuse.
        Dim UseNodeId As Integer = ( _
              From n As SyncDBLib.DBTables.NodesRow In cSyncDBAccess.Tables.Nodes _
                Where (n.NodeName = FolderName) AndAlso (n.ParentNodeId = Me(False, True)) _
                Select n.NodeId).FirstOrDefault

        ' FirstOrDefault yields 0 when no row matches, so nothing is queued. The > 0 test also
        ' keeps sign extension from setting the high 32 bits below.
        If UseNodeId > 0 Then
          'Make sure that we are deleting the folder as well.
          Dim dNodeEnq As Long = (CType(m_Relation.Id, Long) << 32) Or CType(UseNodeId, Long)
          g_NodeIdsToDelete.Enqueue(dNodeEnq)
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Queued node delete for NodeId={0}, ""{1}"".", UseNodeId, m_FullSubFolder & FolderName))
        End If

      Catch ex As Exception
        Throw

      Finally
        s_LockNodesTable.ReleaseMutex()
      End Try

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

  End Sub

  '* Folder list services
  Friend Sub RemoveFromFolderList(ByVal Subfolder As String)
    'Because folders names can be multipart, we need to delete all folders whose first part matches what we delete.
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveFromFolderList")
      If m_FolderList IsNot Nothing Then
        Dim DelNameStart As String = Subfolder.ToUpperInvariant & ChrW(1)
        For IxRemove As Integer = m_FolderList.Count - 1 To 0 Step -1
          If m_FolderList.Keys.Item(IxRemove).StartsWith(DelNameStart) Then
            m_FolderList.RemoveAt(IxRemove)
          End If
        Next
      End If

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

  End Sub

  ''' <summary>
  ''' Checks run in order, and any guard that matches keeps the node. Returns True only when
  ''' Dispose ran.
  ''' </summary>
  Public Function DisposeIfNotInUse() As Boolean
    'If the current node is not in use and not part of the a path of a node in use, release to clean up memory. Return true if disposed.
    Dim RoutineId As Integer
    Try

      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DisposeIfNotInUse")

      ' This also protects root nodes while the backup thinning process and FileIO processing
      ' run.
      If (m_ParentNodeItem Is Nothing) Then
        'Never release the top-level items. Should already be released as each relation that uses it gets disposed.
      ElseIf g_BackupThinningActive Then
        'Don't ever try to delete this branch in the middle of FileIO processing as it will lose a lot of cached data necessary for the process to function.
        'Never release something used by the backup thinning process either. That is too dangerous to overcome.
      ElseIf (CurJobItem IsNot Nothing) AndAlso (CurJobItem.CurrentNodeItem IsNot Nothing) AndAlso _
          ((CurJobItem.CurrentNodeItem Is Me) OrElse (CurJobItem.CurrentNodeItem.NodeItemId.StartsWith(Me.NodeItemId))) Then
        'Don't delete this node if it is the current node or a parent or grandparent to the current node.
      ElseIf cQueueMgr.NodeInUse(Me.NodeItemId) Then
        'If any threads are currently using this node's records, save it for next time.
      Else
        'Release unused child nodes to keep the cache from getting too muddy.
        Me.Dispose()
        Return True
      End If

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    ' Reached whenever a guard kept the node.
    Return False
  End Function
  ''' <summary>
  ''' Finalization is suppressed because Dispose(False) has already released the node's resources.
  ''' </summary>
  Protected Sub Dispose()
    'Release children and any other items. Do not remove the folder from the grandparent's subnode list so the remaining items stay in the cache.
    Dispose(False)
    GC.SuppressFinalize(Me)
  End Sub
  Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
    'Used only as needed to release all memory.
    Dispose()
  End Sub

End Class 'End class NodeItem
