Imports System.Text
Imports System.Threading
Imports MELRADEXDBLib4
Imports MELRADEXLicenseLib4
Imports MELRADEXEnumLib
Imports DorleTra
Imports ZendaTec
Imports SyncDBLib.DBTables
Imports SyncLicenseLib
Imports SyncCommonLib

Partial Class NodeItem : Implements IDisposable

#Region "Declarations"

#End Region

#Region "Properties"

    Public Shared Sub DeleteCompletedPreviewScans()
        Dim Hdl As Integer

        Try
            Hdl = cMELRADEX.MELRADEX_RoutinePush("NodeItem.DeleteCompletedPreviewScans", -2)

            s_LockNodesTable.WaitOne()

            ' Each saved scan is written under s_LockNodesTable. The list is cleared only after
            ' all updates succeed, so a failed update leaves every entry for the next call, and
            ' repeating an update writes the same values.
            For Each PreviewScan In s_PreviewCompletedScans
                cAdoNet.ExecuteCmd(String.Format("Update Nodes Set Flags={0}, NextArchiveThin={1} Where RelationId={2} and NodeId={3} ",
                                                 CInt(PreviewScan.Flags), cAdoNet.SQLDateTime(PreviewScan.NextArchiveThin, False), PreviewScan.RelationId, PreviewScan.NodeId),
                                   CommandType.Text, 600, Nothing, Nothing, Nothing, False)
            Next

            s_PreviewCompletedScans.Clear()
            cProgress.UpdateQueuedFolderScans(NumPendingScans)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Hdl)
            s_LockNodesTable.ReleaseMutex()
        End Try
    End Sub


    'Does not attempt to save the node state (for potential restart in job could be involved)
    Friend Sub ScanRootFolder(ScanReason As FileTaskRequest.RequestFlags)
        Dim Hdl As Integer
        Try
            Hdl = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ScanRootFolder", -2)
            s_LockNodesTable.WaitOne()

            Try
                cAdoNet.OpenDatabase("", False, True)
            Catch ex As Exception
                ' A failure to open marks the database unusable for later callers before the error
                ' propagates.
                cSyncDBAccess.AllowDBUse = False
                Throw
            End Try
            ' The flag reset below and the root scan request commit or roll back together.
            cAdoNet.BeginTransaction(System.Transactions.IsolationLevel.Unspecified, 600)

            'Clear out fields to insure rows identified during scan process will get properly identified as to what must still be done
            For Each NodeRow As SyncDBLib.DBTables.NodesRow In cSyncDBAccess.Tables.Nodes.Rows
                If (NodeRow.Flags And 3) <> 0 AndAlso NodeRow.ParentNodeId <> 0 Then
                    ' Clears bits 0-1 and 16-23 of the cached row and resets NextArchiveThin to
                    ' the #12/31/2099# marker, for non-root rows only.
                    NodeRow.Flags = NodeRow.Flags And (Not &HFF0003)
                    NodeRow.NextArchiveThin = #12/31/2099#
                End If
            Next
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)

            ' This database update goes further than the cached rows: every non-root row of this
            ' relation with any flag set gets Flags = 0.
            cAdoNet.ExecuteCmd(String.Format("Update Nodes Set Flags = 0, NextArchiveThin={1} where RelationId={0} and Flags <> 0 and ParentNodeId <> 0 ", m_Relation.Id, cAdoNet.SQLDateTime(#12/31/2099#, False)),
                               CommandType.Text, 600, Nothing, Nothing, Nothing, False)

            ' Add root folder to be scanned
            ScanRequest(ScanReason, True, False)

            cAdoNet.CommitTransaction(False)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            cAdoNet.RollbackTransaction(False)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Hdl)
            s_LockNodesTable.ReleaseMutex()
        End Try
    End Sub

    Friend Shared Function DeleteObsoleteNodes(JobItem As JobItem) As Integer
        Dim Hdl As Integer
        ' The 10-minute limit applies only outside archive backup and verify modes.
        Dim MaxRunTime As DateTime = DateTime.UtcNow.AddMinutes(10)
        Dim NodeIdsTable As New DataTable()
        Dim Result As Integer = 0
        Dim TotalDeletedRows As Integer = 0
        Try
            Hdl = cMELRADEX.MELRADEX_RoutinePush("NodeItem.DeleteObsoleteNodes", -2)
            ' Lock order is LockTables then s_LockNodesTable, matching
            ' DeleteNodeIdsForDeletedFolders. The releases run in reverse order.
            cSyncCommon.LockTables.WaitOne()
            s_LockNodesTable.WaitOne()

            cProgress.StartInitTask(MELRADEX_Msg(6134), False, True)
            'Clear out node records no longer needed based on NextBackupThin  & LastSFileDetect date/times
            PurgeObsoleteNodes(True)


            Dim ActiveNodeIds As HashSet(Of Int32) = NodeItem.ActiveNodeIds(JobItem.Id)

            ' First find all NodeIds that are marked as deleted and no longer have children
            Dim NodesTable As New DataTable()
            ' Candidates are non-root nodes of this job with no flags, NextBackupThin at
            ' #12/31/2099# and no FileActions rows. Jet binds ? markers by position, so the values
            ' must stay in the order of the object array.
            If cAdoNet.IsJet = True Then
                cAdoNet.FillDataTable("select n.NodeId from Nodes as n where n.RelationId = ? and n.NextBackupThin = ? and n.Flags = 0 and n.ParentNodeId <> 0 and not exists (select fa.NodeId from FileActions as fa " &
                                      "  where fa.RelationId = n.RelationId and fa.NodeId = n.NodeId) ", Nothing, CommandType.Text, 600,
                                      New Object() {JobItem.Id, #12/31/2099#}, New String() {"@RelationId", "@MaxArchiveThin"}, False,
                                      NodesTable, 0, Nothing, Nothing, False)
            Else
                cAdoNet.FillDataTable("select n.NodeId from Nodes as n where n.RelationId = @RelationId and n.NextBackupThin = @MaxArchiveThin and n.Flags = 0 and n.ParentNodeId <> 0 and not exists (select fa.NodeId from FileActions as fa " &
                                      "  where fa.RelationId = n.RelationId and fa.NodeId = n.NodeId) ", Nothing, CommandType.Text, 600,
                                      New Object() {JobItem.Id, #12/31/2099#}, New String() {"@RelationId", "@MaxArchiveThin"}, False,
                                      NodesTable, 0, Nothing, Nothing, False)
            End If
            If NodesTable.Rows.Count > 0 Then
                'Find all nodes that were deleted from the file system and save to g_NodeIdsToDelete

                For Each dr As DataRow In NodesTable.Rows
                    Dim NodeId As Integer = dr("NodeId")

                    ' Nodes in ActiveNodeIds are never queued, in either phase.
                    If ActiveNodeIds.Contains(NodeId) = False Then
                        'Found node to be deleted.  Save it in global queue

                        Dim item As Long = CLng(JobItem.Id) << 32 Or NodeId

                        ' Packs relation and node into one Long so one global queue can hold nodes
                        ' of several jobs. Id 5 and NodeId 7 give 5 << 32 Or 7 = 21474836487.
                        g_NodeIdsToDelete.Enqueue(item)
                    End If
                Next

                ' DeleteNodeIdsForDeletedFolders waits on the same two mutexes this thread already
                ' holds. A Mutex is reentrant for its owning thread, and each ReleaseMutex there
                ' undoes only its own WaitOne.
                If g_NodeIdsToDelete.Count > 0 Then
                    DeleteNodeIdsForDeletedFolders()
                End If
            End If

            ' Second, get a batch node IDs (the lowest level subordinate IDs) to delete
            Do
                Dim NodeIdsToDelete As New Queue(Of Integer)
                Result = 0
                If SyncRunMode <> SyncCommon.SyncRunModes.BackupArchive AndAlso SyncRunMode <> SyncCommon.SyncRunModes.VerifyArchive AndAlso
                    DateTime.UtcNow > MaxRunTime Then Exit Do
                If IsJobCanceling(SyncCommon.SyncStsTypes.Backup) Then Exit Do

                ' Check for nodes where the parent node could not be found (worst case scenario, we should not have these but due
                ' to application issues we may)
                If cAdoNet.IsJet = True Then
                    ' A node whose ParentNodeId matches no node of the same relation is an orphan.
                    ' Deleting orphans turns their children into orphans, so the Do loop repeats
                    ' until a pass deletes nothing, removing one tree level per pass.
                    cAdoNet.FillDataTable("Select Nodes.NodeId From Nodes Left Join Nodes as P on P.NodeId = Nodes.ParentNodeId and Nodes.RelationId = P.RelationId Where Nodes.RelationId=? and P.NodeId Is Null and Nodes.ParentNodeId <> 0 ",
                                          Nothing, CommandType.Text, 600, New Object() {JobItem.Id}, New String() {"@RelationId"}, False,
                                          NodeIdsTable, 0, Nothing, Nothing, False)
                Else
                    cAdoNet.FillDataTable("Select Nodes.NodeId From Nodes Left Join Nodes as P on P.NodeId = Nodes.ParentNodeId and Nodes.RelationId = P.RelationId Where Nodes.RelationId=@RelationId and P.NodeId Is Null and Nodes.ParentNodeId <> 0 ",
                                          Nothing, CommandType.Text, 600, New Object() {JobItem.Id}, New String() {"@RelationId"}, False,
                                          NodeIdsTable, 0, Nothing, Nothing, False)
                End If
                For Each dr As DataRow In NodeIdsTable.Rows
                    Dim NodeId As Integer = dr("NodeId")

                    If ActiveNodeIds.Contains(NodeId) = False Then
                        'Found node to be deleted
                        NodeIdsToDelete.Enqueue(NodeId)
                    End If
                Next

                Result = DeleteNodesRecByBatch(JobItem.Id, NodeIdsToDelete, MaxRunTime)

                TotalDeletedRows += Result
            Loop While Result <> 0


        Catch ex As Exception
            ' Errors are reported, not rethrown, so the count deleted so far is still returned.
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
        Finally
            If NodeIdsTable IsNot Nothing Then
                NodeIdsTable.Dispose()
                NodeIdsTable = Nothing
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} total records deleted. ", TotalDeletedRows), True, True)
            cMELRADEX.MELRADEX_RoutinePop(Hdl)
            s_LockNodesTable.ReleaseMutex()
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
        Return TotalDeletedRows
    End Function

    ''' <summary>
    ''' Look thru g_NodesIdsToDelete and then make sure records within each of those folder(s) are also deleted.
    ''' Note that only g_FileFolderChangesQueueLock readerlock is assumed currently in already place.
    ''' </summary>
    ''' <remarks>MUST be called from a subordinate thread that can be aborted for linited intervals and have not initiated a transaction</remarks>
    Friend Shared Sub DeleteNodeIdsForDeletedFolders()
        Dim Hdl As Integer
        Try
            Hdl = cMELRADEX.MELRADEX_RoutinePush("NodeItem.DeleteNodeIdsForDeletedFolders", -2)

            cSyncCommon.LockTables.WaitOne()
            s_LockNodesTable.WaitOne()
            cProgress.StartInitTask(MELRADEX_Msg(6134), False, True)

            PurgeObsoleteNodes(True)

            'Loop thru list delete nodeids
            Dim MaxRunTime As DateTime = DateTime.UtcNow.AddMinutes(1)
            Dim NodeIdsToDelete As New Queue(Of Integer)
            Dim ParentId As Integer
            ' Stops after one minute. Entries left in g_NodeIdsToDelete wait for a later call.
            While g_NodeIdsToDelete.Count > 0 AndAlso DateTime.UtcNow < MaxRunTime

                Dim item As Long = g_NodeIdsToDelete.Dequeue()
                Dim RelId As Integer = CInt(item >> 32)
                ' Unpacks the key built in DeleteObsoleteNodes. The high 32 bits are the relation
                ' id and the low 32 bits the NodeId, so 21474836487 gives RelId 5 and NodeId 7.
                Dim NodeId As Integer = CInt(item And &HFFFFFFFFL)
                ' ParentId holds the relation id of the ids gathered so far, not a node.
                ' DeleteNodesRecByBatch takes a single relation, so the gathered ids are flushed
                ' whenever the relation changes. 0 means nothing has been gathered yet.
                If RelId <> ParentId Then
                    'Check if records need to be deleted for current NodeIdsToDelete
                    If ParentId <> 0 Then
                        DeleteNodesRecByBatch(ParentId, NodeIdsToDelete, MaxRunTime)
                        NodeIdsToDelete.Clear()
                    End If

                    ParentId = RelId
                End If

                ' One dequeued folder can add many ids. The batch routine splits them into groups
                ' of 100.
                DeleteNodeRecords(RelId, NodeId, NodeIdsToDelete)

            End While

            'Check if records need to be deleted for current NodeIdsToDelete
            If ParentId <> 0 Then
                DeleteNodesRecByBatch(ParentId, NodeIdsToDelete, MaxRunTime)
            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Hdl)
            s_LockNodesTable.ReleaseMutex()
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the folder and every descendant have NextBackupThin at #12/31/2099#.
    ''' Ids are enqueued after their children, so a child never follows its parent in
    ''' NodeIdsToDelete.
    ''' </summary>
    Private Shared Function DeleteNodeRecords(RelId As Integer, NodeIdToDelete As Integer, NodeIdsToDelete As Queue(Of Integer)) As Boolean
        Dim NodesTable As New DataTable
        Dim DeleteFolder As Boolean = True

        ' Load folder node and all children
        If cAdoNet.IsJet = True Then
            cAdoNet.FillDataTable("Select NodeId, NextBackupThin From Nodes Where Nodes.RelationId=? and Nodes.ParentNodeId=? ",
                                  Nothing, CommandType.Text, 600, New Object() {RelId, NodeIdToDelete}, New String() {"@RelationId", "@ParentNodeId"}, False,
                                  NodesTable, 0, Nothing, Nothing, False)
        Else
            cAdoNet.FillDataTable("Select NodeId, NextBackupThin From Nodes Where Nodes.RelationId=@RelationId And Nodes.ParentNodeId=@ParentNodeId ",
                                  Nothing, CommandType.Text, 600, New Object() {RelId, NodeIdToDelete}, New String() {"@RelationId", "@ParentNodeId"}, False,
                                  NodesTable, 0, Nothing, Nothing, False)
        End If

        ' Recursively delete child nodes
        For Each dr As DataRow In NodesTable.Rows
            Dim NodeId As Integer = dr("NodeId")

            ' A single child that is still thinning keeps this folder. Through the False return it
            ' also keeps every ancestor up to the dequeued folder.
            If CDate(dr("NextBackupThin")) <> #12/31/2099# Then
                'Do not delete root folder if any files or folders are nested under it that are not marked to keep thinning
                DeleteFolder = False
            ElseIf DeleteNodeRecords(RelId, NodeId, NodeIdsToDelete) = False Then
                DeleteFolder = False
            End If
        Next

        ' Delete the NodeId
        If DeleteFolder Then
            'All nested folders and files were marked to keep thinning
            NodeIdsToDelete.Enqueue(NodeIdToDelete)
        End If

        Return DeleteFolder

    End Function

    'Create a dictionary object of nodes where each needed to be kept.  The Key is the nodeid, the Value is the original parent nodeid 
    'Capture original parent nodeid in case the current parent needs to be removed (because it does not exist anymore) and then its parent
    'node which determines which node grand children to remove should also not already exist in node table
    Private Shared Sub AddParentNodes(NodeIdsToKeep As Dictionary(Of Integer, Integer), RelationId As Integer)
        Dim LoopAgain As Boolean

        Dim RemovedNodeIds As New HashSet(Of Integer)
        Do
            LoopAgain = False
            ' Every Add or Remove is followed by Exit For and a new pass, because a Dictionary
            ' cannot be changed while For Each enumerates it.
            For Each NodeIdToKeep As KeyValuePair(Of Integer, Integer) In NodeIdsToKeep
                ' Each parent is looked up once. Entries are skipped when they are roots (0), when
                ' their parent is already kept, or when their parent is known to be removed.
                If NodeIdToKeep.Value <> 0 AndAlso NodeIdsToKeep.ContainsKey(NodeIdToKeep.Value) = False AndAlso RemovedNodeIds.Contains(NodeIdToKeep.Value) = False Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Searching for ParentNodeId={0} for NodeId={1}", NodeIdToKeep.Value, NodeIdToKeep.Key), True, True)
                    End If
                    'See if parent nodeid was already deleted
                    Dim NewParent As New DataTable
                    cAdoNet.FillDataTable(String.Format("select n.NodeId, n.ParentNodeId from Nodes as n where n.RelationId={0} And n.NodeId={1} ", RelationId, NodeIdToKeep.Value),
                                          Nothing, CommandType.Text, 600, Nothing, Nothing, False, NewParent, 0, Nothing, Nothing, False)
                    ' The parent is kept only if it still exists and its own parent was not
                    ' removed. It enters with its own parent, so the next pass walks one level
                    ' further up.
                    If NewParent IsNot Nothing AndAlso NewParent.Rows.Count > 0 AndAlso RemovedNodeIds.Contains(CInt(NewParent(0)("ParentNodeId"))) = False Then
                        Dim nid As Integer = CInt(NewParent(0)("NodeId"))
                        Dim pnid As Integer = CInt(NewParent(0)("ParentNodeId"))
                        If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Saving NodeId={0}, ParentNodeId={1} into NodeIdsToKeep", nid, pnid), True, True)
                        End If
                        NodeIdsToKeep.Add(nid, pnid)
                    Else
                        'Cannot add parent NodeId since it was already deleted.
                        'Also cannot keep any other NodeId that declared the deleted ParentNodeId as one of its original ParentNodeId
                        If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing NodeId={0} from NodeIdsToKeep since ParentNodeId={1} does Not exist.", NodeIdToKeep.Key, NodeIdToKeep.Value), True, True)
                        End If
                        If RemovedNodeIds.Contains(NodeIdToKeep.Key) = False Then RemovedNodeIds.Add(NodeIdToKeep.Key)
                        NodeIdsToKeep.Remove(NodeIdToKeep.Key)

                        'Search for any nodes that use this removed Parentnodeid as one of its parents. This node can not be kept later because 
                        'its reference parentid does not exist anymore
                        For Each NodeId As KeyValuePair(Of Integer, Integer) In NodeIdsToKeep
                            ' This loop only collects into RemovedNodeIds. Removal waits for the
                            ' loop below so NodeIdsToKeep is not changed while it is enumerated.
                            If NodeId.Value = NodeIdToKeep.Key OrElse NodeId.Value = NodeIdToKeep.Value Then
                                'Remove this NodeId from keep list
                                If RemovedNodeIds.Contains(NodeId.Key) = False Then RemovedNodeIds.Add(NodeId.Key)
                            End If
                        Next

                        'Also remove later child noid that declared the deleted ParentNodeId as one of its original ParentNodeId
                        For Each NodeIdToRemove As Integer In RemovedNodeIds
                            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing NodeId={0} from NodeIdsToKeep since ParentNodeId={1} does Not exist.", NodeIdToRemove, NodeIdToKeep.Value), True, True)
                            End If
                            If NodeIdsToKeep.ContainsKey(NodeIdToRemove) Then NodeIdsToKeep.Remove(NodeIdToRemove)
                        Next
                    End If
                    LoopAgain = True
                    Exit For
                End If
            Next
        Loop While LoopAgain = True
    End Sub

    Private Shared Function DeleteNodesRecByBatch(RelationId As Int32, NodeIdsToProcess As Queue(Of Int32), AbortTime As DateTime) As Integer

        ' With an empty queue nothing is logged or executed.
        If NodeIdsToProcess.Count = 0 Then Return 0
        Dim TotalDeleted As Integer = 0
        Dim CommitCount As Integer = 0
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DeleteNodesRecByBatch: {0:n0} NodeIdsToProcess", NodeIdsToProcess.Count), True, True)
        Dim NodeIds As New StringBuilder(2048)

        While NodeIdsToProcess.Count > 0
            If NodeIds.Length > 0 Then NodeIds.Append(","c)
            NodeIds.Append(NodeIdsToProcess.Dequeue.ToString)
            CommitCount += 1

            ' Flushes every 100 ids to keep the IN list short. 100 ids of up to 11 characters plus
            ' 99 commas is at most 1199 characters, within the 2048 builder capacity.
            If CommitCount >= 100 Then
                If cAdoNet.IsJet Then
                    ' FileHistory and FileActions rows go before the Nodes rows so no history or
                    ' action row is left naming a deleted node.
                    TotalDeleted += cAdoNet.ExecuteCmd("Delete * from FileHistory as H Where H.RelationId=" & RelationId &
                                         " and H.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                    TotalDeleted += cAdoNet.ExecuteCmd("Delete * From FileActions as F Where F.RelationId=" & RelationId &
                                         " and F.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                    TotalDeleted += cAdoNet.ExecuteCmd("Delete * From Nodes as N Where N.RelationId=" & RelationId &
                                         " and N.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                Else
                    TotalDeleted += cAdoNet.ExecuteCmd("Delete FileHistory From FileHistory as H Where H.RelationId=" & RelationId &
                                         " and H.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                    TotalDeleted += cAdoNet.ExecuteCmd("Delete FileActions From FileActions as F Where F.RelationId=" & RelationId &
                                         " and F.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                    TotalDeleted += cAdoNet.ExecuteCmd("Delete Nodes From Nodes as N Where N.RelationId=" & RelationId &
                                         " and N.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                End If
                NodeIds.Clear()
                CommitCount = 0
                ' On timeout the rows deleted so far are returned, the time check in the Do loop of
                ' DeleteObsoleteNodes then ends it, and ids still in NodeIdsToProcess are not
                ' deleted by this call. Archive backup and verify modes ignore the time limit.
                If SyncRunMode <> SyncCommon.SyncRunModes.BackupArchive AndAlso SyncRunMode <> SyncCommon.SyncRunModes.VerifyArchive AndAlso
                    DateTime.UtcNow > AbortTime Then Return TotalDeleted
            End If
        End While

        ' Deletes the remaining fewer than 100 ids.
        If CommitCount > 0 Then
            If cAdoNet.IsJet Then
                TotalDeleted += cAdoNet.ExecuteCmd("Delete * from FileHistory as H Where H.RelationId=" & RelationId &
                                     " and H.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                TotalDeleted += cAdoNet.ExecuteCmd("Delete * From FileActions as F Where F.RelationId=" & RelationId &
                                     " and F.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                TotalDeleted += cAdoNet.ExecuteCmd("Delete * From Nodes as N Where N.RelationId=" & RelationId &
                                     " and N.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
            Else
                TotalDeleted += cAdoNet.ExecuteCmd("Delete FileHistory From FileHistory as H Where H.RelationId=" & RelationId &
                                     " and H.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                TotalDeleted += cAdoNet.ExecuteCmd("Delete FileActions From FileActions as F Where F.RelationId=" & RelationId &
                                     " and F.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                TotalDeleted += cAdoNet.ExecuteCmd("Delete Nodes From Nodes as N Where N.RelationId=" & RelationId &
                                     " and N.NodeId in (" & NodeIds.ToString & ")", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
            End If

            NodeIds.Clear()
            CommitCount = 0
        End If

        ' Counts rows removed from all three tables, not the number of nodes.
        Return TotalDeleted
    End Function

#End Region

End Class
