' Builds, registers and tears down folder nodes for a sync job, and answers a few cache queries
' for them. The constructor gives each node an id made of the relation index and its upper-case
' folder path, registers it in s_Nodes, then finds or loads its Nodes row and also registers it in
' s_NodesByNodeId. Dispose reverses this. It disposes child nodes first, drops both registry
' entries, detaches from the parent, takes loaded child rows out of the in-memory Nodes table, and
' releases the lists and handles. The two async completion callbacks share m_ReadFolderNumBusy and
' signal m_ReadFolderContentsComplete when it reaches zero. LoadNodeFromNodeId rebuilds a missing
' node by first loading its ancestors.
Imports SyncDBLib

Partial Friend Class NodeItem
  Implements IDisposable

#Region " Private Variables "
  Private ModuleName As String = "NodeItem"

#End Region

#Region " Class Methods "

#Region " Protected Methods "

  ''' <summary>
  ''' With FromFinalize True this only logs, since other objects may already be finalized. Otherwise
  ''' it tears the node down in order: children, history, registries, parent link, child Nodes rows,
  ''' then lists and handles. Any exception is reported here and not rethrown, so Dispose returns
  ''' normally.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
    Try
      If FromFinalize Then
        'Don't reference anything that might have already been freed or finalized!
        If MELRADEXMsgManager4.IsMELRADEXCommonInitialized Then
          MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & ".Finalize called", True, True)
        End If
      Else
        'Dispose of this module.
        Dim iMsg As Integer = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose", MELRADEXMsgManager4.MsgTypes.Routine_Entry_Only)

        ' m_Relation is cleared near the end of this method, so Nothing here marks a second call,
        ' which pops the routine entry and returns.
        If m_Relation Is Nothing Then
          'Already disposed.
          MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Class already disposed.", True, True)
          MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iMsg)
          Return
        Else
          'Normal - disposing of the class.
        End If

        Dim lSubFolderCount As Integer = 0

        SyncLock m_LockSubNodes
          If m_SubNodes IsNot Nothing Then
            If m_SubNodes.Count > 0 Then
              ' The keys are copied first because each child's Dispose calls RemoveSubNode back on
              ' this node. This thread already holds m_LockSubNodes, so that re-entry is allowed,
              ' and TryGetValue skips any name that has already gone.
              Dim asSubNodes(m_SubNodes.Keys.Count - 1) As String 'make a copy of the keys

              m_SubNodes.Keys.CopyTo(asSubNodes, 0)

              Dim oChildNode As NodeItem = Nothing

              For Each sName As String In asSubNodes
                If m_SubNodes.TryGetValue(sName, oChildNode) Then
                  oChildNode.Dispose()
                  lSubFolderCount += 1
                End If
              Next
              m_SubNodes = Nothing
            End If
          End If
        End SyncLock

        ReleaseHistoryRecords()

        If s_CompletedScans.ContainsKey(NodeItemId) Then
          s_CompletedScans.Remove(NodeItemId)
        End If

        SyncLock s_LockNodes
          If s_Nodes.ContainsKey(NodeItemId) Then
            s_Nodes.Remove(NodeItemId)
            ' The key puts the relation id in the upper 32 bits and the node id in the lower, the
            ' same formula the constructor uses. For relation 3 and node 5 the key is (3 << 32) +
            ' 5 = 12884901893.
            If NodeId <> 0 Then s_NodesByNodeId.Remove((CLng(m_Relation.Id) << 32) + m_NodeId)
          End If
        End SyncLock

        If m_ParentNodeItem Is Nothing Then
          'Nothing to do.
        Else
          ' The name is upper-cased to match how the parent is asked to remove it.
          m_ParentNodeItem.RemoveSubNode(NodeName.ToUpperInvariant)
        End If

        ' This only runs when this node loaded its children's rows. Rows.Remove detaches those
        ' rows from the in-memory table instead of marking them Deleted, so a later adapter update
        ' leaves them in the database. The mutex is released in Finally, including when the
        ' exception is rethrown.
        If (m_ChildNodesLoaded) Then
          Try
            s_LockNodesTable.WaitOne()
            Dim oNodes As DBTables.NodesRow() = CType(cSyncDBAccess.Tables.Nodes.Select("RelationId=" & CStr(m_Relation.Id) & " and ParentNodeId=" & CStr(m_NodeId)), DBTables.NodesRow())
            lSubFolderCount += oNodes.Length
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
              cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Releasing {0} Nodes rows. ", oNodes.Length), True, True)
            End If
            For Each oNodesRow As DBTables.NodesRow In oNodes
              cSyncDBAccess.Tables.Nodes.Rows.Remove(oNodesRow)
            Next
            m_ChildNodesLoaded = False
          Catch ex As Exception
            Throw
          Finally
            s_LockNodesTable.ReleaseMutex()
          End Try
        End If
        m_NodesRow = Nothing

        If m_FileList Is Nothing Then
        Else
          ' The list is cleared before UpdateNodeCount, so the progress count no longer includes
          ' this node's pending files.
          Me.m_FileList.Clear()
          UpdateNodeCount()
          m_FileList = Nothing
        End If
        If m_FolderList Is Nothing Then
        Else
          Me.m_FolderList.Clear()
          m_FolderList = Nothing
        End If

        'Only the root node is going to retain these entities so tell the garbage collector to free them.
        'Only need to release it once for this class.
        m_ParentNodeItem = Nothing
        FolderInfoByPath = Nothing
        m_Relation = Nothing

        m_CacheByPath = Nothing
        If m_NodeRowsForName Is Nothing Then
        Else
          m_NodeRowsForName.Clear()
          m_NodeRowsForName = Nothing
        End If
        If m_ReadFolderContentResults Is Nothing Then
        Else
          m_ReadFolderContentResults.Clear()
          m_ReadFolderContentResults = Nothing
        End If
        If m_FolderContents Is Nothing Then
        Else
          m_FolderContents = Nothing
        End If
        If m_ReadFolderContentsComplete Is Nothing Then
        Else
          ' The event and both list mutexes are disposed only after the lists they guard are
          ' released above.
          m_ReadFolderContentsComplete.Dispose()
          m_ReadFolderContentsComplete = Nothing
        End If
        If m_FileListLock Is Nothing Then
        Else
          m_FileListLock.Dispose()
          m_FileListLock = Nothing
        End If
        If m_FolderListLock Is Nothing Then
        Else
          m_FolderListLock.Dispose()
          m_FolderListLock = Nothing
        End If

        'Force garbage collection.
        Globals.GarbageCollect()

        MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iMsg)
      End If

    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
      MELRADEXMsgManager4.cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical, False)
    End Try

  End Sub

#End Region

#End Region

  ''' <summary>
  ''' Returns False when FileActions still holds a row for this node's NodeId, and True otherwise,
  ''' including when m_NodesRow is Nothing and no work is done. cSyncCommon.LockTables is held for
  ''' the whole call and released in Finally.
  ''' </summary>
  Protected Function ReleaseHistoryRecords() As Boolean
    Dim iMsg As Integer
    Try
      iMsg = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReleaseHistoryRecords", MELRADEXMsgManager4.MsgTypes.Routine_Entry_Only)

      'Only release History records once the sync has been refreshed.
      cSyncCommon.LockTables.WaitOne()

      ReleaseHistoryRecords = True

      Dim bFoundSomeChanges As Boolean

      If m_NodesRow Is Nothing Then
      Else
        SaveHistoryTables(False, False, 0)

        For Each oFileActionRow As DBTables.FileActionsRow In cSyncDBAccess.Tables.FileActions.Rows
          ' RowState is tested first because reading a field of a Deleted row throws in ADO.NET.
          ' The scan stops at the first row for this node, so Deleted rows after it are not seen.
          ' For rows [Deleted, other node, this node], the result is False and the second save
          ' runs with True.
          If oFileActionRow.RowState = DataRowState.Deleted Then
            bFoundSomeChanges = True
          ElseIf oFileActionRow.NodeId = m_NodesRow.NodeId Then
            'These need to be evaluated to be saved, once the synch is refreshed.
            ReleaseHistoryRecords = False
            Exit For
          Else
            'different relation
          End If
        Next

        If bFoundSomeChanges Then
          SaveHistoryTables(False, True, 0)
        End If
      End If

    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iMsg)
      cSyncCommon.LockTables.ReleaseMutex()
    End Try

  End Function

