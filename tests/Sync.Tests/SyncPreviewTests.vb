''' <summary>The preview's logic that runs without its window: folders of the tree from the Nodes rows,
''' and the action text of a file on one path.</summary>
Public Class SyncPreviewTests
    <Fact>
    Public Sub TreeFoldersJoinTheNamesOfTheirNodesRows()
        NewCommon()
        Dim Nodes = New SyncDBLib.DBTables().Nodes
        Dim Root As New SyncPreview.TreeNodeItem(Nodes.AddNodesRow(3, 1, "\", 0, 0, Date.Now, Date.Now), Nothing)
        ' The tree shows a relation's top folder under the relation's name.
        Root.NodeName = "Relation A"
        Dim Docs As New SyncPreview.TreeNodeItem(Nodes.AddNodesRow(3, 2, "Docs\", 1, 0, Date.Now, Date.Now), Root)
        Dim SubFolder As New SyncPreview.TreeNodeItem(Nodes.AddNodesRow(3, 3, "Sub\", 2, 0, Date.Now, Date.Now), Docs)

        Assert.Equal("Relation A\Docs\Sub", SubFolder.FullPath)
        Assert.Equal("\Docs\Sub\", SubFolder.SubFolderPath)
        Assert.Equal("\", Root.SubFolderPath)
    End Sub

    <Fact>
    Public Sub AnUnchangedFileOverriddenOnAPathSaysSoUnlessItIsTheSource()
        NewCommon()
        Dim Details As New SyncPreview.FileDetailsForPath With {.Flags = SyncPreview.MELRADEX_FILE_FLAGS_ENUM.MELRADEX_FFLAGS_OVERRIDE,
                                                                .FileAction = SyncPreview.MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_UNC}
        Assert.Equal(MELRADEX_Msg(1767), Details.FileActionStr)
        Details.IsSourcePath = True
        Assert.Equal(MELRADEX_Msg(5419), Details.FileActionStr)

        ' Overridden after its text was shown as unchanged.
        Dim Shown As New SyncPreview.FileDetailsForPath With {.FileAction = SyncPreview.MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_UNC}
        Assert.Equal(MELRADEX_Msg(4203), Shown.FileActionStr)
        Shown.Flags = SyncPreview.MELRADEX_FILE_FLAGS_ENUM.MELRADEX_FFLAGS_OVERRIDE
        Assert.Equal(MELRADEX_Msg(1767), Shown.FileActionStr)
    End Sub
End Class
