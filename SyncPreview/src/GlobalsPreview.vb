' Holds the process-wide state of the preview program and handles events from the service
' connection set. A CreatePreview command is acknowledged to its sender on a background task, then
' the preview is marked ready and the tree is built on the window's dispatcher thread. Status
' packages are merged under a lock into one current status, which feeds the status bar and the
' busy text. NodeItem models a relation's folders as a tree. Each node registers itself in a
' shared dictionary keyed "RelationId|NodeId" and with its parent, so loading by id reuses nodes,
' creates parents first and reads children from the Nodes table once per node.
Imports DorleTra
Imports MELRADEXComServiceSetLib
Imports SyncCommonLib
Imports System.Data.SqlClient
Imports SyncDBLib


Friend Module GlobalsPreview
    ''' <summary>
    ''' Prefix for the trace routine names pushed by the handlers in this module.
    ''' </summary>
    Const ModuleName = "Globals"
    Friend cSyncCommon As SyncCommon               'routines used for simple dialogs and other common routines
    Friend cSyncDBAccess As SyncDBAccess            'our database access and generated tables
    Friend cAdoNet As MELRADEXDBLib4.MELRADEXAdoNet          'database managment routines
    Friend WithEvents ServiceSet As MELRADEXComServiceSetLib.ComServiceSet  'the set of connections between services and controls
    Friend StatusServer As MELRADEXComServiceSetLib.ComServiceItem           'status server communications object
    ''' <summary>
    ''' Starts as a fresh Guid rather than Guid.Empty.
    ''' </summary>
    Friend g_JobIdForJob As Guid = Guid.NewGuid   'when leave preview asking to execute job, then specifies the JobId to be executed
    Friend g_WPFThemes As MELRADEXWPFLib.WPFTheme 'our themes functionality class
    Friend cSyncPreview As SyncPreview = Nothing   'reference to our preview window
    Friend g_paramStatusConnection As String = ""
    Friend g_paramStatusComputer As String = ""
    Friend g_paramStatusAccessName As String = ""
    ''' <summary>
    ''' While True, StatusPackages leaves the busy indicator message as it is.
    ''' </summary>
    Friend g_CancellingPreview As Boolean = False
    ''' <summary>
    ''' Merged snapshot built from every status package received; read and written only under
    ''' g_LockCurrentStatus.
    ''' </summary>
    Friend g_CurrentStatus As New ZendaTec.StatusPackage
    Friend g_LockCurrentStatus As New Object    'lock to serialize update of the G_CurrentStatus
    ''' <summary>
    ''' Set in UTC each time a batch of status packages arrives.
    ''' </summary>
    Friend g_LastPingTime As Date = Date.MinValue
    Friend g_StartJobSent As Date = Date.MinValue
    Friend g_DBGuid As Guid = Guid.Empty
    Friend g_JetPath As String = ""    'the path of the Jet database
    Friend g_SQLDBName As String = "" 'the name of the sql database
    Friend g_SQLDBServerName As String = "" 'the name of the SQL server
    Friend g_SQLFailServer As String = "" 'the name of the fail-over SQL server
    Friend m_OutputCmd As New System.Text.StringBuilder(512)
    Friend ExecId As Integer
    Friend FolderId As Integer
    Friend ScheduleId As Integer
    Friend RelationId As Integer
    Friend ScheduleName As String
    Friend RelationName As String
    Friend paramTrace As Boolean
    Friend paramTraceWrap As Boolean
   
    ''' <summary>
    ''' Values start at 1, so 0 matches no named method.
    ''' </summary>
    Friend Enum OverrideMethods
        [Copy] = 1
        [Skip] = 2
        [Delete] = 3
        [Move] = 4
        Compare = 5
        UndoOverride = 6
        IgnoreOverride = 7
        [ArchiveVersion] = 8
    End Enum

    ''' <summary>
    ''' Builds the alert from two catalog texts plus the exception text and shows it centred on the
    ''' owner window.
    ''' </summary>
    Private Sub ServiceSet_ConnectionLost(ByVal ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, ByVal exMELRADEX As DorleTra.MELRADEXException, ByVal ServiceName As String) Handles ServiceSet.ConnectionLost
        Dim RoutineNum As Integer
        Dim UserMsg As String
        Try
            ' The number returned here is passed to RoutinePop in Finally, so the trace stack
            ' stays balanced even when the body throws.
            RoutineNum = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_ConnectionLost", MELRADEX_TraceLevel.Execution)

            UserMsg = MELRADEX_Msg(5440) 'Connection Lost
            UserMsg &= MELRADEX_Msg(5441) 'lost contact with the Sync engine.
            ' exMELRADEX must not be Nothing here. If it is, the Catch reports the failure and the
            ' alert is not shown.
            UserMsg &= vbCrLf & exMELRADEX.ToString
            g_WPFThemes.DisplayAlert(UserMsg, Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)

        Catch ex As Exception
            PreviewAssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineNum)
        End Try
    End Sub
   
    ''' <summary>
    ''' Loads the user groups on first use and caches them upper-cased. Len of Nothing is 0, so the
    ''' first read queries. If the groups string comes back empty, every later read queries again.
    ''' </summary>
    Friend ReadOnly Property SecurityUserGroups() As String
        Get
            If Len(m_UserGroups) = 0 Then
                'now get our user groups for use with managing jobs
                Dim objSecurity As New SyncObjSecurityLib.SyncObjSecurity(cMELRADEX, cSyncCommon)
                ' Upper-cased with the invariant culture so later comparisons against it do not
                ' depend on case or locale.
                m_UserGroups = objSecurity.GetUserGroups.ToUpperInvariant
                objSecurity.Dispose() 'done with this collection object
            End If
            Return m_UserGroups
        End Get
    End Property

    ''' <summary>
    ''' Backing field for SecurityUserGroups; starts as Nothing.
    ''' </summary>
    Private m_UserGroups As String
    Private Sub ServiceSet_StatusCommand(ByVal CommandRequest As ZendaTec.CommandRequest, ByVal ComServiceId As Guid) Handles ServiceSet.StatusCommand
        Dim RoutineNum As Integer
        Dim ServiceItem As ComServiceItem = Nothing
        Try
            RoutineNum = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_StatusCommand", MELRADEX_TraceLevel.Execution)
            ' Nothing when the id is not in the set; in that case no completion is sent, but the
            ' rest of the command still runs.
            ServiceItem = ServiceSet.Item(ComServiceId)

            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then cMELRADEX.cMELRADEXLog.InsertMsg(CommandRequest.ToString, True, True)
            Select Case CommandRequest.CommandType
                Case ZendaTec.CommandRequest.CommandTypes.CreatePreview
                    'this command is from the Sync engine indicating that the preview information has been created
                    cSyncCommon.WaitForToken(CommandRequest.RelationId, 0)

                    If IsNothing(ServiceItem) = False Then
                        ' ExData is cleared so the request echoed back as the completion carries
                        ' no payload.
                        CommandRequest.ExData = Nothing
                        ' The completion is sent on a long-running task, so this handler does not
                        ' wait on the send. The lambda captures ServiceItem and CommandRequest.
                        System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                                         'send our command done back to our Sync caller
                                                                         SendCommandCompletion(ServiceItem, CommandRequest)
                                                                     End Sub, TaskCreationOptions.LongRunning)
                    End If
                    cSyncPreview.cStatusBarMsg.StatusMsg = MELRADEX_Msg(5442) 'Building tree.
                    cSyncPreview.cStatusBarMsg.FileListStatusMsg = ""

                    ' Set before the tree is built, so it is already True while BuildTreeView
                    ' runs.
                    cSyncPreview.PreviewIsReady = True

                    ' BuildTreeView must run on the window's dispatcher thread. If the handler is
                    ' already on that thread it is called directly. Otherwise Invoke blocks until
                    ' the build has finished.
                    If System.Threading.Thread.CurrentThread Is cSyncPreview.Dispatcher.Thread Then
                        cSyncPreview.BuildTreeView()
                    Else
                        cSyncPreview.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, Sub()
                                                                                                            cSyncPreview.BuildTreeView()
                                                                                                        End Sub)
                    End If
                    ' Reached only after the tree build has returned, because Invoke is
                    ' synchronous.
                    cSyncPreview.SetBusyIndicator(False, True)
                ' A relation delete is only acknowledged. Any other command type falls through the
                ' Select without action.
                Case ZendaTec.CommandRequest.CommandTypes.RelationDelete
                    If IsNothing(ServiceItem) = False Then
                        CommandRequest.ExData = Nothing
                        System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                                         'send our command done back to our management caller
                                                                         SendCommandCompletion(ServiceItem, CommandRequest)
                                                                     End Sub, TaskCreationOptions.LongRunning)
                    End If
            End Select

        Catch ex As Exception
            PreviewAssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineNum)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a task whose result nobody waits for, so failures are recorded through
    ''' MELRADEX_ErrAttach instead of being thrown.
    ''' </summary>
    Private Sub SendCommandCompletion(ByVal ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, ByVal CommandRequest As ZendaTec.CommandRequest)
        Try
            ServiceItem.StatusSendCommandCompletion(CommandRequest)

        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, Nothing, Nothing, ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Merges a batch of status packages into g_CurrentStatus and rebuilds the status bar text and
    ''' busy message from the merged job statistics.
    ''' </summary>
    Private Sub ServiceSet_StatusPackages(ByVal StatusPackages() As ZendaTec.StatusPackage, ByVal ComServiceId As Guid) Handles ServiceSet.StatusPackages
        Dim RoutineNum As Integer
        Dim StatusPackage As ZendaTec.StatusPackage

        ' Returns before any trace push once the program is terminating.
        If cMELRADEX.MELRADEX_TerminateProgram = True Then Exit Sub

        Try
            RoutineNum = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_StatusPackages", MELRADEX_TraceLevel.Execution)

            ' Serialises merges, so two batches cannot interleave their field copies.
            SyncLock g_LockCurrentStatus
                g_LastPingTime = Date.UtcNow 'set the time we last sent the ping
                With g_CurrentStatus
                    'now take each of the packages and copy into our Current_Status
                    For Each StatusPackage In StatusPackages
                        If cMELRADEX.cMELRADEXLog.LogIsActive = True Then cMELRADEX.cMELRADEXLog.InsertMsg(StatusPackage.ToString, True, True)
                        If IsNothing(StatusPackage.DBConnectInfo) = False Then .DBConnectInfo = StatusPackage.DBConnectInfo
                        If IsNothing(StatusPackage.FileActionStatuses) = False Then .FileActionStatuses = StatusPackage.FileActionStatuses
                        If IsNothing(StatusPackage.JobStatistics) = False Then .JobStatistics = StatusPackage.JobStatistics
                        If IsNothing(StatusPackage.JobStatus) = False Then .JobStatus = StatusPackage.JobStatus
                        If IsNothing(StatusPackage.LockStatuses) = False Then .LockStatuses = StatusPackage.LockStatuses
                        .Messages = StatusPackage.Messages
                        If IsNothing(StatusPackage.PendingActions) = False Then .PendingActions = StatusPackage.PendingActions
                        If IsNothing(StatusPackage.QueuedForRetry) = False Then .QueuedForRetry = StatusPackage.QueuedForRetry
                        If IsNothing(StatusPackage.RelationStatistics) = False Then .RelationStatistics = StatusPackage.RelationStatistics
                        .ScanSubFolder = StatusPackage.ScanSubFolder
                    Next

                    cSyncPreview.cStatusBarMsg.StatusMsg = .Messages
                    cSyncPreview.cStatusBarMsg.FileListStatusMsg = .ScanSubFolder

                    If IsNothing(.JobStatistics) = False Then
                        With .JobStatistics
                            Dim s As New System.Text.StringBuilder(256)
                            ' Counts file actions only. For example, 3 added, 1 altered, 0 deleted
                            ' and 2 replaced gives 6; folders are not included.
                            s.AppendFormat(MELRADEX_Msg(5443), .FilesAdded + .FilesAltered + .FilesDeleted + .FilesReplaced)
                            If .BytesCopied > 0 Then
                                s.Append(", ")
                                s.Append(cMELRADEX.MELRADEX_FormatByteCount(.BytesCopied, False, False, False))
                            End If
                            If .NumWarnings > 0 Then
                                s.AppendFormat(MELRADEX_Msg(5444), .NumWarnings)
                            End If
                            cSyncPreview.cStatusBarMsg.ActionCounts = s.ToString()

                            ' The same builder is reused for the multi-line busy text.
                            s.Clear()
                            ' Scanned files plus added folders; each later line is appended only
                            ' when its count is above zero.
                            s.AppendFormat(MELRADEX_Msg(5445), .FilesScanned + .FoldersAdded)
                            s.Append(vbCrLf)
                            s.AppendFormat(MELRADEX_Msg(5446), .JournalItemsProcessed + .JournalItemsSkipped)
                            If (.FilesAdded + .FoldersAdded) > 0 Then
                                s.Append(vbCrLf)
                                s.AppendFormat(MELRADEX_Msg(5447), (.FilesAdded + .FoldersAdded))
                            End If
                            If .FilesReplaced > 0 Then
                                s.Append(vbCrLf)
                                s.AppendFormat(MELRADEX_Msg(5448), .FilesReplaced)
                            End If
                            If (.FilesDeleted + .FoldersDeleted) > 0 Then
                                s.Append(vbCrLf)
                                s.AppendFormat(MELRADEX_Msg(5449), (.FilesDeleted + .FoldersDeleted))
                            End If
                            If (.FilesAltered + .FoldersAltered) > 0 Then
                                s.Append(vbCrLf)
                                s.AppendFormat(MELRADEX_Msg(5450), (.FilesAltered + .FoldersAltered))
                            End If
                            If .BytesCopied > 0 Then
                                s.Append(vbCrLf)
                                s.AppendFormat(MELRADEX_Msg(5684), cMELRADEX.MELRADEX_FormatByteCount(.BytesCopied, False, False, False))
                            End If
                            If .NumExceptions > 0 Then
                                s.Append(vbCrLf)
                                s.AppendFormat(MELRADEX_Msg(5452), .NumExceptions)
                            End If
                            If .NumWarnings > 0 Then
                                s.Append(vbCrLf)

                                s.AppendFormat(MELRADEX_Msg(5453), .NumWarnings)
                            End If
                            ' While a cancel is in progress the busy message is not overwritten.
                            If g_CancellingPreview = False Then
                                cSyncPreview.cStatusBarMsg.BusyIndicatorMessage = MELRADEX_Msg(6211) & MELRADEX_Msg(6212) & vbCrLf & s.ToString()
                            End If
                        End With
                    Else
                        ' With no job statistics, the action counts are cleared rather than left
                        ' stale.
                        cSyncPreview.cStatusBarMsg.ActionCounts = ""
                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive() = True Then cMELRADEX.cMELRADEXLog.InsertMsg(.ToString, True, True)

                End With
            End SyncLock

        Catch ex As Exception
            PreviewAssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineNum)
        End Try
    End Sub

    ''' <summary>
    ''' Prefers a culture-specific help file in a subfolder named after the two-letter UI language.
    ''' For "de" this is AppPath &amp; "de\" &amp; ProductName &amp; ".de.chm". If that file is
    ''' missing it falls back to AppPath &amp; ProductName &amp; ".chm", which is not itself checked
    ''' for existence.
    ''' </summary>
    Friend Sub SetHelpNamespace()
        'Locate our Help path
        Dim CurrentCulture As String = System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower
        cSyncCommon.HelpNamespace = AppPath & CurrentCulture & "\" & cMELRADEX.ProductName & "." & CurrentCulture & ".chm"
        If IO.File.Exists(cSyncCommon.HelpNamespace) = False Then cSyncCommon.HelpNamespace = AppPath & cMELRADEX.ProductName & ".chm"
    End Sub

    ''' <summary>
    ''' Records the exception, flushes the buffered log lines of all threads when the thread's error
    ''' number is set, then shows the debug notification.
    ''' </summary>
    Friend Sub PreviewAssertNotify(ByVal ex As Exception, Optional ByVal Desc As String = "", Optional ByVal Suffix As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, False, -1, False, Nothing, Nothing, ex, Suffix)
        If cMELRADEX.MELRADEX_ThreadException.ErrNumber <> 0 Then cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
    End Sub