#Region " Public Functions "

  ''' <summary>
  ''' Only the history tables are saved. Lists, sub nodes and registry entries stay in place for a
  ''' possible next pass.
  ''' </summary>
  Public Sub ReleaseNonFolderRecords()
    'Release NodeItem memory but not the table records.
    'This is expected to be called when the synchronization is done processing and memory is to be quickly freed.
    'Its possible that another pass will be made immediately with the same relationships and may want to keep that
    'information, while at the same time releasing datatable memory.

    Dim iMsg As Integer
    Try
      iMsg = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReleaseNonFolderRecords", MELRADEXMsgManager4.MsgTypes.Routine_Entry_Only)

      If m_NodesRow Is Nothing Then
      Else
        SaveHistoryTables(False, False, 0)
      End If
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iMsg)
    End Try

  End Sub

#End Region

  ''' <summary>
  ''' Valid indexes run from 0 to Roots.Count because the constructor ReDims the array to that
  ''' bound. An empty slot yields Nothing, and every read refreshes m_LastAccess.
  ''' </summary>
  Friend ReadOnly Property CacheEntryByRoot(ByVal IdxRoot As Integer) As CacheEntry
    Get
      If m_CacheByPath(IdxRoot) Is Nothing Then
        CacheEntryByRoot = Nothing
      Else
        CacheEntryByRoot = m_CacheByPath(IdxRoot).CacheEntry
      End If
      m_LastAccess = Date.UtcNow
    End Get
  End Property

  ''' <summary>
  ''' Holds m_FileListLock while building the text. Any exception ends the dump early, and the
  ''' partial text is still returned.
  ''' </summary>
  Friend Function DisplayLists() As String
    Dim sMsg As New System.Text.StringBuilder(1024)

    'Display the contents of the gathered folders so we can evaluate how effective the just-in-time caching is.
    Try
      m_FileListLock.WaitOne()
      sMsg.Append("File List:")
      sMsg.Append(vbCrLf)
      If m_FileList Is Nothing Then
      Else
        For Each oCacheEntry As KeyValuePair(Of String, CacheEntry) In m_FileList
          sMsg.Append("Key=")
          sMsg.Append(oCacheEntry.Key)
          sMsg.Append(", File=")
          sMsg.Append(oCacheEntry.Value.FileName)
          sMsg.Append(", ArchiveType=")
          sMsg.Append(oCacheEntry.Value.ArchiveType.ToString())
          sMsg.Append(", ArchVersion=")
          sMsg.Append(oCacheEntry.Value.ArchVersion.ToString())
          sMsg.Append(vbCrLf)
        Next
      End If
      sMsg.Append(vbCrLf)
      sMsg.Append("Folder List:")
      sMsg.Append(vbCrLf)
      If m_FolderList Is Nothing Then
      Else
        For Each oCacheEntry As KeyValuePair(Of String, CacheEntry) In m_FolderList
          sMsg.Append("Key=")
          sMsg.Append(oCacheEntry.Key)
          sMsg.Append(", Folder=")
          sMsg.Append(oCacheEntry.Value.FileName)
          sMsg.Append(", ArchiveType=")
          sMsg.Append(oCacheEntry.Value.ArchiveType.ToString())
          sMsg.Append(", ArchVersion=")
          sMsg.Append(oCacheEntry.Value.ArchVersion.ToString())
          sMsg.Append(vbCrLf)
        Next
      End If
    Catch ex As Exception

    Finally
      m_FileListLock.ReleaseMutex()
    End Try
    Return sMsg.ToString
  End Function

