Imports System.Collections.Generic
Imports System.Text
Imports MELRADEXDBLib4
Imports SyncDBLib.DBTables
Imports ZendaTec
Imports ZendaTec.ActionPath
Imports ZendaTec.ThreadTaskStack
Imports SyncCommonLib.SyncCommon
Imports ZendaTec.RootPathItem
Imports System.Security.Permissions
Imports System.Threading
Imports MELRADEXEnumLib.MELRADEXEnums
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports MELRADEXEnumLib.WinAPIs
Imports MELRADEXEnumLib

Partial Friend Class NodeItem
  Implements IDisposable

  ''' <summary>
  ''' One cached file or folder entry in this node's scan list, carrying both the current and the
  ''' original attributes and actions.
  ''' </summary>
  Friend Class CacheEntry
    Public FileName As String
    Public HistoricalFileName As String
    Public AlterDate As Long
    Public OrigDate As Long
    Public CreateDate As Long
    Public AccessDate As Long
    Public FileSize As Long
    Public EntryCreateTime As Date
    Public IdxRoot As Integer
    Public Attr As FileAttributes
    Public OrigAttr As FileAttributes
    Public ActnFlags As FileTaskRequest.FileActionsFlags
    Public HistFlags As ActionPath.FileHistoryFlags
    Public ArchVersion As Integer
    Friend ArchiveType As ArchInternalTypes
    Public RuleNumber As Short
    Friend NextRelDate As Date
    Friend FileAction As SyncActions
    Friend DirAction As SyncActions
    Friend OrigDirAction As SyncActions
    Friend OrigFileAction As SyncActions
    Friend FileActionsRow As FileActionsRow
    Friend FileHistoryRow As FileHistoryRow
    Public SecurityDescriptor As CommonSecurityDescriptor

    Public Overrides Function ToString() As String
      ' Builds a multi-line debugging representation of this cache entry.
      Dim sb As StringBuilder = New StringBuilder(2048)

      ' Builds the Cache Entry
      sb.AppendFormat("CacheEntry FileName={0}", FileName)
      sb.AppendFormat(", HistoricalFileName={0}", HistoricalFileName)
      sb.AppendFormat(", Attr={0}", Attr.ToString)
      sb.AppendFormat(", OrigAttr={0}", OrigAttr.ToString)

      sb.Append(Chr(13) & Chr(10))
      sb.AppendFormat("AccessDate={0}", AccessDate)
      sb.AppendFormat(", ActnFlags={0}", ActnFlags.ToString)
      sb.AppendFormat(", AlterDate={0}", AlterDate)
      sb.AppendFormat(", ArchiveType={0}", ArchiveType.ToString)
      sb.AppendFormat(", ArchVersion={0}", ArchVersion)
      sb.AppendFormat(", CreateDate={0}", CreateDate)

      sb.Append(Chr(13) & Chr(10))
      sb.AppendFormat("DirAction={0}", DirAction.ToString)
      sb.AppendFormat(", FileAction={0}", FileAction.ToString)
      sb.AppendFormat(", EntryCreateTime={0}", EntryCreateTime)
      ' Rows and the security descriptor are shown only as present or absent.
      sb.AppendFormat(", FileActionsRow={0}", If(FileActionsRow Is Nothing, "(Nothing)", "(Present)"))
      sb.AppendFormat(", FileHistoryRow={0}", If(FileHistoryRow Is Nothing, "(Nothing)", "(Present)"))

      sb.Append(Chr(13) & Chr(10))
      sb.AppendFormat("FileSize={0:n0}", FileSize)
      sb.AppendFormat(", HistFlags={0}", HistFlags.ToString)
      sb.AppendFormat(", IdxRoot={0}", IdxRoot)
      sb.AppendFormat(", NextRelDate={0}", NextRelDate)
      sb.AppendFormat(", OrigDate={0}", OrigDate)
      sb.AppendFormat(", OrigDirAction={0}", OrigDirAction.ToString)
      sb.AppendFormat(", OrigFileAction={0}", OrigFileAction.ToString)

      sb.Append(Chr(13) & Chr(10))
      sb.AppendFormat("RuleNumber={0}", RuleNumber)
      sb.AppendFormat(", SecurityDescriptor={0}", If(SecurityDescriptor Is Nothing, "(Nothing)", "(Present)"))

      Return sb.ToString
    End Function

  End Class
  Friend Class CacheEntryForRoot
    ''' <summary>
    ''' Contains pointers to the original and to all archive versions of a file found during a folder scan.
    ''' </summary>
    ''' <remarks>This is a holdover from earlier versions of the program when this information was retained in RAM. 
    ''' The number of versions has been increased beyond the original limit (which previosly caused file->folder overflow 
    ''' problems), but currently the facility is NOT used at all.</remarks>
    Public CacheEntry As CacheEntry
    Public ArchiveVersions() As CacheEntry
    Public NumArchiveVersions As Integer
  End Class
  Private Class ReadFolderReq
    Public ASyncResult As IAsyncResult
    Public Root As RootPathItem
    Public AsyncObj As RootPathItem.AsyncReadFolderContents
    Public AsyncBrowseObj As RootPathItem.AsyncBrowseFolderContents
  End Class
  Private Class SortStringDescending
    Implements IComparer(Of String)

    ' Compares the strings ordinally and returns the reversed result (descending order).
    Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
      ' The ordinal result is reversed, which sorts keys in descending byte order, unaffected by
      ' culture.
      Select Case String.Compare(x, y, StringComparison.Ordinal)
        Case 0
          Return 0
        Case Is > 0
          Return -1
        Case Else
          Return 1
      End Select
    End Function
  End Class

  ''' <summary>
  ''' FolderTested lets a False FolderExists be told apart from a folder that has not been checked
  ''' yet.
  ''' </summary>
  Friend Structure FolderInfo
    Public FolderExists As Boolean
    Public FolderTested As Boolean
  End Structure

  Private Class SavedCompletedScan
    ''' <summary>
    '''   Pointer to the node to be scanned.
    ''' </summary>
    Public Property Node As NodeItem

    ''' <summary>
    '''   True when subfolders of the node have been scanned.
    ''' </summary>
    Public Property SubfoldersScanned As Boolean

    ''' <summary>
    '''   Completed scan: Indicates when scan was completed, but some file actions were blocked or otherwise failed.
    '''   This contains all file action requests that were blocked.
    ''' </summary>
    Public Property BlockingRequests As List(Of FileTaskRequest)
  End Class

  Private Shared Sub TraceChangeToScan(ByVal Key As Long, ByVal WhenToProcess As Date, ByVal Msg As String)
    ' Traces additions or changes to the scan table
    If cMELRADEX.cMELRADEXLog.LogIsActive Then
      Dim RelIndex As Int32 = CInt(Key >> 32)
      ' Keys are (RelationId << 32) + NodeId, so the high half gives the relation and the low 31
      ' bits give the node; NodeId 17 in relation 3 is key 12884901905, which splits back to 3 and
      ' 17. Bit 31 is masked off, so this round trip holds only for non-negative NodeIds.
      Dim NodeId As Int32 = CInt(Key And &H7FFFFFFFL)
      Dim Node As NodeItem = NodeItem.FindNodeByNodeId(RelIndex, NodeId)
      If Not Node Is Nothing Then
        ' 1/1/1900 is passed when there is no scan time to show, and the time is then left out of
        ' the message.
        If WhenToProcess = #1/1/1900# Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Scan for {0}{1}, ", Node.FullSubFolder, If((Node.m_NodesRow.Flags And Nodes_Flags.ScanSubfolders) <> 0, "*", "")) & Msg, True, True)
        Else
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Scan for {0}{1}, WhenToProcess={2}, ", Node.FullSubFolder, If((Node.m_NodesRow.Flags And Nodes_Flags.ScanSubfolders) <> 0, "*", ""), WhenToProcess) & Msg, True, True)
        End If
      End If
    End If
  End Sub
  Private Shared Sub TraceNodesToScan()
    ' This little routine traces all in progress scans.
    If cMELRADEX.cMELRADEXLog.LogIsActive Then
      ' The counts are read before the lock is taken, so they are only a quick check for whether
      ' there is anything to trace.
      If Not (s_NodesToScan.Count = 0 AndAlso s_NodesReturnedForScan.Count = 0) Then
        Dim sb As StringBuilder = New StringBuilder(4096)
        SyncLock s_LockNodes
          sb.AppendFormat("s_NodesToScan.Count={0:n0}, s_NodesReturnedForScan.Count={1:n0}", s_NodesToScan.Count, s_NodesReturnedForScan.Count)
          ' Entries are listed only when a set holds 20 or fewer, which keeps the message short.
          If s_NodesToScan.Count <= 20 Then
            ' Add in matching filenames
            For Each kvp As KeyValuePair(Of Long, Date) In s_NodesToScan
              Dim RelIndex As Int32 = CInt(kvp.Key >> 32)
              Dim NodeId As Int32 = CInt(kvp.Key And &H7FFFFFFFL)
              Dim Node As NodeItem = NodeItem.FindNodeByNodeId(RelIndex, NodeId)
              If Not Node Is Nothing Then
                sb.Append(Chr(13) & Chr(10))
                sb.AppendFormat("Scan Queued for {0}{1}, Time={2}", Node.FullSubFolder, If((Node.m_NodesRow.Flags And Nodes_Flags.ScanSubfolders) <> 0, "*", ""), kvp.Value)
              End If
            Next kvp
          End If
          If s_NodesReturnedForScan.Count <= 20 Then
            ' Add in matching filenames
            For Each Key As Long In s_NodesReturnedForScan.Keys
              Dim RelIndex As Int32 = CInt(Key >> 32)
              Dim NodeId As Int32 = CInt(Key And &H7FFFFFFFL)
              Dim Node As NodeItem = NodeItem.FindNodeByNodeId(RelIndex, NodeId)
              If Not Node Is Nothing Then
                sb.Append(Chr(13) & Chr(10))
                sb.AppendFormat("Scan active or completed for {0}{1}", Node.FullSubFolder, If((Node.m_NodesRow.Flags And Nodes_Flags.ScanSubfolders) <> 0, "*", ""))
              End If
            Next Key
          End If
        End SyncLock
        ' Must trace outside synclock for the tracing DB not to cause a deadlock
        cMELRADEX.cMELRADEXLog.InsertMsg(sb.ToString, True, True)
      End If
    End If
  End Sub


  Private Sub AddMissingFolders()
    ' This routine is called when scanning is completed. No more files will be added.
    ' At this time, add filenames that exist in the history but are no longer in files
    ' so that the history can be deleted.
    ' This processing supports special functions (e.g. all folders need to exist in files to
    ' properly set the _X attribute).

    If SyncRunMode = SyncRunModes.PreviewClear Then Return ' history is not modified in preview clear mode.

    Dim ThisRtn As Integer
    Dim AddedCount As Integer

    Try
      ThisRtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AddMissingFolders", -2)
      m_FileListLock.WaitOne()
      ' The list is created when the scan left none, so history-only folders can still be added.
      If m_FileList Is Nothing Then
        m_FileList = New SortedList(Of String, CacheEntry)(256)
      End If

      ' Only the direct child nodes of this node are checked.
      Dim colNodes As List(Of NodesRow) = (From n As NodesRow In cSyncDBAccess.Tables.Nodes
                                             Where n.ParentNodeId = Me(False, True)
                                             Select n).ToList
      Dim sb As StringBuilder = New StringBuilder(256)
      For Each Node As NodesRow In colNodes
        Dim Found As Boolean = False

        Dim NodeName As String = ""
        ' The last character of the stored node name is dropped to get the name used in the file
        ' list. Names of length 0 or 1 become "".
        If Len(Node.NodeName) > 1 Then
          NodeName = Node.NodeName.Substring(0, Node.NodeName.Length - 1)
        End If
        ' File list keys are the upper-cased name, Chr(1), the root index as six digits, then
        ' Chr(1); for example "DOCS" at root 2 is "DOCS" & Chr(1) & "000002" & Chr(1). A folder
        ' counts as present when it is found under any root index.
        For Root As Integer = 0 To m_Relation.Roots.Count - 1
          sb.Clear()
          sb.Append(NodeName.ToUpperInvariant)
          sb.Append(Chr(1))
          sb.Append(Root.ToString("000000"))
          sb.Append(Chr(1))
          If m_FileList.ContainsKey(sb.ToString) Then
            Found = True
            Exit For
          End If
        Next Root
        If Not Found Then
          Dim NewEntry As CacheEntry = New CacheEntry
          With NewEntry
            .AccessDate = 0
            .ActnFlags = CType(0, FileTaskRequest.FileActionsFlags)
            .AlterDate = 0
            .ArchiveType = CType(0, ArchInternalTypes)
            .ArchVersion = 0
            .Attr = FileAttributes.Directory
            .CreateDate = 0
            .DirAction = SyncActions.NoAction
            .FileAction = SyncActions.NoAction
            .FileActionsRow = Nothing
            .FileHistoryRow = Nothing
            .FileName = NodeName
            .FileSize = 0
            .HistFlags = CType(0, FileHistoryFlags)
            ' HistoricalFileName keeps the full stored node name, while FileName holds the trimmed
            ' one.
            .HistoricalFileName = Node.NodeName
            .IdxRoot = 1
            .OrigAttr = FileAttributes.Directory
            .OrigDate = 0
            .OrigDirAction = SyncActions.NoAction
            .OrigFileAction = SyncActions.NoAction
            .RuleNumber = 0
          End With

          AddListItem(NewEntry, True)
          AddedCount += 1
        End If
      Next

      ' The count is logged only when at least one folder was added.
      If AddedCount > 0 AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} added so history can be removed. ", AddedCount), True, True)
      End If
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
      m_FileListLock.ReleaseMutex()
    End Try

  End Sub
  Friend Shared Function DeleteFolderIfMissing() As Boolean
    ' This routine is called when a folder is missing from disk. The folder
    ' is then deleted from the history.

    Dim IsCompleted As Boolean = False

    Dim ThisRtn As Integer
    Try
      ThisRtn = cMELRADEX.MELRADEX_RoutinePush("NodeItem.DeleteFolderIfMissing", -2)

      '
      ' Remove any actions that might be pending for this item.
      '
      Globals.cQueueMgr.JrnlPurgeSubfolders(Globals.CurJobItem.RelIndex, Globals.CurJobItem.SubDir & Globals.ActnFileName)
      Globals.cSyncWatch.PurgeQueueEntriesForSubfolders(Globals.CurJobItem.Id, Globals.CurJobItem.SubDir & Globals.ActnFileName, "")

      ' When the history is not deleted, the in-memory subfolder is kept and the function returns
      ' False.
      If Not Globals.DeleteDBHistory(True) Then
        ' This will only be false if a critical error occurrs, usually because the history cannot be deleted
        ' after some reasonable time, in which case the job is canceled.
        Exit Try
      End If

      CurJobItem.CurrentNodeItem.RemoveSubfolder(Globals.ActnFileName)
      IsCompleted = True

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
    End Try

    Return IsCompleted
  End Function


  Friend Shared Sub ScanNodesForRecoveredRoot(RelationId As Int32)
    ' Called when a root is restored. Need to trigger preview scanning of all of the nodes in the relationship.
    ' We don't just call GenPreviewRequests() because there can be race conditions. Instead,
    ' when all roots are valid e.g. new root is online and there are no other offline roots,
    ' we mark the relationship and its nodes for preview scanning.
    Dim Rel As JobItem = Globals.JobSet(Globals.JobSet.FindRelIndexFromId(RelationId), False)

    Dim ThisRtn As Integer
    ' When any root is still offline, nothing is queued. The nodes are picked up by the call made
    ' after the last root comes back.
    If Rel.Roots.Count = Rel.Roots.NumValidPaths Then
      ' OK to trigger preview scanning.

      Try
        ThisRtn = cMELRADEX.MELRADEX_RoutinePush("NodeItem.ScanNodesForRecoveredRoot", -2)


        ' The nodes table mutex is taken before s_LockNodes. Keep that order in other code that
        ' needs both, or two threads can deadlock.
        s_LockNodesTable.WaitOne()
        ' Update the table, if it exists.
        If cAdoNet.ExecuteCmd(String.Format("Update Nodes Set NextArchiveThin={0} where RelationId={1} and NextArchiveThin={2}", cAdoNet.SQLDateTime(Date.UtcNow, False), RelationId, cAdoNet.SQLDateTime(#1/1/2100#, False)), CommandType.Text, 600) > 0 Then
          ' Records were updated to queue all nodes for scanning. Need to update the memory tables.
          SyncLock s_LockNodes
            For Each Node As NodeItem In s_Nodes.Values
              If Node.m_Relation.Id = RelationId AndAlso Node.NextArchiveThin = #1/1/2100# Then
                ' This takes a fresh UtcNow, so the in-memory time can be slightly later than the
                ' one written to the table.
                Node.NextArchiveThin = Date.UtcNow ' This can be a high water mark date.
                ' Same key layout as the trace routines decode. It must match exactly, or the
                ' entry in s_NodesToScan and the one in s_NodesReturnedForScan would refer to
                ' different nodes.
                Dim nHash As Long = (CLng(RelationId) << 32) + Node(False, True)
                ' The node leaves the returned-for-scan set so that it can be queued again.
                ' Otherwise an earlier, unfinished scan would block the new one.
                If s_NodesReturnedForScan.ContainsKey(nHash) Then
                  s_NodesReturnedForScan.Remove(nHash)
                  TraceChangeToScan(nHash, #1/1/1900#, "Removed from s_NodesReturnedForScan")
                End If

                If Not s_NodesToScan.ContainsKey(nHash) Then
                  s_NodesToScan.Add(nHash, (Node.NextArchiveThin))
                  TraceChangeToScan(nHash, Node.NextArchiveThin, "Added to s_NodesToScan")
                  cProgress.UpdateQueuedFolderScans(NumPendingScans)
                  TraceNodesToScan()
                Else
                  ' When a node is already queued, it keeps the earlier of its old and new scan
                  ' times.
                  If s_NodesToScan(nHash) > Node.NextArchiveThin Then
                    ' New scan time is prior to scheduled scan
                    s_NodesToScan(nHash) = Node.NextArchiveThin
                    TraceChangeToScan(nHash, Node.NextArchiveThin, "Update s_NodesToScan")
                  End If
                  TraceNodesToScan()
                End If

                ' Adjust the low scan date    
                If Node.NextArchiveThin < _LowScanDate Then
                  ' This node has a lower low watermark scan date than the current one
                  _LowScanDate = Node.NextArchiveThin
                End If

              End If
            Next Node
          End SyncLock
        End If

      Catch ex As Exception
        MELRADEX_AssertErrAttach(ex, "", "")
        Throw
      Finally
        cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        s_LockNodesTable.ReleaseMutex()
      End Try

    End If
  End Sub

  Friend Shared Sub CheckForCompletedScan(ByVal CompletedRequest As FileTaskRequest)
    ' This routine is called whenever a FileTaskRequest associated with a scan is completed. 
    ' If the the last extant request is completed, the blocking requests are cleared out and
    ' the node is updated as satisfied
    s_LockNodesTable.WaitOne()
    Try
      For i As Integer = s_CompletedScans.Values.Count - 1 To 0 Step -1

        Dim CompletedScan As SavedCompletedScan = s_CompletedScans.Values(i)
        For Each Req As FileTaskRequest In CompletedScan.BlockingRequests
          If CompletedRequest.RequestId = Req.RequestId Then
            ' Removing from the list inside For Each is allowed only because Exit For follows at
            ' once and the enumerator is never advanced again. Only the first request with a
            ' matching RequestId is removed.
            CompletedScan.BlockingRequests.Remove(Req)
            Exit For
          End If
        Next Req
        If CompletedScan.BlockingRequests.Count = 0 Then
          ' All blocking requetss have been completed or removed.
          Dim Node As NodeItem = CompletedScan.Node
          s_CompletedScans.Remove(CompletedScan.Node.NodeItemId)
          ' Mark scan as complete
          Dim NewFlags As Nodes_Flags = CType(Node.NodesRow.Flags, Nodes_Flags)
          If Not Node.m_ScanSubfolders OrElse CompletedScan.SubfoldersScanned Then
            ' Clear subfoldersScanned if it isn't needed or if the scan has been performed.
            ' (We allow for the subfolders to be scanned again right away)
            NewFlags = CType(Node.NodesRow.Flags And Not &HFF0003, Nodes_Flags)
          End If
          ' A value below the 2100 date means the folder was not fully processed. ScanPending and
          ' ScanComplete are added only when ScanPending is not already set.
          If Node.NextArchiveThin < #12/31/2099# Then
            ' We failed to process the entire folder. Do not set the Preview scan
            ' so that the scan will start again next time.
            If (NewFlags And Nodes_Flags.Modified_ScanPending) = 0 Then
              NewFlags = NewFlags Or Nodes_Flags.Modified_ScanPending Or Nodes_Flags.Modified_ScanComplete
            End If
          End If
          ' The scan and subfolder flags have been set appropriately.
          Node.NodesRow.NextArchiveThin = Node.NextArchiveThin ' update the next scan time, which may have been modified.
          Node.NodesRow.Flags = CInt(NewFlags)
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NodeId={0}, NodeItemId={1} marked as a satisfied scan completion", Node(False, True), Node.NodeItemId), True, True)
          End If
          cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
        End If

      Next i
    Finally
      s_LockNodesTable.ReleaseMutex()
    End Try


  End Sub
  Private Class CompletedPreviewScan
    Public Property Node As NodeItem
    Public Property RelationId As Integer
    Public Property NodeId As Integer
    Public Property Flags As Nodes_Flags
    Public Property NextArchiveThin As Date
  End Class


End Class
