Imports System.Collections.ObjectModel
Imports ZendaTec
Imports SyncDBLib.DBTables

Partial Public Class SyncPreview

    ''' <summary>The browse command whose replies fill m_BrowseItems.</summary>
    Private m_BrowseCommand As CommandRequest
    Private m_BrowseItems As Dictionary(Of String, FilePreviewItem)

    ''' <summary>
    ''' Applies Action to the Preview rows of one file (see OverridePreviewRows). A failure is shown
    ''' when ReportErrors, else only traced. Returns False on a failure.
    ''' </summary>
    Private Function OverrideFile(Action As OverrideMethods, PreviewItem As FilePreviewItem, Version As FileVersion, ReportErrors As Boolean) As Boolean
        Dim iReturn As Integer
        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.OverrideFile", -2)
            OverridePreviewRows(Action, "Select * from Preview Where RelationId=@RelationId And NodeId=@NodeId And FileName=@FileName",
                                New Object() {PreviewItem.RelationId, PreviewItem.NodeId, PreviewItem.FileName},
                                New String() {"@RelationId", "@NodeId", "@FileName"}, Version, False)
            Return True
        Catch Expt As System.Exception
            If ReportErrors Then
                PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
            Else
                MELRADEX_AssertErrAttach(Expt, "", "")
            End If
            Return False
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Function

    ''' <summary>
    ''' Applies Action to the Preview rows of every file of Folder, on every path when AlterAllPaths,
    ''' and with IncludeSubFolders to its subfolders too. Returns False on a failure, which is shown.
    ''' </summary>
    Private Function OverrideFolder(Action As OverrideMethods, Folder As TreeNodeItem, AlterAllPaths As Boolean, IncludeSubFolders As Boolean) As Boolean
        Dim iReturn As Integer
        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.OverrideFolder", -2)
            OverridePreviewRows(Action, "Select * from Preview Where RelationId=@RelationId And NodeId=@NodeId",
                                New Object() {Folder.RelationId, Folder.NodeId}, New String() {"@RelationId", "@NodeId"}, Nothing, AlterAllPaths)
            If IncludeSubFolders Then
                For Each SubFolder As TreeNodeItem In Folder.Children
                    If Not OverrideFolder(Action, SubFolder, AlterAllPaths, True) Then Return False
                Next
            End If
            Return True
        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
            Return False
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Function

    ''' <summary>
    ''' Changes the Preview rows that SelectSQL reads and writes them back. Undo puts back each
    ''' overridden row's original action and roots; an archive version becomes the rows' selected
    ''' version; any other action is given, with the chosen source (OverrideSourcePathIndex, when
    ''' there is one), to the rows of the chosen destinations (OverrideDestRootIndexes), or of
    ''' every destination with AllPaths. Each changed row is marked overridden.
    ''' </summary>
    Private Sub OverridePreviewRows(Action As OverrideMethods, SelectSQL As String, Values As Object(), Names As String(), Version As FileVersion, AllPaths As Boolean)
        Dim Rows As New PreviewDataTable
        Dim daSQL As SqlClient.SqlDataAdapter = Nothing
        Dim daOle As OleDb.OleDbDataAdapter = Nothing

        cAdoNet.FillDataTable(SelectSQL, Nothing, CommandType.Text, 600, Values, Names, False, Rows, 0, Nothing, Nothing, False)
        For Each Row As PreviewRow In Rows
            Select Case Action
                Case OverrideMethods.UndoOverride
                    If (Row.Flags And MELRADEX_FILE_FLAGS_ENUM.MELRADEX_FFLAGS_OVERRIDE) <> 0 Then
                        Row.FileAction = Row.OrigFileAction
                        Row.SourceRootIdx = Row.OrigSourceRootIdx
                        Row.DestRootIdx = Row.OrigDestRootIdx
                        Row.Flags = Row.Flags And Not MELRADEX_FILE_FLAGS_ENUM.MELRADEX_FFLAGS_OVERRIDE
                    End If
                Case OverrideMethods.ArchiveVersion
                    If Version IsNot Nothing Then
                        Row.ArchiveSelVerNum = Version.Version
                        Row.Flags = Row.Flags Or MELRADEX_FILE_FLAGS_ENUM.MELRADEX_FFLAGS_OVERRIDE
                    End If
                Case OverrideMethods.IgnoreOverride
                Case Else
                    If AllPaths OrElse OverrideDestRootIndexes.Contains(Row.DestRootIdx) Then
                        Row.FileAction = CByte(GetOverriderFileAction(Action))
                        If OverrideSourcePathIndex > 0 Then Row.SourceRootIdx = CShort(OverrideSourcePathIndex)
                        Row.Flags = Row.Flags Or MELRADEX_FILE_FLAGS_ENUM.MELRADEX_FFLAGS_OVERRIDE
                    End If
            End Select
        Next
        cAdoNet.DataAdapterInit(Rows, True, daSQL, daOle)
        cAdoNet.DataAdapterUpdate(Rows, daSQL, daOle)
    End Sub

    ''' <summary>
    ''' Shows in the file grid the entries a folder browse returned (BrowseCommand.FileVerisons): one
    ''' row a file, with its details on each root it was found on. The replies of one browse command
    ''' are gathered in one list.
    ''' </summary>
    Private Sub ProcessReturnedBrowseInfo(BrowseCommand As CommandRequest)
        Dim iReturn As Integer
        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.ProcessReturnedBrowseInfo", -2)

            If BrowseCommand IsNot m_BrowseCommand Then
                m_BrowseCommand = BrowseCommand
                m_BrowseItems = New Dictionary(Of String, FilePreviewItem)(StringComparer.InvariantCultureIgnoreCase)
                SetFileGridItemsSource(New ObservableCollection(Of FilePreviewItem))
            End If
            If BrowseCommand.FileVerisons Is Nothing Then Exit Sub

            For Each Entry As FileVersion In BrowseCommand.FileVerisons
                Dim Item As FilePreviewItem = Nothing
                If Not m_BrowseItems.TryGetValue(Entry.FileName, Item) Then
                    Item = New FilePreviewItem With {
                        .FileName = Entry.FileName,
                        .RelationId = BrowseCommand.RelationId,
                        .NodeId = BrowseCommand.NodeId,
                        .SubFolder = BrowseCommand.FileName,
                        .FileAttrs = Entry.Attributes
                    }
                    m_BrowseItems.Add(Entry.FileName, Item)
                    m_CurrentFileGridObjects.Add(Item)
                End If
                If Not Item.FileDetailsForPaths.ContainsKey(Entry.RootIndex) Then
                    Dim Details As New FileDetailsForPath With {
                        .DestRootIdx = Entry.RootIndex,
                        .ModDate = Entry.LastWriteTime,
                        .FileSize = Entry.FileSize,
                        .Attr = Entry.Attributes,
                        .WasBuiltFromVersion = True
                    }
                    If Entry.RootIndex > 0 AndAlso Entry.RootIndex <= cSyncDBAccess.Tables.RootPaths.Count Then
                        Details.RootPath = RootPathDisplay(cSyncDBAccess.Tables.RootPaths(Entry.RootIndex - 1))
                    End If
                    Item.FileDetailsForPaths.Add(Entry.RootIndex, Details)
                End If
            Next

        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

End Class