#Region " Constructors "

  ''' <summary>
  ''' Initialize a new root NodeItem.
  ''' </summary>
  ''' <param name="ParentNode">This path will NOT fall under this NodeItem, so specify nothing</param>
  Public Sub New(ByVal Job As JobItem, ByVal ParentNode As NodeItem, ByVal NodeName As String, Optional ByVal NodesRow As DBTables.NodesRow = Nothing) 'filename with no trailing backslash
    Dim iMsg As Integer
    Try
      iMsg = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", MELRADEXMsgManager4.MsgTypes.Routine_Entry_Only)
      ' LockTables stays held for the whole constructor, including the database lookups, and is
      ' released in Finally.
      cSyncCommon.LockTables.WaitOne()

      m_Relation = Job
      m_ParentNodeItem = ParentNode
      ' ReDim with bound Roots.Count creates indexes 0 to Count, and roots are addressed 1 to
      ' Count, as the loop below shows.
      ReDim FolderInfoByPath(m_Relation.Roots.Count)
      m_NodeName = NormalizeNodeName(NodeName)
      If m_ParentNodeItem Is Nothing Then
        m_FullSubFolder = "\" 'this is the root of all subfolders
        ' For RelIndex 2 the root id is "2|\". Child ids append the parent's FullSubFolder plus
        ' the normalized name, upper-cased.
        m_NodeItemId = m_Relation.RelIndex.ToString & "|" & m_FullSubFolder.ToUpperInvariant()
        For iIdx As Integer = 1 To m_Relation.Roots.Count
          ' The root folder is treated as already tested and existing under every root, so it is
          ' never probed.
          FolderInfoByPath(iIdx).FolderTested = True
          FolderInfoByPath(iIdx).FolderExists = True
        Next
      Else
        m_FullSubFolder = m_ParentNodeItem.FullSubFolder & m_NodeName
        m_NodeItemId = m_Relation.RelIndex.ToString & "|" & m_FullSubFolder.ToUpperInvariant()
      End If
      ModuleName = "SPINodeItem[" & Me.NodeItemId & "]"
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("New NodeItemId=" & Me.NodeItemId, True, True)

      'Duplicate nodes will refer to the original node by FullSubFolder name.
      SyncLock s_LockNodes
        ' When an id is already registered, the newer instance replaces the older one.
        If s_Nodes.ContainsKey(NodeItemId) Then
          If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Changing s_Nodes reference, formerly for NodeItemId={0}", CStr(s_Nodes(NodeItemId).NodeItemId)), True, True)
          s_Nodes(NodeItemId) = Me
        Else
          s_Nodes.Add(NodeItemId, Me)
        End If
      End SyncLock

      ReDim m_CacheByPath(m_Relation.Roots.Count)

      m_NodeId = -1
      NextArchiveThin = #1/1/2100#
      Dim lParentNodeId As Integer = 0
      If m_ParentNodeItem Is Nothing Then
        lParentNodeId = 0
      Else
        lParentNodeId = m_ParentNodeItem.NodeId
      End If
      If NodesRow Is Nothing Then
      Else
        'save info from provided row.
        m_NodesRow = NodesRow
        With m_NodesRow
          m_NodeId = .NodeId
          MayHaveHistory = True
          SyncLock s_LockNodes
            ' A supplied row is trusted as-is and registered by the same relation and node key
            ' used in Dispose.
            s_NodesByNodeId.Add((CLng(m_Relation.Id) << 32) + m_NodeId, Me)
          End SyncLock
          cMELRADEX.cMELRADEXLog.InsertMsg("NodeId=" & CStr(m_NodeId) & " assigned to folder node from passed NodesRow record. ", True, True)

          NextArchiveThin = .NextArchiveThin

          ModuleName = String.Format("SPINodeItem[{0}][{1}]", Me.NodeItemId, Me.NodeId)
        End With
      End If
      If NodesRow Is Nothing AndAlso lParentNodeId >= 0 Then
        'Is this NodeItem already defined in the database?
        Try
          s_LockNodesTable.WaitOne()
          ' A root node is looked up in the database with ParentNodeId 0. Jet takes positional ?
          ' markers and other providers take named ones, but both pass the same three values and
          ' fill cSyncDBAccess.Tables.Nodes.
          If ParentNodeItem Is Nothing Then
            Dim iLoadRecCount As Integer = 0
            If cAdoNet.IsJet Then
              cAdoNet.FillDataTable("Select * from Nodes Where RelationId=? And ParentNodeId=? and NodeName=?", Nothing, CommandType.Text, 600, New Object() {m_Relation.Id, 0, m_NodeName}, New String() {"@RelationId", "@ParentNodeId", "@NodeName"}, True, cSyncDBAccess.Tables.Nodes, iLoadRecCount, Nothing, Nothing, False)
            Else
              cAdoNet.FillDataTable("Select * from Nodes Where RelationId=@RelationId And ParentNodeId=@ParentNodeId and NodeName=@NodeName", Nothing, CommandType.Text, 600, New Object() {m_Relation.Id, 0, m_NodeName}, New String() {"@RelationId", "@ParentNodeId", "@NodeName"}, True, cSyncDBAccess.Tables.Nodes, iLoadRecCount, Nothing, Nothing, False)
            End If
          Else
            ' A child node asks its parent to load the rows for its folder contents, then tries a
            ' match by name.
            ParentNodeItem.ReadNodesForFolderContents()
            m_NodeRowsForName.TryGetValue(m_NodeName, m_NodesRow)
          End If

          ' Whatever was loaded, the in-memory table is then searched by parent id and a
          ' case-insensitive name, and the first match becomes m_NodesRow.
          Dim oQuery = cSyncDBAccess.Tables.Nodes.Where(Function(n As DBTables.NodesRow) n.RelationId = Me.RelActId AndAlso n.ParentNodeId = lParentNodeId AndAlso String.Compare(n.NodeName, m_NodeName, True) = 0)
          Dim oNodesRow As List(Of DBTables.NodesRow) = (From n In oQuery Select n).ToList
          If oNodesRow.Count > 0 Then
            m_NodesRow = oNodesRow.Item(0)
            If oNodesRow.Count > 1 Then
              ' Extra matches are deleted and written to the database at once. With three rows of
              ' the same name, the first is kept and the other two are removed.
              For iPtr As Integer = 1 To oNodesRow.Count - 1
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing duplicate Nodes record for NodeId={0}, ParentNodeId={1}, NodeName={2}", oNodesRow(iPtr).NodeId, oNodesRow(iPtr).ParentNodeId, m_NodeName), True, True)
                oNodesRow(iPtr).Delete()
              Next
              cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
            End If
          End If

          If m_NodesRow Is Nothing Then
          Else
            With m_NodesRow
              m_NodeId = .NodeId
              MayHaveHistory = True
              SyncLock s_LockNodes
                s_NodesByNodeId.Add((CLng(m_Relation.Id) << 32) + m_NodeId, Me)
              End SyncLock
              cMELRADEX.cMELRADEXLog.InsertMsg("NodeId=" & CStr(m_NodeId) & " assigned to folder node from Nodes table. ", True, True)

              NextArchiveThin = .NextArchiveThin

              ModuleName = String.Format("SPINodeItem[{0}][{1}]", Me.NodeItemId, Me.NodeId)
            End With
          End If
        Catch ex As Exception
          MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
          Throw
        Finally
          s_LockNodesTable.ReleaseMutex()
        End Try
      End If

      m_LastAccess = Date.UtcNow

    Catch ex As Exception
      ' A failure cancels the whole job as Failed but is not rethrown, so the caller still
      ' receives an instance, possibly with m_NodeId -1.
      Globals.AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
      Globals.cSyncWatch.CancelJob(SyncCommonLib.SyncCommon.SyncStsTypes.Failed)
    Finally
      MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iMsg)
      cSyncCommon.LockTables.ReleaseMutex()
    End Try

  End Sub

