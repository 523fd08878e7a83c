' Schedules and completes folder scans for the cached nodes of a relation, and trims that shared
' node cache. ScanRequest stores the scan reason and next scan time in the node's Nodes row. It
' then queues the node in s_NodesToScan, unless an ancestor that scans subfolders already has a
' scan queued. ScanCompleted takes the node off that queue and writes its new flags and time back.
' While the request queue still has active actions for the node, it parks the result in
' s_CompletedScans instead. The shared dictionaries are guarded by the s_LockNodes monitor and
' Nodes row writes by the s_LockNodesTable mutex, with ScanRequest taking the mutex before the
' monitor.
#Region " Imports "
Imports System.Data.OleDb
Imports System.Threading
Imports SyncCommonLib
Imports MELRADEXDBLib4
Imports DorleTra
Imports ZendaTec

#End Region

Partial Friend Class NodeItem
  Implements IDisposable

#Region " Constants and local variables. "
#End Region

#Region " Schedule next cache scan. "
  ''' <summary>
  ''' Marks this node as needing a scan and queues it when due. The reason is reduced to one flag
  ''' byte, the scan time may be pulled forward to now, and the row is saved only on change. The
  ''' combined relation/node key then enters s_NodesToScan if the time is within the next hour.
  ''' </summary>
  Public Sub ScanRequest(ByVal ScanReason As FileTaskRequest.RequestFlags, ByVal ScanSubfolders As Boolean, Optional ByVal ForceScan As Boolean = False)
    Dim ThisRtn As Int32
    Dim NewNodeFlags As Int32
    Try
      ThisRtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ScanRequest", MELRADEX_Status_GroupId.GroupId_cMELRADEX)
      ' The mutex is held for the whole method and released in Finally. A new request discards any
      ' completion that ScanCompleted parked for this node while requests were active.
      s_LockNodesTable.WaitOne()
      If s_CompletedScans.ContainsKey(NodeItemId) Then s_CompletedScans.Remove(NodeItemId)
      ' Only bits 16 to 23 survive, e.g. &H10012 becomes &H10000. An empty result falls back to a
      ' backup scan.
      ScanReason = ScanReason And &HFF0000
      ' Default to backup scan if nothing else specified.
      If ScanReason = 0 Then ScanReason = FileTaskRequest.RequestFlags.Req_BackupScan
      ' Make sure the record is loaded.
      Dim NodeRow As SyncDBLib.DBTables.NodesRow = Me.NodesRow
      ' Check the parent nodes for pending scans.
      Dim NodeParent As NodeItem
      ' ForceScan skips the ancestor check and queues even when a parent's pending scan would
      ' cover this node.
      If ForceScan = False Then
        Dim SearchId As Int64
        NodeParent = ParentNodeItem
        Do Until NodeParent Is Nothing
          ' The walk stops at the first ancestor that does not scan subfolders, since its scan
          ' would not reach this node.
          If NodeParent.m_ScanSubfolders = False Then Exit Do
          ' Queue keys put the relation id in the upper 32 bits and the node id in the lower 32,
          ' e.g. relation 3 and node 7 give 12884901895.
          SearchId = (CType(m_Relation.Id, Int64) << 32) + NodeParent.NodeId
          SyncLock s_LockNodes
            If s_NodesToScan.ContainsKey(SearchId) Then
              'Don't schedule a scan because a parent already has a scan scheduled
              If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring ScanRequest because parent node has a scan pending. " & vbCrLf _
                                       & String.Format("Request RelationId={0}, NodeId={1}, NodeItemId={2}", m_Relation.Id, Me.NodeId, Me.NodeItemId) & vbCrLf _
                                       & String.Format("Parent with scan NodeId={0}, NodeItemId={1}", NodeParent.NodeId, NodeParent.NodeItemId), True, True)
              End If
              Return
            End If
          End SyncLock
          NodeParent = NodeParent.ParentNodeItem
        Loop
      End If

      ' The time is moved only for subtree requests or the two sentinel dates. A later time is
      ' lowered to now, an earlier one is kept, and #1/1/1900# is always replaced with now.
      If ScanSubfolders OrElse NextArchiveThin = #1/1/1900# OrElse NextArchiveThin = #12/31/2099# Then
        'Next scan has requested scanning subtree OrElse Next scan is for Backup and a new subtree was added that has not previously been scanned.
        Dim NowDate As Date = Date.UtcNow
        If NowDate < NextArchiveThin OrElse NextArchiveThin = #1/1/1900# Then
          'Don't set the time to a value less than the current value unless it is the Req_BackupScan.
          NextArchiveThin = NowDate
        End If
      End If

      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ScanSubfolders={0}, ScanReason={1}, NextArchiveThin.ToLocalTime={2}, RelationId={3}, NodeId={4}", ScanSubfolders, ScanReason.ToString, NextArchiveThin.ToLocalTime, m_Relation.Id, Me.NodeId) & vbCrLf &
                                                     "FullSubFolder=" & Me.FullSubFolder, True, True)

      ' And binds tighter than Or, so this clears bits 16 to 23, inserts the new reason and sets
      ' ScanPending. The SubTree bit then follows ScanSubfolders.
      NewNodeFlags = NodeRow.Flags And &HFF00FFFF Or ScanReason Or SyncCommon.Nodes_Flags.ScanPending
      If ScanSubfolders Then
        NewNodeFlags = NewNodeFlags Or SyncCommon.Nodes_Flags.SubTree
      Else
        NewNodeFlags = NewNodeFlags And Not SyncCommon.Nodes_Flags.SubTree
      End If
      ' The Nodes table is written through the adapter only when the flags or time actually
      ' changed.
      If NewNodeFlags <> NodeRow.Flags OrElse NextArchiveThin <> NodeRow.NextArchiveThin Then
        NodeRow.NextArchiveThin = NextArchiveThin
        NodeRow.Flags = NewNodeFlags
        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
      End If

      Dim now As Date = Date.UtcNow
      ' Requests due more than one hour ahead are not queued here, although the row still carries
      ' ScanPending and the time.
      Dim ScanDateLimit As Date = now.AddHours(1)
      Dim LongNodeId As Int64 = (CType(m_Relation.Id, Int64) << 32) + Me.NodeId
      SyncLock s_LockNodes
        ' The node is dropped from s_NodesReturnedForScan so that it is tracked only in
        ' s_NodesToScan from here on.
        If s_NodesReturnedForScan.ContainsKey(LongNodeId) = True Then
          s_NodesReturnedForScan.Remove(LongNodeId)
          TraceChangeToScan(LongNodeId, #1/1/1900#, "Removed from s_NodesReturnedForScan")
        End If
        If s_NodesToScan.ContainsKey(LongNodeId) = False Then
          ' E.g. a time two hours from now is only logged; a time ten minutes ahead or already
          ' past is queued.
          If NextArchiveThin > ScanDateLimit Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ScanRequest not queued due to future scan time={0}. s_NodesToScan.Count={1:n0}, s_NodesReturnedForScan.Count={2:n0}", NextArchiveThin, s_NodesToScan.Count, s_NodesReturnedForScan.Count), True, True)
          Else
            s_NodesToScan.Add(LongNodeId, NextArchiveThin)
            TraceChangeToScan(LongNodeId, NextArchiveThin, "Added to s_NodesToScan")
            cProgress.UpdateQueuedFolderScans(NumPendingScans)
            TraceNodesToScan()
          End If
        Else
          ' An existing entry is removed when the new time lies beyond the hour window. Otherwise
          ' the earlier of the queued and new times is kept.
          If NextArchiveThin > ScanDateLimit Then
            ' Next scan has more backup time remaining.
            s_NodesToScan.Remove(LongNodeId)
            TraceChangeToScan(LongNodeId, NextArchiveThin, String.Format("Removed old scan because new scan time is in the future. s_NodesToScan.Count={0:n0}, s_NodesReturnedForScan.Count={1:n0}", s_NodesToScan.Count, s_NodesReturnedForScan.Count))
            cProgress.UpdateQueuedFolderScans(NumPendingScans)
          ElseIf s_NodesToScan(LongNodeId) > NextArchiveThin Then
            ' Next scan is due sooner than currently queued.
            s_NodesToScan(LongNodeId) = NextArchiveThin
            TraceChangeToScan(LongNodeId, NextArchiveThin, "Update s_NodesToScan")
          End If
          TraceNodesToScan()
        End If
        ' _LowScanDate only moves earlier, tracking the soonest time passed through here.
        If NextArchiveThin < _LowScanDate Then _LowScanDate = NextArchiveThin

      End SyncLock

      ' Once more than 50000 nodes or file action rows are held in memory, this node tries to
      ' release itself right after queuing.
      If (s_Nodes.Count > 50000) OrElse (cSyncDBAccess.Tables.FileActions.Rows.Count > 50000) Then
        DisposeIfNotInUse()
      End If
    Catch ex As Exception
      ' The error is attached and rethrown; Finally still pops the routine and releases the mutex.
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
      s_LockNodesTable.ReleaseMutex()
    End Try
  End Sub
  ''' <summary>
  ''' Records the end of a scan of this node. In Setup mode the result goes to
  ''' s_PreviewCompletedScans. In other non-Interactive modes it is saved to the Nodes row, or
  ''' parked while request queue actions for the node are active. Interactive mode only dequeues.
  ''' </summary>
  Public Sub ScanCompleted(ByVal SubfoldersScanned As Boolean)

    If NodesRow Is Nothing Then
      ' Read the record before we get the lock to avoid deadlock.
      DisposeIfNotInUse()
      Return
    End If
    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ScanCompleted SubfoldersScanned={0}, NextArchiveThin={1}, NodeId={2}, NodeItemId={3}", SubfoldersScanned, NextArchiveThin, Me.NodeId, Me.NodeItemId), True, True)

    ' Setting #12/31/2099# makes the later less-than checks fail, so no backup flags are added for
    ' a relation without archive roots.
    If m_Relation.HasArchiveRoots = False AndAlso SyncRunMode <> SyncCommon.SyncRunModes.Setup AndAlso SyncRunMode <> SyncCommon.SyncRunModes.Interactive AndAlso NextArchiveThin <> #1/1/2100# Then
      ' Relation has no archive roots. Do not reschedule with an archive scan time.
      NextArchiveThin = #12/31/2099#
    End If
    ' Remove the entry from the ActiveNodes array so a new cache scan can be scheduled.
    RemoveNodeToScan((CType(m_Relation.Id, Int64) << 32) + Me.NodeId)
    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("s_NodesToScan.Count={0:n0}, s_NodesReturnedForScan={1:n0}", s_NodesToScan.Count, s_NodesReturnedForScan.Count), True, True)
    cProgress.UpdateQueuedFolderScans(NumPendingScans)

    ' Setup mode leaves the database alone. It records the computed flags, and a date of
    ' #12/31/2099# unless the relation has archive roots, as a preview entry.
    If SyncRunMode = SyncCommon.SyncRunModes.Setup Then
      Dim ThinDate As Date = #12/31/2099#
      If m_Relation.HasArchiveRoots Then ThinDate = NextArchiveThin
      Dim NewFlags As SyncCommon.Nodes_Flags = NodesRow.Flags
      If m_ScanSubfolders = False OrElse SubfoldersScanned Then
        ' The mask clears bits 16 to 23 and the two lowest bits. This happens only when the scan
        ' was not meant to cover subfolders or did cover them; otherwise the old flags stay and
        ' the subtree scan remains outstanding.
        NewFlags = NodesRow.Flags And &HFF00FFFC
      End If
      ' Backup flags are added only when a real date before #12/31/2099# exists and BackupPending
      ' is not already set.
      If NextArchiveThin < #12/31/2099# AndAlso (CType(NewFlags, Int32) And SyncCommon.Nodes_Flags.BackupPending) = 0 Then
        ' No scan is scheduled. Add a backup scan.
        NewFlags = NewFlags Or SyncCommon.Nodes_Flags.BackupPending Or SyncCommon.Nodes_Flags.BackupTriggered
      End If
      Dim CompletedScan As New CompletedPreviewScan With {.Flags = NewFlags, .NextArchiveThin = ThinDate, .NodeId = Me.NodeId, .RelationId = m_Relation.Id}
      s_PreviewCompletedScans.Add(CompletedScan)
    End If

    If SyncRunMode <> SyncCommon.SyncRunModes.Setup AndAlso SyncRunMode <> SyncCommon.SyncRunModes.Interactive Then
      Dim NewFlags As SyncCommon.Nodes_Flags = NodesRow.Flags
      If m_ScanSubfolders = False OrElse SubfoldersScanned Then
        ' Assume we will scan all subfolders in a future pass.
        NewFlags = NodesRow.Flags And &HFF00FFFC
      End If
      If NextArchiveThin < #12/31/2099# AndAlso (CType(NewFlags, Int32) And SyncCommon.Nodes_Flags.BackupPending) = 0 Then
        ' No scan is scheduled. Add a backup scan.
        NewFlags = NewFlags Or SyncCommon.Nodes_Flags.BackupPending Or SyncCommon.Nodes_Flags.BackupTriggered
      End If

      ' Check for any open requests. If we have any we cannot update the scan time until those requests complete.
      Dim List As List(Of FileTaskRequest) = cQueueMgr.ActiveActions(Me.NodeItemId)
      ' While actions remain, the completion is parked instead of saved. SubfoldersScanned is ORed
      ' so an earlier full-subtree completion is not lost. The blocking list is replaced by the
      ' newest one.
      If List.Count > 0 Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("ScanCompleted delayed due to active requests.", True, True)
        Dim NodeScan As SavedCompletedScan = Nothing
        s_LockNodesTable.WaitOne()
        Try
          If s_CompletedScans.TryGetValue(Me.NodeItemId, NodeScan) = False Then
            NodeScan = New SavedCompletedScan
            NodeScan.Node = Me
            s_CompletedScans.Add(Me.NodeItemId, NodeScan)
          End If
          NodeScan.SubfoldersScanned = NodeScan.SubfoldersScanned Or SubfoldersScanned
          NodeScan.BlockingRequests = List
        Finally
          s_LockNodesTable.ReleaseMutex()
        End Try
        ' This return skips DisposeIfNotInUse, so the node stays cached with its parked
        ' completion.
        Return
      End If

      ' The row write and adapter update happen under the mutex so they do not interleave with
      ' ScanRequest's updates.
      Try
        s_LockNodesTable.WaitOne()
        NodesRow.NextArchiveThin = NextArchiveThin
        NodesRow.Flags = NewFlags
        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
      Catch ex As Exception
        Throw
      Finally
        s_LockNodesTable.ReleaseMutex()
      End Try
    End If 'End SyncRunMode <> SyncCommon.SyncRunModes.Setup AndAlso SyncRunMode <> SyncCommon.SyncRunModes.Interactive
    DisposeIfNotInUse()

  End Sub
  ''' <summary>
  ''' Sums the file list counts of cached nodes, counting nodes without a list as zero. When more
  ''' than 100 nodes are cached it returns -1 rather than a count.
  ''' </summary>
  Public Shared ReadOnly Property NumActiveFiles() As Integer
    Get
      ' Attempt to count the number of active files in the Node objects.
      Dim Count As Int32 = 0
      SyncLock s_LockNodes
        If s_Nodes.Count <= 100 Then
          For Each NodeItem As NodeItem In s_Nodes.Values
            If NodeItem.m_FileList IsNot Nothing Then Count += NodeItem.m_FileList.Count
          Next
        Else
          ' Never calculate if number in nodes is too many.
          Count = -1
        End If
      End SyncLock
      Return Count
    End Get
  End Property
  ''' <summary>
  ''' Collects the node ids of cached nodes in relation RelId, skipping nodes whose NodesRow is
  ''' Nothing.
  ''' </summary>
  Private Shared ReadOnly Property ActiveNodeIds(ByVal RelId As Int32) As HashSet(Of Int32)
    Get
      ' Return a list of all active nodes for specified relation.
      Dim Retval As New HashSet(Of Int32)
      SyncLock s_LockNodes
        For Each NodeItem As NodeItem In s_Nodes.Values
          If NodeItem.NodesRow IsNot Nothing AndAlso NodeItem.m_Relation.Id = RelId Then
            Retval.Add(NodeItem.NodesRow.NodeId)
          End If
        Next
      End SyncLock
      Return Retval
    End Get
  End Property
  ''' <summary>
  ''' A hit refreshes LastAccess, which keeps the node out of PurgeObsoleteNodes for the next ten
  ''' seconds. A miss returns Nothing.
  ''' </summary>
  Public Shared Function FindNodeByNodeItemId(ByVal NodeItemId As String) As NodeItem
    Dim Node As NodeItem = Nothing
    SyncLock s_LockNodes
      If s_Nodes.TryGetValue(NodeItemId, Node) Then Node.LastAccess = Date.UtcNow
    End SyncLock
    Return Node
  End Function
  ''' <summary>
  ''' Uses the same 64-bit relation/node key as the scan queue. Unlike FindNodeByNodeItemId, it does
  ''' not touch LastAccess.
  ''' </summary>
  Public Shared Function FindNodeByNodeId(ByVal RelationId As Int32, ByVal NodeId As Int32) As NodeItem
    Dim Node As NodeItem = Nothing
    SyncLock s_LockNodes
      s_NodesByNodeId.TryGetValue((CType(RelationId, Int64) << 32) + NodeId, Node)
    End SyncLock
    Return Node
  End Function

  Public Shared Sub PurgeObsoleteNodes(ByVal PurgeAll As Boolean)
    ' The Static value lasts across calls and throttles normal purges to once per 30 seconds;
    ' PurgeAll ignores the throttle.
    Static NextPurgeDate As Date = #1/1/1900#

    Dim ThisRtn As Int32
    Dim ObsoleteId As Date
    Dim NodesToPurge As LinkedList(Of NodeItem)
    Dim SearchList As LinkedList(Of String)
    Try
      ThisRtn = cMELRADEX.MELRADEX_RoutinePush("SPINodeItem.PurgeObsoleteNodes PurgeAll=" & CStr(PurgeAll), MELRADEX_Status_GroupId.GroupId_cMELRADEX)

      If g_BackupThinningActive Then Return

      If PurgeAll = False AndAlso NextPurgeDate > Date.Now Then Return ' Do not execute retention more than once every 30 seconds.
      NextPurgeDate = Date.Now.AddSeconds(30)

      ' Nodes accessed in the last ten seconds count as recent and are kept unless PurgeAll.
      ObsoleteId = Date.UtcNow.AddSeconds(-10)
      NodesToPurge = New LinkedList(Of NodeItem)
      SearchList = New LinkedList(Of String)
      ' Create a list of items with a last access more than ten seconds ago and are not pending scans.
      Dim NodesSnapshot As List(Of KeyValuePair(Of String, NodeItem))
      SyncLock s_LockNodes
        ' The copy lets the checks and disposals below run without holding s_LockNodes.
        NodesSnapshot = New List(Of KeyValuePair(Of String, NodeItem))(s_Nodes)
      End SyncLock
      ' SearchList gathers the keys that are kept. A node is also kept when a key kept earlier in
      ' this pass begins with its own key.
      For Each Node As KeyValuePair(Of String, NodeItem) In NodesSnapshot
        If Node.Value.m_LastAccess > ObsoleteId AndAlso PurgeAll = False Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Node not yet expired. LastAccess.ToLocalTime={0}, Node={1}", Node.Value.m_LastAccess.ToLocalTime, Node.Key), True, True)
          SearchList.AddLast(Node.Key)
        ElseIf Node.Value.ScanPending Then
          SearchList.AddLast(Node.Key)
        Else
          ' Check to see if this node is the parent node of any nodes scheduled to be purged.
          For Each NodeId As String In SearchList
            If NodeId.StartsWith(Node.Key) Then
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Node '{0}' is parent of saved node Node='{1}'. ", Node.Key, NodeId), True, True)
              GoTo ContinueLoop
            End If
          Next
          If cQueueMgr.NodeInUse(Node.Value.NodeItemId) Then
            'Don't delete the node because there is an active buffer request in the request queue.
            SearchList.AddLast(Node.Key)
          ElseIf (Node.Value.ReleaseHistoryRecords = False) Then
            SearchList.AddLast(Node.Key)
          ElseIf Node.Value.FullSubFolder <> "\" OrElse PurgeAll Then
            ' We will dispose the root node only if PurgeAll.
            NodesToPurge.AddLast(Node.Value)
          End If
        End If
