Imports MELRADEXEnumLib.TypeEnums
Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra.MELRADEXCommon
Imports ZendaTec
Imports ZendaTec.FileIOProcedures
Imports ZendaTec.FileIOSharedModule
Imports ZendaTec.FileTaskRequest

Imports MELRADEXMsgManager4.MELRADEXMsgs
Imports SyncCommonLib.SyncCommon.SyncRunModes
Imports SyncObjSecurityLib
Imports System.Collections.Concurrent

Partial Friend Class NodeItem
    Implements IDisposable

    Public LastFolderScanStarted As Date
    Public LastCompletedFolderScanStarted As Date
    Public SkipProcessingFolder As Boolean
    Private _RecentEventCountForNode As Integer
    Private _RecentEventCountTime As Date

    Friend FolderInfoByPath() As FolderInfo
    Private Shared s_Nodes As New SortedDictionary(Of String, NodeItem)(New SortStringDescending())
    Private Shared s_LockNodes As Object = New Object
    Private Shared s_LockNodesTable As New System.Threading.Mutex
    Private m_SubNodes As SortedDictionary(Of String, NodeItem)
    Private m_LockSubNodes As New Object

    Private Shared s_NodesToScan As New Dictionary(Of Long, Date)
    Friend Shared s_NodesReturnedForScan As New Dictionary(Of Long, Date)
    Private Shared _LowScanDate As Date = #12/31/2078#

    Private Shared s_NodesByNodeId As New Dictionary(Of Long, NodeItem)


    Private m_Relation As JobItem
    Private m_NodeId As Integer
    Private m_NodeName As String

    Private m_LastAccess As Date
    Private m_ParentNodeItem As NodeItem
    Private m_FileListLock As New Threading.Mutex
    Private m_FileList As SortedList(Of String, CacheEntry)
    Private m_FolderList As SortedList(Of String, CacheEntry)
    Private m_IdxFile As Integer
    Private m_FolderListLock As New Threading.Mutex
    Private m_IdxFolder As Integer

    Private Shared s_PreviewCompletedScans As New List(Of CompletedPreviewScan)
    Protected m_FullSubFolder As String
    Private m_NodeItemId As String
    Private m_NodesRow As SyncDBLib.DBTables.NodesRow
    Private m_CacheByPath() As CacheEntryForRoot
    Private m_ChildNodesLoaded As Boolean
    Private m_ReadFolderContentResults As List(Of ReadFolderReq)
    Private m_ReadFolderContentsComplete As New Threading.ManualResetEvent(False)
    Private m_ReadFolderNumBusy As Integer

    Private m_FolderContents As Concurrent.ConcurrentQueue(Of ZendaTec.FileVersion)
    Private m_NodeRowsForName As New Generic.Dictionary(Of String, SyncDBLib.DBTables.NodesRow)(StringComparer.OrdinalIgnoreCase)

    Private Shared s_CompletedScans As New Dictionary(Of String, SavedCompletedScan)(StringComparer.OrdinalIgnoreCase)
    Private Shared _s_ActiveScanKey As Long


    ''' <summary>
    ''' Counts change events for this node within a rolling 15-second window; each call adds one to
    ''' the count.
    ''' </summary>
    Friend Sub GenerateOptimizedFolderScan(ftRequest As FileTaskRequest)
        '---
        '--- If this is a re-invoke because of a forced
        '--- UI change scan, don't count it.
        If (ftRequest.MonReason And (USN_ReasonCodes.RequestProcessingFromUI Or USN_ReasonCodes.RequestVerifyCloudUI)) <> 0 _
        OrElse ftRequest.IsFolderScan Then
            ' UI-forced and folder-scan requests clear the count, so after the increment below
            ' they count as a single event.
            _RecentEventCountForNode = 0
        End If
        '--- If our time window expired, reset count
        If _RecentEventCountTime < Date.UtcNow.AddSeconds(-15) Then
            _RecentEventCountTime = Date.UtcNow
            _RecentEventCountForNode = 0
        End If
        _RecentEventCountForNode += 1

    End Sub