#End Region

#Region " Functions and methods "

  ''' <summary>
  ''' Rebuilds the m_FileList key as the upper-case file name, ChrW(1), the six-digit root index,
  ''' and ChrW(1). For "a.txt" under root 2 that is "A.TXT", ChrW(1), "000002", ChrW(1). Nothing
  ''' changes when the list is Nothing or the key is absent.
  ''' </summary>
  Friend Sub UpdateCacheForFile(ByVal IdxRoot As Integer, ByVal FileActionsRow As DBTables.FileActionsRow, ByVal FileHistoryRow As DBTables.FileHistoryRow)
    Dim iMsg As Integer
    Try
      iMsg = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".UpdateCacheForFile", MELRADEXMsgManager4.MsgTypes.Routine_Entry_Only)

      If m_FileList Is Nothing Then
        Return
      End If

      Dim sKey As New System.Text.StringBuilder(256)
      sKey.Append(FileActionsRow.FileName.ToUpperInvariant())
      sKey.Append(ChrW(1))
      sKey.Append(IdxRoot.ToString("000000"))
      sKey.Append(ChrW(1))

      Dim oCacheEntry As CacheEntry = Nothing
      If m_FileList.TryGetValue(sKey.ToString(), oCacheEntry) Then
        With oCacheEntry
          .FileActionsRow = FileActionsRow
          .FileHistoryRow = FileHistoryRow
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Updated cache entry to reference history for Key={0}", sKey.ToString()), True, True)
          End If
        End With
      End If
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iMsg)
    End Try
  End Sub

  Private Sub CompleteReadFolderContents(ByVal AsyncResult As IAsyncResult)
    ' AsyncState carries the ReadFolderReq that was passed when the read was started, giving
    ' access to its delegate and root.
    Dim ReadFolderReq As ReadFolderReq = CType(AsyncResult.AsyncState, ReadFolderReq)
    Try
      ' The counter is decremented in the Finally block, after any exception is recorded, so a
      ' failed read still counts as finished.
      ' Only the first exception per root is kept.
      ReadFolderReq.AsyncObj.EndInvoke(AsyncResult)
    Catch ex As Exception
      'Probably would be better to take the item out of service
      'and release all handles with their try finally calls.
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
      ' Only the first failure per root is kept.
      If ReadFolderReq.Root.ReadFolderException Is Nothing Then
        ReadFolderReq.Root.ReadFolderException = ex
      End If
    Finally
      ' The counter is changed with Interlocked because callbacks finish on different pool
      ' threads. The callback that brings it to zero sets the completion event.
      Threading.Interlocked.Decrement(m_ReadFolderNumBusy)
      If AsyncResult.AsyncWaitHandle Is Nothing Then
      Else
        ' WaitOne(0) tests whether the handle is signaled without blocking. A signaled handle is
        ' closed now, and an unsignaled one is handed to OrphanWaitHandle instead.
        If AsyncResult.AsyncWaitHandle.WaitOne(0) Then
          AsyncResult.AsyncWaitHandle.Close()
        Else
          OrphanWaitHandle(AsyncResult.AsyncWaitHandle)
        End If
        AsyncResult = Nothing
      End If
      If m_ReadFolderContentsComplete Is Nothing Then
      Else
        If m_ReadFolderNumBusy = 0 Then m_ReadFolderContentsComplete.Set()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Completes a browse request exactly as CompleteReadFolderContents completes a read, but ends
  ''' the AsyncBrowseObj delegate. It shares the same busy counter and completion event.
  ''' </summary>
  Private Sub CompleteBrowseFolderContents(ByVal AsyncResult As IAsyncResult)
    Dim ReadFolderReq As ReadFolderReq = CType(AsyncResult.AsyncState, ReadFolderReq)
    Try
      ReadFolderReq.AsyncBrowseObj.EndInvoke(AsyncResult)
    Catch ex As Exception
      'Probably would be better to take the item out of service
      'and release all handles with their try finally calls.
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
      If ReadFolderReq.Root.ReadFolderException Is Nothing Then
        ReadFolderReq.Root.ReadFolderException = ex
      End If
    Finally
      Threading.Interlocked.Decrement(m_ReadFolderNumBusy)
      If AsyncResult.AsyncWaitHandle IsNot Nothing AndAlso AsyncResult.AsyncWaitHandle.WaitOne(0) Then
        AsyncResult.AsyncWaitHandle.Close()
      Else
        OrphanWaitHandle(AsyncResult.AsyncWaitHandle)
      End If
      AsyncResult = Nothing
      If m_ReadFolderContentsComplete IsNot Nothing AndAlso m_ReadFolderNumBusy = 0 Then m_ReadFolderContentsComplete.Set()
    End Try
  End Sub

#End Region

#Region " Private Functions "

  ''' <summary>
  ''' Checks the registry first, then the in-memory Nodes table, then the database. It returns
  ''' Nothing when no row exists for RelId and NodeId.
  ''' </summary>
  Friend Shared Function LoadNodeFromNodeId(ByVal RelId As Integer, ByVal NodeId As Integer, Optional ByVal NodesRow As DBTables.NodesRow = Nothing) As NodeItem
    LoadNodeFromNodeId = FindNodeByNodeId(RelId, NodeId)
    If LoadNodeFromNodeId Is Nothing Then
      Try
        'Could be cleared if the job is complete.
        s_LockNodesTable.WaitOne()

        If NodesRow Is Nothing Then
          NodesRow = cSyncDBAccess.Tables.Nodes.FindByRelationIdNodeId(RelId, NodeId)
        End If

        If NodesRow Is Nothing Then
          Dim iLoadRecCount As Integer = 0
          If cAdoNet.IsJet Then
            cAdoNet.FillDataTable("Select * from Nodes Where RelationId=? And NodeId=?", Nothing, CommandType.Text, 600, New Object() {RelId, NodeId}, New String() {"@RelationId", "@NodeId"}, True, cSyncDBAccess.Tables.Nodes, iLoadRecCount, Nothing, Nothing, False)
          Else
            cAdoNet.FillDataTable("Select * from Nodes Where RelationId=@RelationId And NodeId=@NodeId", Nothing, CommandType.Text, 600, New Object() {RelId, NodeId}, New String() {"@RelationId", "@NodeId"}, True, cSyncDBAccess.Tables.Nodes, iLoadRecCount, Nothing, Nothing, False)
          End If
          NodesRow = cSyncDBAccess.Tables.Nodes.FindByRelationIdNodeId(RelId, NodeId)
          If NodesRow Is Nothing Then
            Return Nothing
          End If
        End If

      Catch ex As Exception
        Throw
      Finally
        s_LockNodesTable.ReleaseMutex()
      End Try

      ' Recursively loads the parent by ParentNodeId, climbing until a registered ancestor is
      ' found, then adds this folder under it with the row already in hand.
      Dim oNodeItem As NodeItem = LoadNodeFromNodeId(RelId, NodesRow.ParentNodeId, Nothing)
      If oNodeItem Is Nothing Then
        'error condition
        LoadNodeFromNodeId = Nothing
      Else
        LoadNodeFromNodeId = oNodeItem.AddSubfolder(NodesRow.NodeName, NodesRow)
      End If
    End If
  End Function

#Region " Cache Functions "

  ''' <summary>
  ''' Counts entries from m_IdxFile to the end of m_FileList, plus the same count for every
  ''' ancestor. For a list of 10 with m_IdxFile 4, this node adds 6.
  ''' </summary>
  Protected ReadOnly Property ActiveFileCount As Integer
    Get
      Dim lCount As Integer = 0
      If m_FileList IsNot Nothing AndAlso m_IdxFile < m_FileList.Count Then
        lCount += m_FileList.Count - m_IdxFile
      End If
      If m_ParentNodeItem IsNot Nothing Then
        lCount += m_ParentNodeItem.ActiveFileCount
      End If
      Return lCount
    End Get
  End Property

  Private Sub UpdateNodeCount()
    ' Publishes the pending-file total for this node and its ancestors to the progress display.
    cProgress.QueuedFolderItems = ActiveFileCount
  End Sub

  Public Shared Sub OrphanWaitHandle(ByVal WaitHandle As System.Threading.WaitHandle)
    ' A Static local in a Shared method is one list for the whole process. Handles added here are
    ' never removed, which keeps them referenced.
    Static OrphanedWaitHandles As New List(Of System.Threading.WaitHandle)
    Dim iMsg As Integer
    Try
      iMsg = cMELRADEX.MELRADEX_RoutinePush("NodeItem.OrphanWaitHandle", MELRADEXMsgManager4.MsgTypes.Routine_Entry_Only)
      SyncLock OrphanedWaitHandles
        'Place the orphaned wait handle in a list that we never watch so that they'll never be signaled and we can call Dispose.
        OrphanedWaitHandles.Add(WaitHandle)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Saving un-signaled event as an orphan. OrphanedWaitHandles.Count={0:n0}", OrphanedWaitHandles.Count), True, True)
        End If
      End SyncLock
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iMsg)
    End Try
  End Sub

#End Region

#End Region

End Class