ContinueLoop:
      Next
      ' Dispose all nodes on the list.
      For Each Node As NodeItem In NodesToPurge
        ' PurgeAll disposes directly but still spares nodes without a parent. Normal purges go
        ' through DisposeIfNotInUse.
        If PurgeAll Then
          ' Only dispose nodes that are not root level.
          If Node.ParentNodeItem IsNot Nothing Then Node.Dispose()
        Else
          Node.DisposeIfNotInUse()
        End If
      Next
      ' A full purge also drops parked completions and forces every remaining node to reload its
      ' children. It removes Nodes table rows whose relation/node key is no longer cached, walking
      ' backwards so removals do not shift rows yet to be visited.
      If PurgeAll Then
        ' Mark all nodes to reload the child nodes.
        Try
          s_LockNodesTable.WaitOne()
          s_CompletedScans.Clear()
          SyncLock s_LockNodes
            For Each Node As NodeItem In s_Nodes.Values
              Node.m_ChildNodesLoaded = False
            Next
            For I As Int32 = cSyncDBAccess.Tables.Nodes.Rows.Count - 1 To 0 Step -1
              With cSyncDBAccess.Tables.Nodes(I)
                Dim NodeId As Long = (CType(.RelationId, Int64) << 32) + .NodeId
                If s_NodesByNodeId.ContainsKey(NodeId) = False Then cSyncDBAccess.Tables.Nodes.RemoveNodesRow(cSyncDBAccess.Tables.Nodes(I))
              End With
            Next

          End SyncLock
        Catch ex As Exception
          Throw
        Finally
          s_LockNodesTable.ReleaseMutex()
        End Try
      End If

    Catch ex As Exception
      ' Unlike ScanRequest, errors here are reported and not rethrown.
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
    Finally
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} Nodes remain active. ", s_Nodes.Count), True, True)
      cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
    End Try

  End Sub
  Public ReadOnly Property NodeItemId As String
    Get
      Return m_NodeItemId
    End Get
  End Property