End Module

    ''' <summary>
    ''' A folder node of one relation. Each node holds its parent and its child list and appears
    ''' once in the shared registry.
    ''' </summary>
    Public Class NodeItem
        Implements IComparable(Of NodeItem), IDisposable
        ''' <summary>
        ''' Registry of every constructed node, keyed "RelationId|NodeId"; for example, relation 7
        ''' and node 42 give "7|42".
        ''' </summary>
        Private Shared s_Nodes As New Dictionary(Of String, NodeItem)
        Public ReadOnly Property RelationId As Integer
        Public ReadOnly Property NodeId As Integer
        Public ReadOnly Property ParentNodeItem As NodeItem
        Public ReadOnly Property NodeName As String
        Public ReadOnly Property FullSubFolder As String
        Public ReadOnly Property NodeItemId As String
        ''' <summary>
        ''' Replaced in the constructor with a name that carries the node's id.
        ''' </summary>
        Dim ModuleName As String = "NodeItem"

        ''' <summary>
        ''' Builds the path from the parent's path and registers the node in s_Nodes and with its
        ''' parent.
        ''' </summary>
        Sub New(RelationId As Integer, ByVal ParentNode As NodeItem, ByVal NodeId As Integer, ByVal NodeName As String)
            Dim RoutineNum As Integer
            Try
                RoutineNum = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", MELRADEX_TraceLevel.Execution)

                Me._RelationId = RelationId
                Me._NodeId = NodeId
                Me._ParentNodeItem = ParentNode
                Me._NodeName = NormalizeNodeName(NodeName)
                ' A root node's path is "\". A child appends its normalised name to its parent's
                ' path, so "\" then "Docs\" then "Sub\" gives "\Docs\Sub\".
                If _ParentNodeItem Is Nothing Then
                    Me._FullSubFolder = "\"
                Else
                    Me._FullSubFolder = Me._ParentNodeItem.FullSubFolder & Me._NodeName
                End If
                _NodeItemId = Me._RelationId.ToString & "|" & Me._NodeId.ToString
                ModuleName = "MELRADEXNodeItem[" & NodeItemId & "]"
                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then cMELRADEX.cMELRADEXLog.InsertMsg("New NodeItemId=" & NodeItemId, True, True)

                ' Dictionary.Add throws on a duplicate key. The Catch then reports it and the node
                ' is not added to the parent's list, but the constructor still returns.
                s_Nodes.Add(NodeItemId, Me) 'add ourselves to the static list of nodes
                If Not _ParentNodeItem Is Nothing Then _ParentNodeItem.AddSubNode(Me) 'add ourselves to the subnode collection

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                cMELRADEX.MELRADEX_RoutinePop(RoutineNum)
            End Try
        End Sub

        ''' <summary>
        ''' Root constructor; "\" passes through NormalizeNodeName unchanged.
        ''' </summary>
        Sub New(ByVal RelationId As Integer, ByVal RelationName As String, ByVal NodeId As Integer)
            Me.New(RelationId, Nothing, NodeId, "\")
            _RelationName = RelationName
        End Sub

        Private _RelationName As String
        Public ReadOnly Property RelationName As String
            Get
                ' A child with no name of its own takes the root's name on first read and caches
                ' it.
                If Len(_RelationName) = 0 AndAlso Not _ParentNodeItem Is Nothing Then _RelationName = RootNode.RelationName
                Return _RelationName
            End Get
        End Property


        ''' <summary>
        ''' Walks parent links up to the node whose parent is Nothing.
        ''' </summary>
        Protected ReadOnly Property RootNode As NodeItem
            Get
                If Me._ParentNodeItem Is Nothing Then
                    Return Me
                Else
                    Return Me._ParentNodeItem.RootNode
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the registered node if there is one. Otherwise it reads the row, loads the
        ''' parent chain first and then creates the node. A missing row throws ApplicationException.
        ''' </summary>
        Friend Shared Function LoadNodeFromNodeId(ByVal RelId As Integer, ByVal NodeId As Integer) As NodeItem
            Dim Node As NodeItem = Nothing
            Dim NodeItemId As String = RelId.ToString & "|" & NodeId.ToString

            'first see if we already have this node
            If s_Nodes.TryGetValue(NodeItemId, Node) = False Then
                Dim sSQL As String
                Dim dtNode As SyncDBLib.DBTables.NodesRow
                sSQL = String.Format("Select * from Nodes Where RelationId={0} And NodeId={1}", RelId, NodeId)
                cAdoNet.FillDataTable(sSQL, Nothing, CommandType.Text, 600, Nothing, Nothing, True, cSyncDBAccess.Tables.Nodes, 0, Nothing, Nothing, False)
                dtNode = cSyncDBAccess.Tables.Nodes.FindByRelationIdNodeId(RelId, NodeId)
                If dtNode Is Nothing Then Throw New ApplicationException("Failed to find Nodes row for NodeId=" & NodeId)

                'now see if we have a parent node
                Dim ParentNode As NodeItem = Nothing
                ' ParentNodeId 0 marks a root. Loading the parent first lets the new node attach
                ' to it in its constructor.
                If dtNode.ParentNodeId <> 0 Then
                    ParentNode = LoadNodeFromNodeId(RelId, dtNode.ParentNodeId)
                End If
                Node = New NodeItem(RelId, ParentNode, NodeId, dtNode.NodeName)
            End If

            Return Node
        End Function

        Private _SubNodes As New List(Of NodeItem)
        ''' <summary>
        ''' Set only after a successful query, so a failed load is retried on the next request.
        ''' </summary>
        Private _SubNodesLoadedFromDatabase As Boolean

        ''' <summary>
        ''' Returns the Sub Nodes collection.  If this node hasn't yet loaded any 
        ''' subnodes from the database, then the subnodes are loaded from the database.
        ''' </summary>
        Public ReadOnly Property SubNodes(Optional ByVal FromDatabase As Boolean = False) As List(Of NodeItem)
            Get
                Dim RoutineNum As Integer
                ' With the default FromDatabase=False, the in-memory list is returned with no
                ' query. The database is read at most once per node.
                If FromDatabase = True AndAlso _SubNodesLoadedFromDatabase = False Then
                    Try
                        RoutineNum = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SubNodes", MELRADEX_TraceLevel.Execution)
                        'we will now look up any subfolders from our database
                        Dim sSQL As String
                        sSQL = String.Format("Select * from Nodes Where RelationId={0} And ParentNodeId={1}", Me._RelationId, Me._NodeId)
                        cAdoNet.FillDataTable(sSQL, Nothing, CommandType.Text, 600, Nothing, Nothing, False, cSyncDBAccess.Tables.Nodes, 0, Nothing, Nothing, False)
                        For Each dtNode As SyncDBLib.DBTables.NodesRow In cSyncDBAccess.Tables.Nodes.Rows
                            ' Nodes already registered are skipped, so a child created earlier
                            ' through LoadNodeFromNodeId is not created twice.
                            If Not s_Nodes.ContainsKey(Me._RelationId.ToString & "|" & dtNode.NodeId.ToString) Then
                                'the new node adds itself to our subnode collection
                                Dim SubNode As New NodeItem(Me._RelationId, Me, dtNode.NodeId, dtNode.NodeName)
                            End If
                        Next
                        _SubNodesLoadedFromDatabase = True

                        'Now remove all entries because when we query at each level, we
                        'read ALL children from the database because two subsequent queries
                        'are much faster than 1 + # of children queries.
                        cSyncDBAccess.Tables.Nodes.Clear()
                    Catch ex As Exception
                        ' The error is recorded and rethrown, and the loaded flag stays False.
                        MELRADEX_AssertErrAttach(ex, "", "")
                        Throw
                    Finally
                        cMELRADEX.MELRADEX_RoutinePop(RoutineNum)
                    End Try

                End If

                Return _SubNodes
            End Get
        End Property

        ''' <summary>
        ''' Called by a child's constructor; this is the only way entries are added to _SubNodes.
        ''' </summary>
        Protected Sub AddSubNode(ByVal SubNode As NodeItem)
            _SubNodes.Add(SubNode)
        End Sub

        ''' <summary>
        ''' Empty gives "\". Otherwise trailing spaces are trimmed, one leading "\" is removed and a
        ''' trailing "\" is ensured. For example, "Docs" and "\Docs\" both give "Docs\", and "\\A"
        ''' gives "\A\".
        ''' </summary>
        Private Function NormalizeNodeName(ByVal NodeName As String) As String
            'node names should never end in a "\" char
            Dim s As String
            If Len(NodeName) = 0 Then
                s = "\"
            Else
                s = RTrim(NodeName)
            End If
            If s <> "\" Then
                If s.StartsWith("\") Then s = s.Remove(0, 1)
                If s.EndsWith("\") = False Then s &= "\"
            End If
            Return s
        End Function

        ''' <summary>
        ''' Compares other against Me, which reverses the usual order. Sorting therefore puts paths
        ''' in descending case-insensitive order: "\B\" comes before "\A\".
        ''' </summary>
        Public Function CompareTo(ByVal other As NodeItem) As Integer Implements System.IComparable(Of NodeItem).CompareTo
            Return other.FullSubFolder.ToUpperInvariant.CompareTo(Me.FullSubFolder.ToUpperInvariant)
        End Function

        ''' <summary>
        ''' The root shows a catalog text. Other nodes show their name without the trailing "\", so
        ''' "Docs\" is shown as "Docs".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim s As String
            If _ParentNodeItem Is Nothing Then
                s = MELRADEX_Msg(5455) 'select containing folder
            Else
                s = _NodeName.Substring(0, _NodeName.Length - 1)
            End If
            Return s
        End Function

        Private disposedValue As Boolean    ' To detect redundant calls
        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Disposes the whole subtree first. The registry entry is removed only when it is this
            ' same instance, so another node under the same key stays registered.
            If Not Me.disposedValue Then
                If disposing Then
                    For Each Child As NodeItem In _SubNodes
                        Child.Dispose()
                    Next
                    _SubNodes = Nothing
                    Dim Registered As NodeItem = Nothing
                    If s_Nodes.TryGetValue(NodeItemId, Registered) AndAlso Registered Is Me Then s_Nodes.Remove(NodeItemId)
                End If
            End If
            ' Set even when disposing is False, so a later call does nothing.
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            ' No finalizer is declared here, but the call still stops one in a derived class from
            ' running after an explicit Dispose.
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