#Region "Node Properties"

    Public ReadOnly Property NodeName As String
        Get
            Return m_NodeName
        End Get
    End Property

    Public ReadOnly Property ParentNodeItem As NodeItem
        Get
            Return m_ParentNodeItem
        End Get
    End Property

    ''' <summary>
    ''' The folder from the root of the job, starting and ending in "\": "\" for the root node,
    ''' "\Docs\Sub\" below it.
    ''' </summary>
    Public ReadOnly Property FullSubFolder As String
        Get
            Return m_FullSubFolder
        End Get
    End Property

    ''' <summary>The id of the job (relation) the node belongs to.</summary>
    Friend ReadOnly Property RelActId As Integer
        Get
            Return m_Relation.Id
        End Get
    End Property

    ''' <summary>
    ''' The id of the folder's Nodes row: -1 while it has none, or 0 then when RecNoZeroOK is set.
    ''' With AddIfMissing a missing row is added first, under the row of the parent folder.
    ''' </summary>
    Public ReadOnly Property NodeId(Optional ByVal RecNoZeroOK As Boolean = False, Optional ByVal AddIfMissing As Boolean = False) As Integer
        Get
            If m_NodeId < 0 AndAlso AddIfMissing Then AddNodesRow()
            If m_NodeId < 0 AndAlso RecNoZeroOK Then Return 0
            Return m_NodeId
        End Get
    End Property

    ''' <summary>The node id as <see cref="NodeId"/> gives it.</summary>
    Default Friend ReadOnly Property Item(ByVal RecNoZeroOK As Boolean, Optional ByVal AddIfMissing As Boolean = False) As Integer
        Get
            Return NodeId(RecNoZeroOK, AddIfMissing)
        End Get
    End Property

    ''' <summary>The node id of the parent folder, 0 for the root node; the parent's row is added if missing.</summary>
    Friend ReadOnly Property ParentNodeId As Integer
        Get
            If m_ParentNodeItem Is Nothing Then Return 0
            Return m_ParentNodeItem.NodeId(False, True)
        End Get
    End Property

    ''' <summary>When the folder is next scanned for its archive versions; 1/1/2100 until a Nodes row gives it.</summary>
    Public Property NextArchiveThin As Date

    ''' <summary>When the backup copies of the folder are next thinned; 12/31/2099 for never.</summary>
    Public ReadOnly Property NextBackupThin As Date
        Get
            If NodesRow Is Nothing OrElse NodesRow.IsNextBackupThinNull Then Return #12/31/2099#
            Return NodesRow.NextBackupThin
        End Get
    End Property

    ''' <summary>True when the last read of the folder found subfolders for the folder pass.</summary>
    Public ReadOnly Property HasSubfolders As Boolean
        Get
            Return m_FolderList IsNot Nothing AndAlso m_FolderList.Count > 0
        End Get
    End Property

    ''' <summary>True when the folder of this node was found on the root IdxRoot.</summary>
    Public ReadOnly Property ParentFolderExists(ByVal IdxRoot As Integer) As Boolean
        Get
            Return FolderInfoByPath(IdxRoot).FolderTested AndAlso FolderInfoByPath(IdxRoot).FolderExists
        End Get
    End Property

    ''' <summary>
    ''' Adds the Nodes row of the folder with a new node id of the job, under its parent's row, and
    ''' writes it to the database.
    ''' </summary>
    Private Sub AddNodesRow()
        Dim ParentId As Integer = ParentNodeId
        Try
            s_LockNodesTable.WaitOne()
            Dim Row As SyncDBLib.DBTables.NodesRow = cSyncDBAccess.Tables.Nodes.NewNodesRow
            With Row
                .RelationId = m_Relation.Id
                .NodeId = m_Relation.GetNewNodeId()
                .NodeName = m_NodeName
                .ParentNodeId = ParentId
                .Flags = 0
                .NextArchiveThin = NextArchiveThin
                .NextBackupThin = #12/31/2099#
            End With
            cSyncDBAccess.Tables.Nodes.AddNodesRow(Row)
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
            m_NodesRow = Row
            m_NodeId = Row.NodeId
            SyncLock s_LockNodes
                s_NodesByNodeId.Add((CLng(m_Relation.Id) << 32) + m_NodeId, Me)
            End SyncLock
            ModuleName = String.Format("SPINodeItem[{0}][{1}]", Me.NodeItemId, m_NodeId)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("NodeId=" & CStr(m_NodeId) & " assigned to folder node from a new Nodes record. ", True, True)
        Finally
            s_LockNodesTable.ReleaseMutex()
        End Try
    End Sub

    Private ReadOnly Property m_ScanSubfolders As Boolean
        Get
            Return ((Me.NodesRow.Flags And SyncDBLib.Enums.NodeFlags.ScanSubfolders) <> 0)
        End Get
    End Property
    Private ReadOnly Property m_ScanReason As RequestFlags
        Get
            ' The scan reason is bits 16 to 23 of the node flags, for example Flags &H1230005
            ' gives &H230000. A missing NodesRow gives 0, meaning no scan is requested.
            Return CType(If(Me.NodesRow?.Flags, 0) And &HFF0000, RequestFlags)
        End Get
    End Property

    '---
    '--- The number of nodes to scan
    Public Shared ReadOnly Property NumNodes As Integer
        Get
            Return s_Nodes.Count
        End Get
    End Property

    '
    ' The key ((RelationId << 32) + NodeId) that we are currently scanning, if
    ' one has been assigned for scan.
    '
    Friend Shared Property s_ActiveScanKey() As Long
        Get
            Return _s_ActiveScanKey
        End Get
        Set(value As Long)

            ' Progress is refreshed only when the key changes, so setting the same key again costs
            ' nothing.
            If _s_ActiveScanKey <> value Then
                _s_ActiveScanKey = value

                Globals.cProgress.UpdateQueuedFolderScans(NumPendingScans)
            End If
        End Set
    End Property
    '
    ' Request that we remove the one item that is currently being scanned.
    ' This may have already happened recursively, so we won't throw errors
    ' here for non-existence
    '
    Private Shared Sub RemoveNodeToScan(Key As Long)

        SyncLock s_LockNodes
            If s_NodesReturnedForScan.ContainsKey(Key) Then
                If s_NodesReturnedForScan.Remove(Key) Then TraceChangeToScan(Key, #1/1/1900#, "Removed from s_NodesReturnedForScan")
            Else
                If s_NodesToScan.Remove(Key) Then TraceChangeToScan(Key, #1/1/1900#, "Removed from s_NodesToScan")
                TraceNodesToScan()
            End If
            ' The low date falls back to the 2078 sentinel when nothing waits, so callers
            ' comparing against it see no due scan.
            If s_NodesToScan.Count = 0 Then
                _LowScanDate = #12/31/2078#
            Else
                _LowScanDate = s_NodesToScan.Values.Min()
            End If
        End SyncLock
    End Sub

    '
    ' The current low scan date for the given root.
    '
    Friend Shared ReadOnly Property LowScanDate() As Date
        Get
            Return _LowScanDate
        End Get
    End Property

    '
    ' Find number of NodeItems sitting in NodesToScan but not in ReturnedForScan
    '
    Public Shared ReadOnly Property NumPendingScans() As Integer
        Get
            Dim cnt As Integer
            '
            ' We have more nodes to scan if we are actively monitoring or if there is at least
            ' one NodeItem with files to be verified.
            '
            SyncLock s_LockNodes        ' 2.1.67
                ' Counts entries dated before now plus 30 seconds, so scans queued a little into
                ' the future still show as pending.
                Dim TwentySecondsSinceLastAction = Date.UtcNow.AddSeconds(30)
                cnt = (From d As Date In s_NodesToScan.Values Where d < TwentySecondsSinceLastAction).Count()
                '---
                '--- Include those that have been returned for scan
                '--- recently, but haven't been completed yet.
                cnt += (From d As Date In s_NodesReturnedForScan.Values Where d < TwentySecondsSinceLastAction).Count()
                ' The scan being worked on is in the returned set but is not pending, so it is
                ' taken off the count.
                If s_ActiveScanKey <> 0 AndAlso s_NodesReturnedForScan.ContainsKey(s_ActiveScanKey) Then
                    cnt -= 1
                End If

            End SyncLock
            Return cnt
        End Get
    End Property

    Friend ReadOnly Property NodesRow As SyncDBLib.DBTables.NodesRow
        Get
            If m_NodesRow Is Nothing Then
                Return Nothing
            End If
            ' A detached row is fetched again by relation and node id. The mutex serialises this
            ' with the bulk load in ScansQueueFromDatabase.
            If m_NodesRow.RowState = Data.DataRowState.Detached Then
                Try
                    s_LockNodesTable.WaitOne()
                    m_NodesRow = Globals.cSyncDBAccess.Tables.Nodes.FindByRelationIdNodeId(m_Relation.Id, Me.NodeId)
                Catch ex As Exception
                    Throw
                Finally
                    s_LockNodesTable.ReleaseMutex()
                End Try
            End If
            Return m_NodesRow
        End Get
    End Property
    Public Shared Function AnyScanPending(ftRequest As FileTaskRequest) As Boolean
        '
        ' Is our UI queued to scan the given node?  If so, don't interfier
        ' with it.
        '
        Dim NodeItemKeyPrefix As String
        SyncLock Globals.g_LockCommandQueue
            ' While a single-folder delete trigger is being handled, every caller is told to wait.
            If g_TriggerRequest IsNot Nothing AndAlso g_TriggerRequest.IsFolder AndAlso g_TriggerRequest.ChangeEvent = MELRADEXEnumLib.MELRADEXEnums.MonitorChangeEvents.RcdDeleted Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("AnyScanPending: Must wait to un-nest single folder delete event. ", True, True)
                Return True
            End If
        End SyncLock

        ' Folder requests, other than the temp folder, extend the key with the upper-cased name
        ' and a trailing backslash. This lets the prefix match the folder and all its subnodes but
        ' not sibling names that merely start the same way.
        If ftRequest.IsFolder AndAlso ftRequest.PrimaryFileName <> Globals.cQueueMgr.SureSyncTempFolder Then
            NodeItemKeyPrefix = ftRequest.NodeItemId & ftRequest.PrimaryFileName.ToUpperInvariant() & "\"
        Else
            NodeItemKeyPrefix = ftRequest.NodeItemId
        End If
        If FindNodeByNodeItemId(NodeItemKeyPrefix) Is Nothing Then
            Return False
        End If
        ' True only when the folder scan in progress is on this node or one beneath it.
        If CurJobItem IsNot Nothing AndAlso _
        CurJobItem.CurrentNodeItem IsNot Nothing AndAlso _
        g_TriggerRequest IsNot Nothing AndAlso _
        g_TriggerRequest.IsFolderScan AndAlso _
        CurJobItem.CurrentNodeItem.NodeItemId.StartsWith(NodeItemKeyPrefix) Then
            Return True
        End If
        Return False
    End Function
    Public Property MayHaveHistory As Boolean
    Public ReadOnly Property ScanFullPendingForNode As Boolean
        Get
            Return (m_ScanReason <> 0) AndAlso m_ScanSubfolders
        End Get
    End Property
    Public ReadOnly Property ScanPending() As Boolean
        Get
            If m_ScanReason <> 0 Then
                ' Key layout is RelationId in the high 32 bits and NodeId in the low 32. For
                ' example, relation 3 and node 7 give 3 * 4294967296 + 7 = 12884901895.
                Dim Key As Long = (CLng(m_Relation.Id) << 32) + CLng(NodeId)
                ' The node's own entry is ignored while it is the active scan, but its subnodes
                ' are still checked below.
                If Key <> s_ActiveScanKey Then
                    SyncLock s_LockNodes
                        ' Only entries due within the next 10 seconds count as pending.
                        Dim MaxKey As Date = Date.UtcNow.AddSeconds(10)
                        If s_NodesToScan.ContainsKey(Key) Then
                            If s_NodesToScan(Key) <= MaxKey Then
                                Return True
                            End If
                        Else
                            ' The returned set is consulted only when the key is not in the
                            ' waiting queue.
                            If s_NodesReturnedForScan.ContainsKey(Key) Then
                                If s_NodesReturnedForScan(Key) <= MaxKey Then
                                    Return True
                                End If
                            End If
                        End If
                    End SyncLock
                End If
            End If
            ' Recurses through all subnodes, so a pending scan anywhere below makes this node
            ' pending.
            SyncLock m_LockSubNodes
                If m_SubNodes Is Nothing Then
                    Return False
                Else
                    For Each oSubNode In m_SubNodes.Values
                        If oSubNode.ScanPending Then Return True
                    Next
                End If
            End SyncLock
            Return False
        End Get
    End Property
#End Region


    '
    ' We queue scans to the monitor thread to help spread the monitor
    ' activity over time.
    '
    ' Now that we are queueing monitor scans, this routine no longer
    ' returns the node to scan.  It can load the initial scan queue
    ' at the beginning of processing.
    '
    Public Shared Sub ScansQueueFromDatabase(SelectRelId As Integer, ForThinning As Boolean)
        Dim RoutineId As Integer
        ' In Preview mode nothing is queued from the database.
        If Globals.SyncRunMode <> SyncCommonLib.SyncCommon.SyncRunModes.Preview Then
            Try
                RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("NodeItem.ScansQueueFromDatabase", -MELRADEXMsgs.AssertPresent)
                ' The mutex is held for the whole load and is released in Finally, also on the
                ' early returns below.
                s_LockNodesTable.WaitOne()

                Globals.cProgress.StartInitTask(MELRADEXMsgManager4.MELRADEX_Msg(6138), False, False)
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg($"SelectRelId={SelectRelId}, ForThinning={ForThinning}", True, True)
                End If
                If SelectRelId <> 0 Then
                    ' A thinning load for a relation without archive roots returns before any
                    ' queued scans are dropped.
                    If ForThinning AndAlso Not JobSet(JobSet.FindRelIndexFromId(SelectRelId), False).HasArchiveRoots Then
                        Return
                    End If
                    SyncLock s_LockNodes
                        ' Walks backwards by index because entries are removed inside the loop.
                        ' Scans for other relations are dropped and scans for the selected
                        ' relation are kept.
                        For n = s_NodesToScan.Count - 1 To 0 Step -1
                            ' If the current active scan uses this relation, keep it.
                            Dim RelId As Integer = CInt(s_NodesToScan.Keys(n) >> 32)
                            If RelId <> SelectRelId Then
                                Dim Key As Long = s_NodesToScan.Keys(n)
                                RemoveNodeToScan(Key)
                                Globals.cProgress.UpdateQueuedFolderScans(NumPendingScans)
                            End If
                        Next
                    End SyncLock
                    Dim oRootNode As NodeItem = JobSet(JobSet.FindRelIndexFromId(SelectRelId), False).RootNode
                Else
                    For r As Integer = 1 To JobSet.Count
                        Dim oRootNode As NodeItem = JobSet(r, False).RootNode
                    Next
                End If

                ' WARNING - As soon as we create a scan for a node, Sub NodeItem.ScanFolderFileForChange quickly reads the file list for the
                '           folder.  For large directories,  the scan will complete  before the more  nodes are read  from the  database.
                ' So, the database query below must be composed within a single transaction so none of the files qualified below
                ' are processed.
                '
                ' The checks on NextArchive need to be mutually exclusive with the test immediately after the database query.
                ' Otherwise, if a certain file is verified twice, our active file system monitor might pick up the modified folder
                ' timestamp.
                '
                Dim cutoffArchive As Date = Date.UtcNow
                For r As Integer = 1 To JobSet.Count
                    If JobSet(r, False) IsNot Nothing Then
                        If ForThinning AndAlso Not JobSet(r, False).HasArchiveRoots Then
                            Continue For
                        End If
                        Dim iRelId As Integer = JobSet(r, False).Id
                        If SelectRelId <> 0 AndAlso iRelId <> SelectRelId Then
                            Continue For
                        End If
                        ' we should retrieval all the nodes that need to be thined in the database in a way so that we are selected earliest event times first...basically in post time order
                        'Check if Last event time is after then the last clean up time or clean up is due on all the nodes. sort based on last event time before scaning for thinning for the relation id

                        Dim rows() As SyncDBLib.DBTables.NodesRow
                        ' Jet takes positional ? parameters, while the other provider takes named
                        ' ones. Both queries return due rows in NextArchiveThin order.
                        If cAdoNet.IsJet Then
                            cAdoNet.FillDataTable(
                            "Select * From Nodes Where RelationId=? and NextArchiveThin <= ? order by NextArchiveThin",
                            Nothing,
                            CommandType.Text, 600,
                            {iRelId, cutoffArchive},
                            {"@RelationId", "@NextArchiveThin"}, True,
                            cSyncDBAccess.Tables.Nodes,
                            0, Nothing, Nothing, False)
                        Else
                            cAdoNet.FillDataTable(
                             "Select * From Nodes Where RelationId=@RelationId and NextArchiveThin <= @NextArchiveThin order by NextArchiveThin",
                             Nothing,
                             CommandType.Text, 600,
                             {iRelId, cutoffArchive},
                             {"@RelationId", "@NextArchiveThin"}, True,
                             cSyncDBAccess.Tables.Nodes,
                             0, Nothing, Nothing, False)

                        End If

                        ' Re-selects from the in-memory Nodes table so only this relation's rows
                        ' due by the cutoff are walked, whatever other rows the table already
                        ' holds.
                        rows = cSyncDBAccess.Tables.Nodes.Select($"RelationId={iRelId} and NextArchiveThin <= '{cutoffArchive}'")
                        'Use my own method of reading the rows from the table, as DS automatic geneated multple ;
                        '   - for compound key (Parentnodeid, nodeid)
                        '   - UI layer cLoadData.LoadCurrentNodeItemsFromDb

                        For Each row In rows
                            ' Rows removed from or deleted in the table are skipped, since they no
                            ' longer describe a live node.
                            If row.RowState = Data.DataRowState.Detached OrElse row.RowState = Data.DataRowState.Deleted Then
                                Continue For
                            End If



                            ' A row whose node cannot be built is logged and skipped; the load
                            ' carries on.
                            Dim oNodeItem As NodeItem = LoadNodeFromNodeId(iRelId, row.NodeId, row)
                            If oNodeItem Is Nothing Then
                                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg($"ParentNodeId={row.ParentNodeId} for NodeId={row.NodeId} as not found in the database.", True, True)
                                End If
                            Else
                                ' Cancelling stops the load at once. Scans already queued stay in
                                ' the queue.
                                If IsJobCanceling(SyncCommonLib.SyncCommon.SyncStsTypes.Canceled) Then
                                    Return
                                End If
                                ' The node is queued with the scan-reason bits and subfolder flag
                                ' stored on its row.
                                oNodeItem.ScanRequest(row.Flags And &HFF0000, (row.Flags And SyncDBLib.Enums.NodeFlags.ScanSubfolders) <> 0, False)
                                ' Progress text is refreshed on every 100th queued node, not on
                                ' each one.
                                If s_NodesToScan.Count > 0 AndAlso s_NodesToScan.Count Mod 100 = 0 Then
                                    Globals.cProgress.StartInitTask(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(6139), s_NodesToScan.Count), False, False)
                                End If
                            End If
                        Next
                    End If
                Next
                TraceNodesToScan()

            Catch ex As Exception
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
                Throw

            Finally
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
                s_LockNodesTable.ReleaseMutex()
            End Try
        End If
    End Sub


    Friend Shared Sub ClearFoldersToScan()
        SyncLock s_LockNodes
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg($"ClearFoldersToScan removed {s_NodesToScan.Count:n0} NodesToScan, {s_NodesReturnedForScan.Count:n0} NodesReturnedForScan", True, True)
                TraceNodesToScan()
            End If
            ' Both the waiting queue and the returned set are emptied, which includes any scan
            ' handed out but not finished.
            s_NodesToScan.Clear()
            s_NodesReturnedForScan.Clear()
        End SyncLock
    End Sub
    Friend Shared Sub ClearNodesReturnedForScan()
        SyncLock s_LockNodes
            ' The returned set is expected to be empty here. Leftovers are logged before they are
            ' cleared.
            If s_NodesReturnedForScan.Count > 0 Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg($"Found s_NodesReturnedForScan.Count={s_NodesReturnedForScan.Count:n0} when we expected zero. ", True, True)
                    TraceNodesToScan()
                End If
                s_NodesReturnedForScan.Clear()
            End If
        End SyncLock
    End Sub
    '
    ' Get first folder to scan from the scan queue
    '
    Friend Shared Function GetFolderToScan() As FileTaskRequest
        Dim NextWorkDate As Date
        Dim ReturnValue As FileTaskRequest = Nothing

        Do While s_NodesToScan.Count > 0
            Dim ScanKey As Long
            ' The strict less-than keeps the first of equal dates, and an entry dated 2100 or
            ' later is never chosen.
            Dim ScanDate As Date = #1/1/2100#
            SyncLock s_LockNodes
                For Each ScanNode In s_NodesToScan
                    If ScanNode.Value < ScanDate Then
                        ScanDate = ScanNode.Value
                        ScanKey = ScanNode.Key
                    End If
                Next
            End SyncLock
            ' Splits the key back into RelationId from the high 32 bits and NodeId from the low
            ' 32.
            Dim RelationId As Integer = CInt(ScanKey >> 32)
            Dim NodeId As Integer = CInt(ScanKey And &HFFFFFFFFL)
            Dim oNode As NodeItem
            ' The entry leaves the queue before its node is loaded, so a node missing from the
            ' database drops the request and the loop moves on.
            RemoveNodeToScan(ScanKey)
            oNode = LoadNodeFromNodeId(RelationId, NodeId, Nothing)
            If oNode Is Nothing Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg($"NodeId={NodeId} for RelationId={RelationId} was not found in the database. Scan request ignored. ", True, True)
                End If
            Else
                SyncLock s_LockNodes
                    ' The original scheduled date is kept, so NumPendingScans and ScanPending
                    ' judge it by when it was due.
                    s_NodesReturnedForScan.Add(ScanKey, ScanDate)
                End SyncLock
                TraceChangeToScan(ScanKey, ScanDate, "Added to s_NodesReturnedForScan")

                Dim ftq As ZendaTec.FileTaskRequest = Globals.cSyncWatch.CreateJrnlWorkItem(oNode.m_Relation,
                                                                 1,
                                                                 oNode.FullSubFolder,
                                                                 If(oNode.m_ScanSubfolders, "*", "."),
                                                                 False, ScanDate, Date.UtcNow,
                                                                  USN_ReasonCodes.RcdMonitorStartup,
                                                                  0, New ZendaTec.FRN With {.FRN1 = 0L, .FRN2 = 0L}, 0L, Guid.NewGuid,
                                                                  False, 0, oNode.m_ScanReason)

                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg($"Adding folder scan for RelationId={oNode.m_Relation.Id}, Path={ftq.Subfolder & ftq.PrimaryFileName}, s_NodesToScan.Count={s_NodesToScan.Count:n0}, s_NodesReturnedForScan.Count={s_NodesReturnedForScan.Count:n0}", True, True)
                End If
                ' A duplicate already in the work queue is not added again, but the scan stays in
                ' the returned set.
                If Not Globals.cQueueMgr.QueueJrnlWork(ftq, False, False) Then
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg($"Ignoring duplicate entry for RelationId={oNode.m_Relation.Id}, Subfolder={oNode.FullSubFolder}", True, True)
                    ftq = Nothing
                End If
                ' The work queue hands out its own next item, which need not be the scan just
                ' queued. The loop ends at the first item returned, or when the scan queue is
                ' empty.
                ReturnValue = Globals.cQueueMgr.GetJrnlWork(NextWorkDate, False)
                If ReturnValue IsNot Nothing Then
                    Exit Do
                End If
            End If
        Loop
        Return ReturnValue
    End Function


End Class