#End Region

#Region " LastAccess Property and ScanPending. "
  Public Property LastAccess() As DateTime
    Get
      Return m_LastAccess
    End Get
    Set(ByVal value As DateTime)
      m_LastAccess = value
    End Set
  End Property

#End Region

  ''' <summary>
  ''' Loads this node's child rows into the shared Nodes table once, until m_ChildNodesLoaded is
  ''' cleared. Jet gets positional ? parameters and other providers named ones. It then rebuilds
  ''' m_NodeRowsForName from the whole table.
  ''' </summary>
  Private Sub ReadNodesForFolderContents()
    If m_ChildNodesLoaded = True Then Return
    Dim ThisRtn As Integer
    Try
      'Read all child nodes. This will become the cSyncDBAccess.Tables.Nodes Collection.
      ThisRtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReadNodesForFolderContents", MELRADEX_Status_GroupId.GroupId_cMELRADEX)
      Dim FillCount As Int32 = 0
      If cAdoNet.IsJet Then
        cAdoNet.FillDataTable("Select * from Nodes Where RelationId=? And ParentNodeId=?", Nothing, CommandType.Text, 600, New Object() {m_Relation.Id, m_NodeId}, New String() {"@RelationId", "@ParentNodeId"}, True, cSyncDBAccess.Tables.Nodes, FillCount, Nothing, Nothing, False)
      Else
        cAdoNet.FillDataTable("Select * from Nodes Where RelationId=@RelationId And ParentNodeId=@ParentNodeId", Nothing, CommandType.Text, 600, New Object() {m_Relation.Id, m_NodeId}, New String() {"@RelationId", "@ParentNodeId"}, True, cSyncDBAccess.Tables.Nodes, FillCount, Nothing, Nothing, False)
      End If
      m_NodeRowsForName.Clear()
      For Each NodeRow As SyncDBLib.DBTables.NodesRow In cSyncDBAccess.Tables.Nodes.Rows
        With NodeRow
          If .RowState <> DataRowState.Deleted Then
            ' The table also holds rows of other parents and relations, so only this node's
            ' non-deleted children are indexed. Names are uppercased and the first row wins on
            ' duplicates.
            If .RelationId = m_Relation.Id AndAlso .ParentNodeId = m_NodeId Then
              Dim KeyName As String = .NodeName.ToUpperInvariant
              If m_NodeRowsForName.ContainsKey(KeyName) = False Then
                m_NodeRowsForName.Add(KeyName, NodeRow)
              End If
            End If
          End If
        End With
      Next
      m_ChildNodesLoaded = True
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ' LastAccess is refreshed even when the fill fails. m_ChildNodesLoaded is set only on
      ' success, so a failed load is retried.
      m_LastAccess = Date.UtcNow
      cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
    End Try
  End Sub

#Region " NormalizeNodeName "
  ''' <summary>
  ''' Only trailing whitespace is trimmed; then one leading backslash is removed and a trailing one
  ''' added. E.g. "\Docs\Sub  " becomes "Docs\Sub\", while empty or all-space input becomes "\".
  ''' </summary>
  Private Function NormalizeNodeName(ByVal NodeName As String) As String
    Dim NewNodeName As String
    If Len(NodeName) = 0 Then
      NewNodeName = "\"
    Else
      NewNodeName = RTrim(NodeName)
    End If
    If NewNodeName <> "\" Then
      If NewNodeName.StartsWith("\") Then NewNodeName = NewNodeName.Remove(0, 1)
      If NewNodeName.EndsWith("\") = False Then NewNodeName &= "\"
    End If
    Return NewNodeName
  End Function
#End Region

End Class
